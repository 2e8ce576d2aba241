' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB

    ''' <summary>Id of an element in a document (compared by value).</summary>
    Public Class ElementId
        Private ReadOnly m_Value As Integer

        Public Sub New(id As Integer)
            m_Value = id
        End Sub

        Public ReadOnly Property IntegerValue As Integer
            Get
                Return m_Value
            End Get
        End Property

        Public Shared ReadOnly Property InvalidElementId As New ElementId(-1)

        Public Shared Operator =(a As ElementId, b As ElementId) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.m_Value = b.m_Value
        End Operator

        Public Shared Operator <>(a As ElementId, b As ElementId) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ElementId)
            Return other IsNot Nothing AndAlso other.m_Value = m_Value
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return m_Value
        End Function

        Public Overrides Function ToString() As String
            Return m_Value.ToString()
        End Function
    End Class

End Namespace
