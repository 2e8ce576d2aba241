Option Explicit On

Imports System.Diagnostics
Imports System.Xml.Linq

''' <summary>
''' J1: XMLPlugInFile writes the host's add-in manifest. Both tests touch the same shared folder, so they sit in one class.
''' </summary>
Public Class ManifestTests
    Private ReadOnly AddinFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Autodesk", "Revit", "Addins", "2020")

    <Fact>
    Public Sub WritesFourCommandsOfTheInstallFolder()
        Dim root = Path.Combine(Path.GetTempPath(), "Evta Install")
        Dim manifest = Path.Combine(AddinFolder, "ZenleLixXRevit.addin")
        Dim installed = If(File.Exists(manifest), File.ReadAllBytes(manifest), Nothing)
        XMLPlugInFile.modMain.Main(New String() {Path.Combine(Path.GetTempPath(), "Evta"), "Install\"})

        Dim doc = XDocument.Parse(File.ReadAllText(manifest))
        If installed IsNot Nothing Then File.WriteAllBytes(manifest, installed)
        Dim addins = doc.Root.Elements("AddIn").ToList()
        Assert.Equal(4, addins.Count)
        Assert.All(addins, Sub(a) Assert.Equal(root & "\EvtaZo.dll", a.Element("Assembly").Value))
        Dim classes = addins.Select(Function(a) a.Element("FullClassName").Value).ToList()
        Assert.Equal({"EvtaZo.RevitExportCommand", "EvtaZo.ExportModelCommand", "EvtaZo.clsZENLELIXNewModel", "EvtaZo.ImportModelCommand"}, classes)
        Assert.All(classes, Sub(c) Assert.NotNull(GetType(EvtaZo.ClassTest).Assembly.GetType(c)))
    End Sub

    <Fact>
    Public Sub ReportsFailedWhenTheAddinFolderCannotBeMade()
        Dim aside = AddinFolder & ".aside"
        Dim hadFolder = Directory.Exists(AddinFolder)
        If hadFolder Then Directory.Move(AddinFolder, aside)
        Directory.CreateDirectory(Path.GetDirectoryName(AddinFolder))
        File.WriteAllText(AddinFolder, "")
        Try
            Dim info As New ProcessStartInfo("mono", """" & GetType(XMLPlugInFile.modMain).Assembly.Location & """ /tmp") With {
                .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
            Using p = Process.Start(info)
                p.StandardInput.WriteLine()
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.Contains(" >> Failed!", output)
                Assert.DoesNotContain("Done!", output)
            End Using
        Finally
            File.Delete(AddinFolder)
            If hadFolder Then Directory.Move(aside, AddinFolder)
        End Try
    End Sub
End Class
