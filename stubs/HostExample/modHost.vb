' Stand-in for the host program (Revit 2020): does the host's part only. It reads the add-in manifest, loads the add-in
' assembly it names, opens a small sample project in the host stand-in, selects the element ids given and runs one command.
Option Explicit On

Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

Module modHost

    ''' <summary>
    ''' HostExample.exe [--manifest FILE] CLASSNAME [ELEMENTID ...]
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim arguments As New List(Of String)(args)
        Dim manifest As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Autodesk", "Revit", "Addins", "2020", "ZenleLixXRevit.addin")
        If arguments.Count >= 2 AndAlso arguments(0) = "--manifest" Then
            manifest = arguments(1)
            arguments.RemoveRange(0, 2)
        End If
        If arguments.Count = 0 Then
            Console.WriteLine("Usage: HostExample.exe [--manifest FILE] CLASSNAME [ELEMENTID ...]")
            Return 2
        End If

        ' The host runs the commands the manifest registers; other command classes of the same add-in load from its assembly.
        Dim addins = XDocument.Parse(File.ReadAllText(manifest)).Root.Elements("AddIn").ToList()
        Dim className = arguments(0)
        Dim addin = addins.FirstOrDefault(Function(a) a.Element("FullClassName").Value = className)
        If addin Is Nothing Then addin = addins.First()
        Dim assemblyPath = addin.Element("Assembly").Value.Replace("\"c, Path.DirectorySeparatorChar)
        Dim commandType = Assembly.LoadFrom(assemblyPath).GetType(className, True)

        Dim document = OpenSampleProject()
        Dim uiApp As New UIApplication(document)
        uiApp.ActiveUIDocument.Selection.SetElementIds(arguments.Skip(1).Select(Function(s) New ElementId(CInt(s))).ToList())

        Dim command = DirectCast(Activator.CreateInstance(commandType), IExternalCommand)
        Dim message As String = ""
        Dim result = command.Execute(New ExternalCommandData(uiApp), message, New ElementSet())
        Console.WriteLine("Result: " & result.ToString() & If(message = "", "", "  Message: " & message))
        Return 0
    End Function

    ''' <summary>
    ''' The project a user has open: a level, two walls, a beam, a brace and a column that hosts one rebar.
    ''' </summary>
    Friend Function OpenSampleProject() As Document
        Dim doc As New Document()
        doc.Title = "Sample"
        Dim library = New Autodesk.Revit.ApplicationServices.Application().GetLibraryPaths().Values.First()
        Dim baseLevel = Level.Create(doc, 0)
        Dim wall1 = Wall.Create(doc, Line.CreateBound(New XYZ(0, 0, 0), New XYZ(30, 0, 0)), baseLevel.Id, True)
        Dim wall2 = Wall.Create(doc, Line.CreateBound(New XYZ(30, 0, 0), New XYZ(30, 20, 0)), baseLevel.Id, True)
        Dim beamType As FamilySymbol = Nothing
        doc.LoadFamilySymbol(Path.Combine(library, "Structural Framing", "Concrete", "Concrete-Rectangular Beam.rfa"), "12 x 24", beamType)
        Dim columnType As FamilySymbol = Nothing
        doc.LoadFamilySymbol(Path.Combine(library, "Structural Columns", "Concrete", "Concrete-Rectangular-Column.rfa"), "18 x 24", columnType)
        Dim beam = doc.Create.NewFamilyInstance(Line.CreateBound(New XYZ(0, 20, 10), New XYZ(30, 20, 10)), beamType, baseLevel, StructuralType.Beam)
        Dim brace = doc.Create.NewFamilyInstance(Line.CreateBound(New XYZ(0, 20, 0), New XYZ(30, 20, 10)), beamType, baseLevel, StructuralType.Brace)
        Dim column = doc.Create.NewFamilyInstance(New XYZ(0, 20, 0), columnType, baseLevel, StructuralType.Column)
        Dim rebar = [Structure].Rebar.CreateFromCurves(doc, RebarStyle.Standard, RebarBarType.Create(doc), Nothing, Nothing, column, XYZ.BasisX,
                                                       New List(Of Curve) From {Line.CreateBound(New XYZ(0.2, 20.2, 0.2), New XYZ(0.2, 20.2, 9.8))},
                                                       RebarHookOrientation.Left, RebarHookOrientation.Left, True, True)
        Console.WriteLine($"Sample project: level {baseLevel.Id.IntegerValue}, walls {wall1.Id.IntegerValue} and {wall2.Id.IntegerValue}, beam {beam.Id.IntegerValue}, brace {brace.Id.IntegerValue}, column {column.Id.IntegerValue}, rebar {rebar.Id.IntegerValue}")
        Return doc
    End Function

End Module
