' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>Base of element filters.</summary>
    Public MustInherit Class ElementFilter
        Friend MustOverride Function Passes(e As Element) As Boolean
    End Class

    ''' <summary>Elements of the class or a class derived from it.</summary>
    Public Class ElementClassFilter
        Inherits ElementFilter
        Private ReadOnly m_Type As Type

        Public Sub New(type As Type)
            m_Type = type
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return m_Type.IsInstanceOfType(e)
        End Function
    End Class

    Public Class ElementCategoryFilter
        Inherits ElementFilter
        Private ReadOnly m_Cat As Integer

        Public Sub New(category As BuiltInCategory)
            m_Cat = category
        End Sub

        Public Sub New(categoryId As ElementId)
            m_Cat = categoryId.IntegerValue
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return e.Category IsNot Nothing AndAlso e.Category.Id.IntegerValue = m_Cat
        End Function
    End Class

    Public Class ElementIsElementTypeFilter
        Inherits ElementFilter
        Private ReadOnly m_Inverted As Boolean

        Public Sub New(inverted As Boolean)
            m_Inverted = inverted
        End Sub

        Public Sub New()
            Me.New(False)
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return (TypeOf e Is ElementType) <> m_Inverted
        End Function
    End Class

    Public Class LogicalAndFilter
        Inherits ElementFilter
        Private ReadOnly m_A, m_B As ElementFilter

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            m_A = filter1
            m_B = filter2
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return m_A.Passes(e) AndAlso m_B.Passes(e)
        End Function
    End Class

    Public Class LogicalOrFilter
        Inherits ElementFilter
        Private ReadOnly m_A, m_B As ElementFilter

        Public Sub New(filter1 As ElementFilter, filter2 As ElementFilter)
            m_A = filter1
            m_B = filter2
        End Sub

        Friend Overrides Function Passes(e As Element) As Boolean
            Return m_A.Passes(e) OrElse m_B.Passes(e)
        End Function
    End Class

    ''' <summary>Picks elements of a document (or of a set of its ids) that pass every filter applied.</summary>
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private m_Items As IEnumerable(Of Element)

        Public Sub New(document As Document)
            m_Items = document.AllElements
        End Sub

        ''' <summary>Only the given elements; an empty id collection is refused, as the host does.</summary>
        Public Sub New(document As Document, elementIds As ICollection(Of ElementId))
            If elementIds.Count = 0 Then Throw New ArgumentException("The input elementIds collection is empty.")
            m_Items = elementIds.Select(Function(id) document.GetElement(id)).Where(Function(e) e IsNot Nothing).ToList()
        End Sub

        Public Function WherePasses(filter As ElementFilter) As FilteredElementCollector
            m_Items = m_Items.Where(Function(e) filter.Passes(e)).ToList()
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            Return WherePasses(New ElementClassFilter(type))
        End Function

        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            Return WherePasses(New ElementCategoryFilter(category))
        End Function

        Public Function OfCategoryId(categoryId As ElementId) As FilteredElementCollector
            Return WherePasses(New ElementCategoryFilter(categoryId))
        End Function

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            Return WherePasses(New ElementIsElementTypeFilter(True))
        End Function

        Public Function WhereElementIsElementType() As FilteredElementCollector
            Return WherePasses(New ElementIsElementTypeFilter(False))
        End Function

        Public Function ToElements() As IList(Of Element)
            Return m_Items.ToList()
        End Function

        Public Function ToElementIds() As ICollection(Of ElementId)
            Return m_Items.Select(Function(e) e.Id).ToList()
        End Function

        Public Function FirstElement() As Element
            Return m_Items.FirstOrDefault()
        End Function

        Public Function GetElementCount() As Integer
            Return m_Items.Count()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A set of elements (passed to commands).</summary>
    Public Class ElementSet
    End Class

End Namespace
