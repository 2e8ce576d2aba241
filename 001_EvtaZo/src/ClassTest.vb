' Revit external command that checks the current selection: it cancels silently unless exactly one
' element is selected, shows a message and cancels when that element is not a rebar, and otherwise
' succeeds without changing the document.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
<Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)> _
<System.Runtime.InteropServices.GuidAttribute("8c0dee78-9b10-4b01-b85f-d1f933a8d6b8")> _
Public Class ClassTest
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal unused As ElementSet) As Result Implements IExternalCommand.Execute

        Dim m_revit As Document = commandData.Application.ActiveUIDocument.Document
        Dim m_selection As New List(Of ElementId)
        m_selection.AddRange(commandData.Application.ActiveUIDocument.Selection.GetElementIds())

        ' The application is registered before the selection checks, so it is set even on runs
        ' that cancel.
        SetRevitApplication(commandData.Application)

        'must be 1 selected element
        'and that element must be a valid host
        If (1 <> m_selection.Count) Then
            Return Result.Cancelled
        End If

        ' TryCast yields Nothing for any element that is not a Rebar instead of throwing.
        Dim rebar = TryCast(m_revit.GetElement(m_selection.First()), [Structure].Rebar)
        If rebar Is Nothing Then
            MsgBox("Not a  valid host")
            Return Result.Cancelled
        End If

        Return Result.Succeeded

    End Function

End Class
