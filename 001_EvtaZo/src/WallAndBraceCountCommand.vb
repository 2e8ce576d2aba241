Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.UI.Selection

Public Class WallAndBraceCountCommand
    Implements IExternalCommand

    ''' <summary>
    ''' The results of both counts are not checked, and the command always returns Succeeded.
    ''' </summary>
    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute

        Me.CountWalls(commandData.Application.ActiveUIDocument)
        Me.CountBeamsAndBraces(commandData.Application.ActiveUIDocument)

        Return Result.Succeeded
    End Function
    Private Function CountWalls(ByVal m_revit As UIDocument) As Boolean

        Return True
    End Function


    Private Function CountBeamsAndBraces(ByVal m_revit As UIDocument) As Boolean

        Return True

    End Function

End Class
