Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' J6 ClassTest and J7 WallAndBraceCountCommand, run as the host runs them on the host example's sample project.
''' </summary>
Public Class CommandTests

    Private Shared Function Run(command As IExternalCommand, driver As DialogDriver, ParamArray selected() As Integer) As Result
        Dim uiApp As New UIApplication(HostExample.modHost.OpenSampleProject())
        uiApp.ActiveUIDocument.Selection.SetElementIds(selected.Select(Function(i) New ElementId(i)).ToList())
        Using driver
            Return command.Execute(New ExternalCommandData(uiApp), "", New ElementSet())
        End Using
    End Function

    <Fact>
    Public Sub ClassTestAcceptsOneSelectedRebarOnly()
        Dim doc = HostExample.modHost.OpenSampleProject()
        Dim rebarId = New FilteredElementCollector(doc).OfClass(GetType([Structure].Rebar)).ToElementIds().First().IntegerValue
        Dim wallId = New FilteredElementCollector(doc).OfClass(GetType(Wall)).ToElementIds().First().IntegerValue
        Assert.Equal(Result.Succeeded, Run(New EvtaZo.ClassTest(), New DialogDriver(), rebarId))
        Dim driver As New DialogDriver()
        Assert.Equal(Result.Cancelled, Run(New EvtaZo.ClassTest(), driver, wallId))
        Assert.Equal({"Not a  valid host"}, driver.Messages)
        Assert.Equal(Result.Cancelled, Run(New EvtaZo.ClassTest(), New DialogDriver(), rebarId, wallId))
    End Sub

    <Fact>
    Public Sub WallAndBraceCountReportsTwoWallsAndTwoMembers()
        Dim driver As New DialogDriver()
        Assert.Equal(Result.Succeeded, Run(New EvtaZo.WallAndBraceCountCommand(), driver))
        Assert.Equal({"Walls: 2", "Beams and braces: 2"}, driver.Messages)
    End Sub
End Class
