Option Explicit On

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Issue 7: without a licence a licensed command stops at the licence check, tells the user and writes no file.
''' </summary>
Public Class LicenceTests

    <Fact>
    Public Sub ExportRefusedWithoutLicence()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim exrFiles = Function() Directory.GetFiles(Path.GetTempPath()).Where(Function(f) f.ToUpperInvariant().Contains(".EXR")).ToDictionary(Function(f) f, Function(f) File.GetLastWriteTimeUtc(f))
        Dim before = exrFiles()
        Dim doc = HostExample.modHost.OpenSampleProject()
        doc.PathName = Path.Combine(folder, "Sample.rvt")
        Dim driver As New DialogDriver()
        Using driver
            Assert.Equal(Result.Failed, New EvtaZo.RevitExportCommand().Execute(New ExternalCommandData(New UIApplication(doc)), "", New ElementSet()))
        End Using
        Assert.Contains(driver.Messages, Function(m) m.Contains("cannot run without a valid licence"))
        Assert.Empty(Directory.GetFiles(folder))
        Assert.Equal(before, exrFiles())
    End Sub
End Class
