Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

<Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)> _
Public Class WallAndBraceCountCommand
    Implements IExternalCommand

    ''' <summary>
    ''' The results of both counts are not checked, and the command always returns Succeeded.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        ' Walls are counted and reported first, so the user dismisses the wall message box before
        ' the beam and brace collection starts.
        Me.CountWalls(commandData.Application.ActiveUIDocument)
        Me.CountBeamsAndBraces(commandData.Application.ActiveUIDocument)

        Return Result.Succeeded
    End Function
    Private Function CountWalls(ByVal m_revit As UIDocument) As Boolean

        ' OfClass(Wall) collects only placed wall elements, and the IDs are gathered solely for
        ' their count.
        Dim walls As ICollection(Of ElementId) = New FilteredElementCollector(m_revit.Document).OfClass(GetType(Wall)).ToElementIds()
        MsgBox("Walls: " & walls.Count)
        Return True
    End Function


    Private Function CountBeamsAndBraces(ByVal m_revit As UIDocument) As Boolean

        Dim count As Integer = 0
        ' Every family instance in the document is collected, so doors, furniture and columns are
        ' fetched too and filtered out below.
        For Each id As ElementId In New FilteredElementCollector(m_revit.Document).OfClass(GetType(FamilyInstance)).ToElementIds()
            Dim member As FamilyInstance = m_revit.Document.GetElement(id)
            ' Each instance is counted at most once: a model with 3 beams, 2 braces and 10 doors
            ' reports 5.
            If member.StructuralType = [Structure].StructuralType.Beam Or member.StructuralType = [Structure].StructuralType.Brace Then count += 1
        Next
        MsgBox("Beams and braces: " & count)
        Return True

    End Function

End Class
