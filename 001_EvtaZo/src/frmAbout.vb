Option Strict Off
Option Explicit On

''' <summary>
''' About box: title, product, version, copyright and description of this add-in.
''' </summary>
Friend Class frmAbout
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblProduct = NewLabel(12)
        Me.lblVersion = NewLabel(36)
        Me.lblCopyright = NewLabel(60)
        Me.lblDescription = NewLabel(84)
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(297, 120)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'frmAbout
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(384, 157)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblProduct, Me.lblVersion, Me.lblCopyright, Me.lblDescription, Me.btnOK})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Private Function NewLabel(ByVal top As Integer) As System.Windows.Forms.Label
        Dim lbl As New System.Windows.Forms.Label()
        lbl.Location = New System.Drawing.Point(12, top)
        lbl.Size = New System.Drawing.Size(360, 20)
        Return lbl
    End Function

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' My.Application.Info describes the host's exe; the same information is read for this add-in.
        With New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(frmAbout).Assembly)
            Me.Text = "About " & .Title
            lblProduct.Text = .ProductName
            lblVersion.Text = "Version " & .Version.ToString()
            lblCopyright.Text = .Copyright
            lblDescription.Text = .Description
        End With
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
