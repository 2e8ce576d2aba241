' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.DB

    ''' <summary>Asked what to do when a loaded family is already in the document.</summary>
    Public Interface IFamilyLoadOptions
        Function OnFamilyFound(familyInUse As Boolean, ByRef overwriteParameterValues As Boolean) As Boolean
        Function OnSharedFamilyFound(sharedFamily As Family, familyInUse As Boolean, ByRef source As FamilySource, ByRef overwriteParameterValues As Boolean) As Boolean
    End Interface

    ''' <summary>A loaded family: a category and its types.</summary>
    Public Class Family
        Inherits Element

        Friend Sub New(document As Document, famName As String, cat As Category, matType As StructuralMaterialType)
            MyBase.New(document)
            Name = famName
            FamilyCategory = cat
            StructuralMaterialType = matType
        End Sub

        Public ReadOnly Property FamilyCategory As Category
        Friend ReadOnly StructuralMaterialType As StructuralMaterialType

        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(Document.AllElements.OfType(Of FamilySymbol)().Where(Function(s) s.Family Is Me).Select(Function(s) s.Id))
        End Function
    End Class

    ''' <summary>A type of a family, with its type parameters.</summary>
    Public Class FamilySymbol
        Inherits ElementType

        Friend Sub New(document As Document, fam As Family, typeName As String)
            MyBase.New(document)
            Family = fam
            Name = typeName
            Category = fam.FamilyCategory
        End Sub

        Public ReadOnly Property Family As Family

        Public Overrides ReadOnly Property FamilyName As String
            Get
                Return Family.Name
            End Get
        End Property

        Public ReadOnly Property IsActive As Boolean = True

        Public Sub Activate()
        End Sub

        Friend Overrides Function NewOfSameKind() As ElementType
            Return New FamilySymbol(Document, Family, "")
        End Function
    End Class

    ''' <summary>A placed family type (column, beam, brace, footing).</summary>
    Public Class FamilyInstance
        Inherits Element

        Friend Sub New(document As Document, sym As FamilySymbol, loc As Location, level As Level, st As StructuralType, hostElem As Element)
            MyBase.New(document)
            Symbol = sym
            Category = sym.Category
            Location = loc
            StructuralType = st
            Host = hostElem
            If level IsNot Nothing Then LevelId = level.Id
            Dim lvlId = If(level?.Id, ElementId.InvalidElementId)
            SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, If(sym.Parameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM)?.AsElementId(), ElementId.InvalidElementId))
            SetParameter(BuiltInParameter.STRUCTURAL_BEND_DIR_ANGLE, 0.0)
            If st = StructuralType.Column Then
                Dim above = document.AllElements.OfType(Of Level)().Where(Function(l) level IsNot Nothing AndAlso l.Elevation > level.Elevation).OrderBy(Function(l) l.Elevation).FirstOrDefault()
                SetParameter(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, lvlId)
                SetParameter(BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM, 0.0)
                SetParameter(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, If(above?.Id, lvlId))
                SetParameter(BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM, If(above Is Nothing, 10.0, 0.0))
                SetParameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM, If(TypeOf loc Is LocationCurve, 2, 0))
                SetParameter(BuiltInParameter.INSTANCE_ROTATION_PARAM, 0.0)
            ElseIf st = StructuralType.Beam OrElse st = StructuralType.Brace Then
                SetParameter(BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM, lvlId)
                For Each bip In {BuiltInParameter.YZ_JUSTIFICATION, BuiltInParameter.Y_JUSTIFICATION, BuiltInParameter.START_Y_JUSTIFICATION,
                                 BuiltInParameter.Z_JUSTIFICATION, BuiltInParameter.START_Z_JUSTIFICATION}
                    SetParameter(bip, 0)
                Next
                SetParameter(BuiltInParameter.Y_LEVEL_JUSTIFICATION, 2)
                SetParameter(BuiltInParameter.Z_LEVEL_JUSTIFICATION, 0)
                For Each bip In {BuiltInParameter.Y_OFFSET_VALUE, BuiltInParameter.Z_OFFSET_VALUE, BuiltInParameter.START_Y_OFFSET_VALUE,
                                 BuiltInParameter.START_Z_OFFSET_VALUE, BuiltInParameter.END_Y_OFFSET_VALUE, BuiltInParameter.END_Z_OFFSET_VALUE}
                    SetParameter(bip, 0.0)
                Next
                Dim lc = TryCast(loc, LocationCurve)
                Dim elev = If(level?.Elevation, 0.0)
                SetParameter(BuiltInParameter.STRUCTURAL_BEAM_END0_ELEVATION, If(lc Is Nothing, 0.0, lc.Curve.GetEndPoint(0).Z - elev))
                SetParameter(BuiltInParameter.STRUCTURAL_BEAM_END1_ELEVATION, If(lc Is Nothing, 0.0, lc.Curve.GetEndPoint(1).Z - elev))
                SetParameter(BuiltInParameter.STRUCTURAL_CAMBER, "")
                SetParameter(BuiltInParameter.STRUCTURAL_NUMBER_OF_STUDS, "")
            End If
            If st = StructuralType.Column AndAlso TypeOf loc Is LocationPoint Then
                Dim am As New AnalyticalModel(Me, {ColumnLine()})
            ElseIf st <> StructuralType.NonStructural Then
                Dim am As New AnalyticalModel(Me, Nothing, If(TypeOf loc Is LocationPoint, CType(loc, LocationPoint).Point, Nothing))
            End If
        End Sub

        ''' <summary>
        ''' A vertical column's analytical line follows its point, levels and offsets. A slanted column type of 2 (end point
        ''' driven) turns a point column into one along its axis; 0 turns it back into a point at the curve's start.
        ''' </summary>
        Friend Overrides Sub OnChanged()
            If StructuralType <> StructuralType.Column Then Return
            Dim slanted = Parameter(BuiltInParameter.SLANTED_COLUMN_TYPE_PARAM).AsInteger() = 2
            If slanted AndAlso TypeOf Location Is LocationPoint Then
                Location = New LocationCurve(ColumnLine())
                ReplaceAnalyticalModel(Nothing)
            ElseIf Not slanted AndAlso TypeOf Location Is LocationCurve Then
                Location = New LocationPoint(CType(Location, LocationCurve).Curve.GetEndPoint(0))
            End If
            If TypeOf Location Is LocationPoint Then ReplaceAnalyticalModel({ColumnLine()})
        End Sub

        ''' <summary>Axis of a vertical column: from base level plus offset to top level plus offset.</summary>
        Private Function ColumnLine() As Line
            Dim pt = CType(Location, LocationPoint).Point
            Dim z = Function(lvl As BuiltInParameter, off As BuiltInParameter)
                        Return If(TryCast(Document.GetElement(Parameter(lvl).AsElementId()), Level)?.Elevation, 0.0) + Parameter(off).AsDouble()
                    End Function
            Return Line.CreateBound(New XYZ(pt.X, pt.Y, z(BuiltInParameter.FAMILY_BASE_LEVEL_PARAM, BuiltInParameter.FAMILY_BASE_LEVEL_OFFSET_PARAM)),
                                    New XYZ(pt.X, pt.Y, z(BuiltInParameter.FAMILY_TOP_LEVEL_PARAM, BuiltInParameter.FAMILY_TOP_LEVEL_OFFSET_PARAM)))
        End Function

        ''' <summary>
        ''' A prism of the type's section (b x h, or bf x d) along the member: beams and braces hang below their
        ''' line, columns are centred on theirs. Nothing for curved members or types without those parameters.
        ''' </summary>
        Friend Overrides Function BuildGeometry() As GeometryElement
            Dim dim1 = Function(a As String, b As String) If(Symbol.LookupParameter(a), Symbol.LookupParameter(b))?.AsDouble()
            Dim w = If(dim1("b", "bf"), 0.0), h = If(dim1("h", "d"), 0.0)
            Dim lc = TryCast(Location, LocationCurve)
            If w <= 0 OrElse h <= 0 OrElse (lc IsNot Nothing AndAlso Not TypeOf lc.Curve Is Line) Then Return GeometryItem
            If lc Is Nothing AndAlso StructuralType <> StructuralType.Column Then Return GeometryItem
            Dim axis As Curve = If(lc Is Nothing, ColumnLine(), lc.Curve)
            Dim p0 = axis.GetEndPoint(0), p1 = axis.GetEndPoint(1), dir = (p1 - p0).Normalize()
            Dim u = If(Math.Abs(dir.Z) > 0.999, XYZ.BasisX, XYZ.BasisZ.CrossProduct(dir).Normalize())
            If lc Is Nothing Then
                Dim r = CType(Location, LocationPoint).Rotation
                u = New XYZ(Math.Cos(r), Math.Sin(r), 0)
            End If
            Dim v = dir.CrossProduct(u)
            Dim lo = If(StructuralType = StructuralType.Column, -h / 2, -h), hi = lo + h
            Dim c = {p0 - u * (w / 2) + v * lo, p0 + u * (w / 2) + v * lo, p0 + u * (w / 2) + v * hi, p0 - u * (w / 2) + v * hi}
            Dim profile As IList(Of Curve) = Enumerable.Range(0, 4).Select(Function(i) CType(Line.CreateBound(c(i), c((i + 1) Mod 4)), Curve)).ToList()
            Return New GeometryElement({Solid.CreateExtrusion(profile, p1 - p0)})
        End Function

        Public Property Symbol As FamilySymbol
            Get
                Return TryCast(Document.GetElement(TypeId), FamilySymbol)
            End Get
            Set(value As FamilySymbol)
                TypeId = value.Id
            End Set
        End Property

        Public ReadOnly Property StructuralType As StructuralType
        Public ReadOnly Property Host As Element

        Public ReadOnly Property StructuralMaterialType As StructuralMaterialType
            Get
                Return Symbol.Family.StructuralMaterialType
            End Get
        End Property

        Friend Overrides ReadOnly Property HostElementId As ElementId
            Get
                Return If(Host?.Id, ElementId.InvalidElementId)
            End Get
        End Property

        ''' <summary>Framing and columns placed along a curve have a swept profile.</summary>
        Public Function HasSweptProfile() As Boolean
            Return TypeOf Location Is LocationCurve
        End Function

        Public Function GetSweptProfile() As SweptProfile
            Return If(HasSweptProfile(), New SweptProfile(CType(Location, LocationCurve).Curve), Nothing)
        End Function

        Public Function GetOriginalGeometry(options As Options) As GeometryElement
            Return BuildGeometry()
        End Function
    End Class

    Partial Public Class Document

        ''' <summary>Loads every type of the family file.</summary>
        Public Function LoadFamily(filename As String, ByRef family As Family) As Boolean
            Return LoadFamily(filename, Nothing, family)
        End Function

        Public Function LoadFamily(filename As String, familyLoadOptions As IFamilyLoadOptions, ByRef family As Family) As Boolean
            Dim sym As FamilySymbol = Nothing
            Return LoadFromFile(filename, Nothing, familyLoadOptions, family, sym)
        End Function

        Public Function LoadFamily(filename As String) As Boolean
            Return LoadFamily(filename, Nothing, Nothing)
        End Function

        ''' <summary>Loads one type of the family file.</summary>
        Public Function LoadFamilySymbol(filename As String, name As String, ByRef symbol As FamilySymbol) As Boolean
            Return LoadFamilySymbol(filename, name, Nothing, symbol)
        End Function

        Public Function LoadFamilySymbol(filename As String, name As String, familyLoadOptions As IFamilyLoadOptions, ByRef symbol As FamilySymbol) As Boolean
            Dim fam As Family = Nothing
            Return LoadFromFile(filename, name, familyLoadOptions, fam, symbol)
        End Function

        Public Function LoadFamilySymbol(filename As String, name As String) As Boolean
            Return LoadFamilySymbol(filename, name, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Reads a stand-in family file (lines "category: OST_x", "material: Concrete", then "type: name" each followed
        ''' by "param: value" lines) and adds the family and the wanted types (all when typeName is Nothing).
        ''' A family already loaded is reloaded only when the options say so; False when nothing was loaded.
        ''' </summary>
        Private Function LoadFromFile(filename As String, typeName As String, opts As IFamilyLoadOptions, ByRef fam As Family, ByRef sym As FamilySymbol) As Boolean
            sym = Nothing
            Dim famName = IO.Path.GetFileNameWithoutExtension(filename)
            Dim cat As Category = Nothing, mat As String = "", types As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))
            For Each raw In IO.File.ReadAllLines(filename)
                Dim line = raw.Trim()
                Dim k = line.IndexOf(":"c)
                If line.StartsWith(";") OrElse k < 0 Then Continue For
                Dim key = line.Substring(0, k).Trim(), val = line.Substring(k + 1).Trim()
                Select Case key.ToLowerInvariant()
                    Case "category" : cat = Settings.Categories.Item(CType([Enum].Parse(GetType(BuiltInCategory), val), BuiltInCategory))
                    Case "material" : mat = val
                    Case "type" : types.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(val, New List(Of KeyValuePair(Of String, String))))
                    Case Else : types.Last().Value.Add(New KeyValuePair(Of String, String)(key, val))
                End Select
            Next
            If typeName IsNot Nothing Then types = types.Where(Function(t) t.Key = typeName).ToList()
            If types.Count = 0 Then Return False

            fam = AllElements.OfType(Of Family)().FirstOrDefault(Function(f) f.Name = famName)
            Dim overwrite As Boolean = False
            If fam IsNot Nothing Then
                Dim famId = fam.Id
                Dim inUse = AllElements.OfType(Of FamilyInstance)().Any(Function(i) i.Symbol IsNot Nothing AndAlso i.Symbol.Family.Id = famId)
                If opts Is Nothing OrElse Not opts.OnFamilyFound(inUse, overwrite) Then
                    Dim f = fam
                    sym = AllElements.OfType(Of FamilySymbol)().FirstOrDefault(Function(s) s.Family Is f AndAlso (typeName Is Nothing OrElse s.Name = typeName))
                    Return False
                End If
            Else
                Dim smt As StructuralMaterialType = Nothing
                [Enum].TryParse(mat, smt)
                fam = New Family(Me, famName, cat, smt)
            End If

            Dim matElem = AllElements.OfType(Of Material)().FirstOrDefault(Function(m) m.Name = mat)
            For Each t In types
                Dim f = fam, tn = t.Key
                Dim s = AllElements.OfType(Of FamilySymbol)().FirstOrDefault(Function(x) x.Family Is f AndAlso x.Name = tn)
                Dim isNew = s Is Nothing
                If isNew Then s = New FamilySymbol(Me, fam, t.Key)
                If isNew OrElse overwrite Then
                    For Each p In t.Value
                        s.SetParameter(p.Key, Double.Parse(p.Value, Globalization.CultureInfo.InvariantCulture))
                    Next
                    s.SetParameter(BuiltInParameter.STRUCTURAL_MATERIAL_PARAM, If(matElem?.Id, ElementId.InvalidElementId))
                End If
                If sym Is Nothing Then sym = s
            Next
            Return True
        End Function
    End Class

End Namespace
