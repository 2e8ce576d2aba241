Option Strict Off
Option Explicit On

''' <summary>
''' Licence reminder shown by CheckOnLicense: a trial licence, or the days a licence has left.
''' </summary>
Friend Class MiscMsgForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents chkNoReminder As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.chkNoReminder = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 12)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(360, 60)
        '
        'chkNoReminder
        '
        Me.chkNoReminder.Location = New System.Drawing.Point(12, 80)
        Me.chkNoReminder.Name = "chkNoReminder"
        Me.chkNoReminder.Size = New System.Drawing.Size(270, 22)
        Me.chkNoReminder.TabIndex = 1
        Me.chkNoReminder.Text = "Do not remind me again"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(297, 80)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'MiscMsgForm
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(384, 117)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblMessage, Me.chkNoReminder, Me.btnOK})
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MiscMsgForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = ZENLELIX_Name & " Licence"
        Me.ResumeLayout(False)
    End Sub

    Private Sub MiscMsgForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim isTrial As Boolean = TypeOfLicense.StartsWith("Trial")
        If isTrial Then
            lblMessage.Text = "This is a trial licence (" & TypeOfLicense & "). " & LMLicense.NumberDaysLeft & " days of the trial are left."
        Else
            lblMessage.Text = "Your " & TypeOfLicense & " licence expires in " & LMLicense.NumberDaysLeft & " days."
        End If
        ' The trial reminder shows every time; a licence reminder can be turned off until it renews.
        chkNoReminder.Visible = Not isTrial
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If chkNoReminder.Checked Then LMLicense.ShowMessage = False
        Me.Close()
    End Sub

End Class
