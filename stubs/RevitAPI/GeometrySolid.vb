' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB

    ''' <summary>Settings for a geometry query.</summary>
    Public Class Options
        Public Property ComputeReferences As Boolean
        Public Property IncludeNonVisibleObjects As Boolean
        Public Property DetailLevel As ViewDetailLevel = ViewDetailLevel.Medium
    End Class

    ''' <summary>Edge of a solid, carrying its curve.</summary>
    Public Class Edge
        Inherits GeometryObject
        Friend ReadOnly m_Curve As Curve

        Friend Sub New(curve As Curve)
            m_Curve = curve
        End Sub

        Public Function Tessellate() As IList(Of XYZ)
            Return m_Curve.Tessellate()
        End Function
    End Class

    ''' <summary>Triangulation of a face; only the vertices are kept.</summary>
    Public Class Mesh
        Inherits GeometryObject
        Private ReadOnly m_Vertices As List(Of XYZ)

        Friend Sub New(vertices As List(Of XYZ))
            m_Vertices = vertices
        End Sub

        Public ReadOnly Property Vertices As IList(Of XYZ)
            Get
                Return m_Vertices
            End Get
        End Property
    End Class

    ''' <summary>Planar face bounded by one loop of curves.</summary>
    Public Class Face
        Inherits GeometryObject
        Private ReadOnly m_Vertices As New List(Of XYZ)
        Private ReadOnly m_Loops As New EdgeArrayArray

        ''' <summary>Loop of head-to-tail curves; edges (shared with other faces) default to one per curve.</summary>
        Friend Sub New(curves As IEnumerable(Of Curve), Optional edges As IEnumerable(Of Edge) = Nothing)
            For Each c As Curve In curves
                Dim pts As IList(Of XYZ) = c.Tessellate()
                For i As Integer = 0 To pts.Count - 2
                    m_Vertices.Add(pts(i))
                Next
            Next
            Dim loop1 As New EdgeArray
            For Each e As Edge In If(edges, curves.Select(Function(c) New Edge(c)))
                loop1.Append(e)
            Next
            m_Loops.Append(loop1)
        End Sub

        Public ReadOnly Property EdgeLoops As EdgeArrayArray
            Get
                Return m_Loops
            End Get
        End Property

        ''' <summary>Vertices of the boundary polygon (a fan triangulation of it).</summary>
        Public Function Triangulate() As Mesh
            Return New Mesh(New List(Of XYZ)(m_Vertices))
        End Function
    End Class

    ''' <summary>Solid given by its faces and edges.</summary>
    Public Class Solid
        Inherits GeometryObject
        Private ReadOnly m_Faces As New FaceArray
        Private ReadOnly m_Edges As New EdgeArray

        Friend Sub New(faces As IEnumerable(Of Face), edges As IEnumerable(Of Edge))
            For Each f As Face In faces
                m_Faces.Append(f)
            Next
            For Each e As Edge In edges
                m_Edges.Append(e)
            Next
        End Sub

        ''' <summary>Prism swept from a closed profile loop along path: two caps and one side face per curve.</summary>
        Friend Shared Function CreateExtrusion(profile As IList(Of Curve), path As XYZ) As Solid
            Dim move As Transform = Transform.CreateTranslation(path)
            Dim top As List(Of Curve) = profile.Select(Function(c) c.CreateTransformed(move)).ToList()
            Dim bottomEdges As List(Of Edge) = profile.Select(Function(c) New Edge(c)).ToList()
            Dim topEdges As List(Of Edge) = top.Select(Function(c) New Edge(c)).ToList()
            Dim sides As List(Of Line) = profile.Select(Function(c) Line.CreateBound(c.GetEndPoint(0), c.GetEndPoint(0) + path)).ToList()
            Dim sideEdges As List(Of Edge) = sides.Select(Function(c) New Edge(c)).ToList()
            Dim faces As New List(Of Face) From {New Face(profile, bottomEdges), New Face(top, topEdges)}
            Dim n As Integer = profile.Count
            For i As Integer = 0 To n - 1
                Dim j As Integer = (i + 1) Mod n
                Dim loop1 As New List(Of Curve) From {profile(i), sides(j),
                    Line.CreateBound(top(i).GetEndPoint(1), top(i).GetEndPoint(0)), Line.CreateBound(top(i).GetEndPoint(0), profile(i).GetEndPoint(0))}
                faces.Add(New Face(loop1, {bottomEdges(i), sideEdges(j), topEdges(i), sideEdges(i)}))
            Next
            Return New Solid(faces, bottomEdges.Concat(topEdges).Concat(sideEdges))
        End Function

        Public ReadOnly Property Faces As FaceArray
            Get
                Return m_Faces
            End Get
        End Property

        Public ReadOnly Property Edges As EdgeArray
            Get
                Return m_Edges
            End Get
        End Property
    End Class

    ''' <summary>0-based list of faces.</summary>
    Public Class FaceArray
        Inherits GeometryList(Of Face)
    End Class

    ''' <summary>0-based list of edges.</summary>
    Public Class EdgeArray
        Inherits GeometryList(Of Edge)
    End Class

    ''' <summary>0-based list of edge loops.</summary>
    Public Class EdgeArrayArray
        Inherits GeometryList(Of EdgeArray)
    End Class

    ''' <summary>Shared part of the host's array classes: Size, Item and enumeration.</summary>
    Public MustInherit Class GeometryList(Of T)
        Implements IEnumerable(Of T)
        Private ReadOnly m_Items As New List(Of T)

        Friend Sub Append(item As T)
            m_Items.Add(item)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return m_Items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Geometry of an element: solids, curves and instances.</summary>
    Public Class GeometryElement
        Inherits GeometryObject
        Implements IEnumerable(Of GeometryObject)
        Private ReadOnly m_Objects As List(Of GeometryObject)

        Friend Sub New(objects As IEnumerable(Of GeometryObject))
            m_Objects = objects.ToList()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of GeometryObject) Implements IEnumerable(Of GeometryObject).GetEnumerator
            Return m_Objects.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return m_Objects.GetEnumerator()
        End Function
    End Class

    ''' <summary>Family symbol geometry placed by a transform.</summary>
    Public Class GeometryInstance
        Inherits GeometryObject
        Private ReadOnly m_Symbol As GeometryElement
        Private ReadOnly m_Transform As Transform

        Friend Sub New(symbolGeometry As GeometryElement, transform As Transform)
            m_Symbol = symbolGeometry : m_Transform = transform
        End Sub

        ''' <summary>Geometry in the family's own coordinates.</summary>
        Public ReadOnly Property SymbolGeometry As GeometryElement
            Get
                Return m_Symbol
            End Get
        End Property

        Public ReadOnly Property Transform As Transform
            Get
                Return m_Transform
            End Get
        End Property
    End Class

    ''' <summary>Profile swept along a driving curve.</summary>
    Public Class SweptProfile
        Private ReadOnly m_Driving As Curve

        Friend Sub New(drivingCurve As Curve)
            m_Driving = drivingCurve
        End Sub

        Public Function GetDrivingCurve() As Curve
            Return m_Driving
        End Function
    End Class

End Namespace
