Option Strict Off
Option Explicit On

''' <summary>
''' Modeless status window of the new-model import; the caller writes its progress into lbl.
''' </summary>
Friend Class ETABsExportNewModelForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbl As System.Windows.Forms.Label

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lbl = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lbl
        '
        Me.lbl.Location = New System.Drawing.Point(12, 20)
        Me.lbl.Name = "lbl"
        Me.lbl.Size = New System.Drawing.Size(400, 40)
        Me.lbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ETABsExportNewModelForm
        '
        ' Text before ClientSize: Mono sizes a form without control box by its caption.
        Me.Text = "Status"
        Me.ClientSize = New System.Drawing.Size(424, 80)
        Me.ControlBox = False
        Me.Controls.Add(Me.lbl)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Name = "ETABsExportNewModelForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

End Class
