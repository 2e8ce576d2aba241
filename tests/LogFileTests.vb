Option Explicit On

Imports System.Xml.Linq
Imports Autodesk.Revit.DB
Imports EvtaZo

''' <summary>
''' Issue 6: the log and XML report an export writes.
''' </summary>
Public Class LogFileTests

    <Fact>
    Public Sub ExportSequenceLeavesLogAndXmlAndClosesTwiceQuietly()
        Dim dir = Path.Combine(Path.GetTempPath(), "LogFileTests")
        Directory.CreateDirectory(dir)
        modLogFile.LogFileName = Path.Combine(dir, "model.EXRlog")
        modLogFile.OpenLogFile(Nothing, "C:\model.EXR", "exported")
        modXMLWriter.OpenXMLFile()
        modLogFile.AddWarning("no section ", 0, " export beams")
        modLogFile.AddWarning("", 42, "export wall")
        modLogFile.AddWarning("bad arc", modLogFile.WarningCodes.ZenleLixUnexpected, "export floors")
        modLogFile.LogChange("Changed section", New ElementId(7), "to W12X26")
        modXMLWriter.XMLMainElementAdd("Add-New-Material", "1", 0, Nothing, Nothing)
        modXMLWriter.XMLMainElementAdd("Add-New-FrameSection", "4", 12)
        modLogFile.CloseLogFile()
        modLogFile.AddWarning("after close", 0, "dropped")
        modXMLWriter.WriteXMLElements()
        modXMLWriter.CloseXMLFile()
        modLogFile.CloseLogFile()
        modXMLWriter.CloseXMLFile()

        Dim lines = File.ReadAllLines(modLogFile.LogFileName)
        Assert.Equal({"ZenleLixXRevit log", "C:\model.EXR exported"}, lines.Take(2).ToArray())
        Assert.StartsWith("Started ", lines(2))
        Assert.Equal({"Warning, export beams: no section", "Warning, element 42, export wall",
                      "Unexpected error, export floors: bad arc", "Changed section, element 7 to W12X26"}, lines.Skip(4).ToArray())
        Dim elements = XDocument.Load(modLogFile.LogFileName & ".xml").Root.Elements("MainElement")
        Assert.Equal({"Add-New-Material/1/0", "Add-New-FrameSection/4/12"},
                     elements.Select(Function(e) $"{e.@name}/{e.@code}/{e.@id}").ToArray())
    End Sub
End Class
