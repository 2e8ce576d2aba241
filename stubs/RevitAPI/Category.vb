' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>A category (or subcategory) of elements in a document.</summary>
    Public Class Category
        Friend Sub New(catId As ElementId, catName As String, parentCat As Category)
            Id = catId
            Name = catName
            Parent = parentCat
        End Sub

        Public ReadOnly Property Id As ElementId
        Public Property Name As String
        Public ReadOnly Property Parent As Category
        Public Property Material As Material
        Public ReadOnly Property SubCategories As New CategoryNameMap()
    End Class

    ''' <summary>Subcategories by name.</summary>
    Public Class CategoryNameMap
        Implements IEnumerable
        Friend ReadOnly Items As New List(Of Category)

        Default Public ReadOnly Property Item(name As String) As Category
            Get
                Return Items.FirstOrDefault(Function(c) String.Compare(c.Name, name, True) = 0)
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>The document's categories, made on first use.</summary>
    Public Class Categories
        Private ReadOnly m_Doc As Document
        Private ReadOnly m_Items As New Dictionary(Of BuiltInCategory, Category)

        Friend Sub New(doc As Document)
            m_Doc = doc
        End Sub

        ''' <summary>The built-in category, or Nothing when the host has none with that code.</summary>
        Default Public ReadOnly Property Item(bic As BuiltInCategory) As Category
            Get
                Dim c As Category = Nothing
                If m_Items.TryGetValue(bic, c) Then Return c
                Dim nm = DisplayName(bic)
                If nm Is Nothing Then Return Nothing
                Dim parentCat As Category = Nothing
                If bic >= BuiltInCategory.OST_LoadCasesSeismic AndAlso bic <= BuiltInCategory.OST_LoadCasesDead Then parentCat = Item(BuiltInCategory.OST_LoadCases)
                c = New Category(New ElementId(bic), nm, parentCat)
                If parentCat IsNot Nothing Then parentCat.SubCategories.Items.Add(c)
                m_Items(bic) = c
                Return c
            End Get
        End Property

        Private Shared Function DisplayName(bic As BuiltInCategory) As String
            Select Case bic
                Case BuiltInCategory.OST_Walls : Return "Walls"
                Case BuiltInCategory.OST_Floors : Return "Floors"
                Case BuiltInCategory.OST_Grids : Return "Grids"
                Case BuiltInCategory.OST_Levels : Return "Levels"
                Case BuiltInCategory.OST_ShaftOpening : Return "Shaft Openings"
                Case BuiltInCategory.OST_SWallRectOpening : Return "Rectangular Straight Wall Opening"
                Case BuiltInCategory.OST_FloorOpening : Return "Floor Opening"
                Case BuiltInCategory.OST_StructuralColumns : Return "Structural Columns"
                Case BuiltInCategory.OST_StructuralFraming : Return "Structural Framing"
                Case BuiltInCategory.OST_StructuralFoundation : Return "Structural Foundations"
                Case BuiltInCategory.OST_LoadCases : Return "Load Cases"
                Case BuiltInCategory.OST_Materials : Return "Materials"
                Case BuiltInCategory.OST_LoadCasesDead : Return "Dead Loads"
                Case BuiltInCategory.OST_LoadCasesLive : Return "Live Loads"
                Case BuiltInCategory.OST_LoadCasesWind : Return "Wind Loads"
                Case BuiltInCategory.OST_LoadCasesSnow : Return "Snow Loads"
                Case BuiltInCategory.OST_LoadCasesRoofLive : Return "Roof Live Loads"
                Case BuiltInCategory.OST_LoadCasesAccidental : Return "Accidental Loads"
                Case BuiltInCategory.OST_LoadCasesTemperature : Return "Temperature Loads"
                Case BuiltInCategory.OST_LoadCasesSeismic : Return "Seismic Loads"
            End Select
            Return Nothing
        End Function

        ''' <summary>Adds a subcategory; a name already used under the parent throws.</summary>
        Public Function NewSubcategory(parentCategory As Category, name As String) As Category
            If parentCategory.SubCategories.Contains(name) Then
                Throw New ArgumentException("The name is already in use.")
            End If
            Dim c As New Category(m_Doc.NewId(), name, parentCategory)
            parentCategory.SubCategories.Items.Add(c)
            Return c
        End Function

    End Class

    ''' <summary>A set of categories (for bindings).</summary>
    Public Class CategorySet
        Private ReadOnly m_Items As New List(Of Category)

        Public Function Insert(item As Category) As Boolean
            If m_Items.Contains(item) Then Return False
            m_Items.Add(item)
            Return True
        End Function

        Public Function Contains(item As Category) As Boolean
            Return m_Items.Any(Function(c) c.Id = item.Id)
        End Function

    End Class

    ''' <summary>Document-wide settings.</summary>
    Public Class Settings
        Friend Sub New(doc As Document)
            Categories = New Categories(doc)
        End Sub
        Public ReadOnly Property Categories As Categories
    End Class

    ''' <summary>A view of the document (only the active view exists here).</summary>
    Public Class View
        Friend Sub New(doc As Document)
            Document = doc
        End Sub
        Public ReadOnly Property Document As Document
        Public Property Name As String = "Level 1"
    End Class

    ''' <summary>The document's display units.</summary>
    Public Class Units
        Private ReadOnly m_Options As New Dictionary(Of UnitType, FormatOptions)

        ''' <summary>Format of the unit type; forces show in kips, lengths in feet.</summary>
        Public Function GetFormatOptions(ut As UnitType) As FormatOptions
            If Not m_Options.ContainsKey(ut) Then
                m_Options(ut) = New FormatOptions(If(ut = UnitType.UT_Force, DisplayUnitType.DUT_KIPS, DisplayUnitType.DUT_DECIMAL_FEET))
            End If
            Return m_Options(ut)
        End Function

        Public Sub SetFormatOptions(ut As UnitType, options As FormatOptions)
            m_Options(ut) = options
        End Sub
    End Class

    Public Class FormatOptions
        Public Sub New(unitType As DisplayUnitType)
            DisplayUnits = unitType
        End Sub
        Public Property DisplayUnits As DisplayUnitType
    End Class

End Namespace
