Option Explicit On

Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the user at the modal windows a job opens. While the job waits in a dialog, a WinForms timer looks at the open
''' forms: each message box's text is kept and the box answered, and any other modal form is handed once to the test's handler.
''' </summary>
Friend Class DialogDriver
    Implements IDisposable

    Private WithEvents mTimer As New Timer With {.Interval = 50}
    Private ReadOnly mHandler As Action(Of Form)
    Private ReadOnly mAnswer As DialogResult
    Private ReadOnly mHandled As New HashSet(Of Form)
    Public ReadOnly Messages As New List(Of String)

    Public Sub New(Optional handler As Action(Of Form) = Nothing, Optional answer As DialogResult = DialogResult.OK)
        mHandler = handler
        mAnswer = answer
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse mHandled.Contains(f) Then Continue For
            mHandled.Add(f)
            If f.GetType().FullName = "System.Windows.Forms.MessageBox+MessageBoxForm" Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.DialogResult = mAnswer
            ElseIf mHandler IsNot Nothing Then
                mHandler(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub
End Class
