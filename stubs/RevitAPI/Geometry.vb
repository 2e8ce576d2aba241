' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB

    ''' <summary>Point or vector in model space (feet).</summary>
    Public Class XYZ
        Private ReadOnly m_X, m_Y, m_Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            m_X = x : m_Y = y : m_Z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return m_X
            End Get
        End Property

        Public ReadOnly Property Y As Double
            Get
                Return m_Y
            End Get
        End Property

        Public ReadOnly Property Z As Double
            Get
                Return m_Z
            End Get
        End Property

        Public Shared ReadOnly Property Zero As New XYZ(0, 0, 0)
        Public Shared ReadOnly Property BasisX As New XYZ(1, 0, 0)
        Public Shared ReadOnly Property BasisY As New XYZ(0, 1, 0)
        Public Shared ReadOnly Property BasisZ As New XYZ(0, 0, 1)

        Public Function Add(source As XYZ) As XYZ
            Return New XYZ(m_X + source.X, m_Y + source.Y, m_Z + source.Z)
        End Function

        Public Function Subtract(source As XYZ) As XYZ
            Return New XYZ(m_X - source.X, m_Y - source.Y, m_Z - source.Z)
        End Function

        Public Function Multiply(value As Double) As XYZ
            Return New XYZ(m_X * value, m_Y * value, m_Z * value)
        End Function

        Public Function Divide(value As Double) As XYZ
            Return New XYZ(m_X / value, m_Y / value, m_Z / value)
        End Function

        Public Function Negate() As XYZ
            Return New XYZ(-m_X, -m_Y, -m_Z)
        End Function

        Public Function DotProduct(source As XYZ) As Double
            Return m_X * source.X + m_Y * source.Y + m_Z * source.Z
        End Function

        Public Function CrossProduct(source As XYZ) As XYZ
            Return New XYZ(m_Y * source.Z - m_Z * source.Y, m_Z * source.X - m_X * source.Z, m_X * source.Y - m_Y * source.X)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        ''' <summary>Unit vector; a zero vector stays zero.</summary>
        Public Function Normalize() As XYZ
            Dim len As Double = GetLength()
            Return If(len = 0, New XYZ(), Divide(len))
        End Function

        Public Function DistanceTo(source As XYZ) As Double
            Return Subtract(source).GetLength()
        End Function

        Public Function IsZeroLength() As Boolean
            Return GetLength() <= 0.000000001
        End Function

        Public Function IsAlmostEqualTo(source As XYZ) As Boolean
            Return IsAlmostEqualTo(source, 0.000000001)
        End Function

        Public Function IsAlmostEqualTo(source As XYZ, tolerance As Double) As Boolean
            Return DistanceTo(source) <= tolerance
        End Function

        Public Shared Operator +(a As XYZ, b As XYZ) As XYZ
            Return a.Add(b)
        End Operator

        Public Shared Operator -(a As XYZ, b As XYZ) As XYZ
            Return a.Subtract(b)
        End Operator

        Public Shared Operator -(a As XYZ) As XYZ
            Return a.Negate()
        End Operator

        Public Shared Operator *(a As XYZ, value As Double) As XYZ
            Return a.Multiply(value)
        End Operator

        Public Shared Operator *(value As Double, a As XYZ) As XYZ
            Return a.Multiply(value)
        End Operator

        Public Shared Operator /(a As XYZ, value As Double) As XYZ
            Return a.Divide(value)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:F9}, {1:F9}, {2:F9})", m_X, m_Y, m_Z)
        End Function
    End Class

    ''' <summary>Affine transform: origin plus three basis vectors (columns).</summary>
    Public Class Transform
        Public Property Origin As XYZ = XYZ.Zero
        Public Property BasisX As XYZ = XYZ.BasisX
        Public Property BasisY As XYZ = XYZ.BasisY
        Public Property BasisZ As XYZ = XYZ.BasisZ

        Friend Sub New()
        End Sub

        ''' <summary>A new identity transform (callers may change it).</summary>
        Public Shared ReadOnly Property Identity As Transform
            Get
                Return New Transform()
            End Get
        End Property

        Public Shared Function CreateTranslation(vector As XYZ) As Transform
            Return New Transform With {.Origin = vector}
        End Function

        ''' <summary>Rotation by angle (radians, right hand) about an axis through the origin.</summary>
        Public Shared Function CreateRotation(axis As XYZ, angle As Double) As Transform
            Return CreateRotationAtPoint(axis, angle, XYZ.Zero)
        End Function

        Public Shared Function CreateRotationAtPoint(axis As XYZ, angle As Double, origin As XYZ) As Transform
            Dim k As XYZ = axis.Normalize(), c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim rot = Function(v As XYZ) v * c + k.CrossProduct(v) * s + k * (k.DotProduct(v) * (1 - c))
            Dim t As New Transform With {.BasisX = rot(XYZ.BasisX), .BasisY = rot(XYZ.BasisY), .BasisZ = rot(XYZ.BasisZ)}
            t.Origin = origin - t.OfVector(origin)
            Return t
        End Function

        Public Function OfVector(vec As XYZ) As XYZ
            Return BasisX * vec.X + BasisY * vec.Y + BasisZ * vec.Z
        End Function

        Public Function OfPoint(point As XYZ) As XYZ
            Return Origin + OfVector(point)
        End Function

        ''' <summary>Composition: the right transform is applied first.</summary>
        Public Function Multiply(right As Transform) As Transform
            Return New Transform With {.Origin = OfPoint(right.Origin), .BasisX = OfVector(right.BasisX),
                .BasisY = OfVector(right.BasisY), .BasisZ = OfVector(right.BasisZ)}
        End Function

        Public Shared Operator *(left As Transform, right As Transform) As Transform
            Return left.Multiply(right)
        End Operator
    End Class

    ''' <summary>Base of everything a geometry query returns.</summary>
    Public MustInherit Class GeometryObject
        Friend Sub New()
        End Sub
    End Class

    ''' <summary>Bounded or unbounded curve over the raw parameter range m_T0..m_T1.</summary>
    Public MustInherit Class Curve
        Inherits GeometryObject
        Friend m_T0, m_T1 As Double
        Friend m_Bound As Boolean = True

        Friend MustOverride Function PointAt(t As Double) As XYZ
        ''' <summary>Length per unit of raw parameter.</summary>
        Friend MustOverride Function Scale() As Double
        Friend MustOverride Function Segments() As Integer
        Friend MustOverride Function Transformed(t As Transform) As Curve

        Public ReadOnly Property IsBound As Boolean
            Get
                Return m_Bound
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return (m_T1 - m_T0) * Scale()
            End Get
        End Property

        Public Function GetEndPoint(index As Integer) As XYZ
            If index < 0 OrElse index > 1 Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Return PointAt(If(index = 0, m_T0, m_T1))
        End Function

        Public Function Evaluate(parameter As Double, normalized As Boolean) As XYZ
            Return PointAt(If(normalized, m_T0 + parameter * (m_T1 - m_T0), parameter))
        End Function

        ''' <summary>Points along the curve, ends included.</summary>
        Public Function Tessellate() As IList(Of XYZ)
            Dim n As Integer = Segments(), pts As New List(Of XYZ)
            For i As Integer = 0 To n
                pts.Add(Evaluate(i / n, True))
            Next
            Return pts
        End Function

        Public Function CreateTransformed(transform As Transform) As Curve
            Return Transformed(transform)
        End Function

        Friend Sub MakeUnbound()
            m_Bound = False
        End Sub
    End Class

    ''' <summary>Straight line; bound lines run from Origin along unit Direction for Length.</summary>
    Public Class Line
        Inherits Curve
        Private ReadOnly m_Origin, m_Direction As XYZ

        Private Sub New(origin As XYZ, direction As XYZ, length As Double, bound As Boolean)
            m_Origin = origin : m_Direction = direction : m_T1 = length : m_Bound = bound
        End Sub

        ''' <summary>Throws for ends closer than the host's short-curve tolerance.</summary>
        Public Shared Function CreateBound(endpoint1 As XYZ, endpoint2 As XYZ) As Line
            Dim len As Double = endpoint1.DistanceTo(endpoint2)
            If len < 0.00256 Then Throw New ArgumentException("Curve length is too small for Revit's tolerance.")
            Return New Line(endpoint1, (endpoint2 - endpoint1) / len, len, True)
        End Function

        Public Shared Function CreateUnbound(origin As XYZ, direction As XYZ) As Line
            Return New Line(origin, direction.Normalize(), 0, False)
        End Function

        Public ReadOnly Property Origin As XYZ
            Get
                Return m_Origin
            End Get
        End Property

        Public ReadOnly Property Direction As XYZ
            Get
                Return m_Direction
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As XYZ
            Return m_Origin + m_Direction * t
        End Function

        Friend Overrides Function Scale() As Double
            Return 1
        End Function

        Friend Overrides Function Segments() As Integer
            Return 1
        End Function

        Friend Overrides Function Transformed(t As Transform) As Curve
            Return New Line(t.OfPoint(m_Origin), t.OfVector(m_Direction), m_T1, m_Bound)
        End Function
    End Class

    ''' <summary>Circular arc: Center + Radius*(XDirection*cos a + YDirection*sin a), a from start to end angle.</summary>
    Public Class Arc
        Inherits Curve
        Private ReadOnly m_Center, m_XDir, m_YDir As XYZ
        Private ReadOnly m_Radius As Double

        Friend Sub New(center As XYZ, radius As Double, startAngle As Double, endAngle As Double, xAxis As XYZ, yAxis As XYZ)
            m_Center = center : m_Radius = radius : m_T0 = startAngle : m_T1 = endAngle
            m_XDir = xAxis.Normalize() : m_YDir = yAxis.Normalize()
        End Sub

        ''' <summary>Arc from end0 to end1 through pointOnArc.</summary>
        Public Shared Function Create(end0 As XYZ, end1 As XYZ, pointOnArc As XYZ) As Arc
            Dim a As XYZ = end0 - pointOnArc, b As XYZ = end1 - pointOnArc, axb As XYZ = a.CrossProduct(b)
            Dim d As Double = axb.DotProduct(axb)
            If d < 0.0000000001 OrElse a.GetLength() < 0.00256 OrElse b.GetLength() < 0.00256 Then
                Throw New ArgumentException("The points are collinear or coincident.")
            End If
            Dim center As XYZ = pointOnArc + (b * a.DotProduct(a) - a * b.DotProduct(b)).CrossProduct(axb) / (2 * d)
            Dim normal As XYZ = (pointOnArc - end0).CrossProduct(end1 - pointOnArc).Normalize()
            Dim xDir As XYZ = (end0 - center).Normalize(), yDir As XYZ = normal.CrossProduct(xDir)
            Dim v As XYZ = end1 - center
            Dim endAngle As Double = Math.Atan2(v.DotProduct(yDir), v.DotProduct(xDir))
            If endAngle <= 0 Then endAngle += 2 * Math.PI
            Return New Arc(center, end0.DistanceTo(center), 0, endAngle, xDir, yDir)
        End Function

        Public ReadOnly Property Center As XYZ
            Get
                Return m_Center
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return m_Radius
            End Get
        End Property

        Public ReadOnly Property XDirection As XYZ
            Get
                Return m_XDir
            End Get
        End Property

        Public ReadOnly Property YDirection As XYZ
            Get
                Return m_YDir
            End Get
        End Property

        Public ReadOnly Property Normal As XYZ
            Get
                Return m_XDir.CrossProduct(m_YDir)
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As XYZ
            Return m_Center + (m_XDir * Math.Cos(t) + m_YDir * Math.Sin(t)) * m_Radius
        End Function

        Friend Overrides Function Scale() As Double
            Return m_Radius
        End Function

        ''' <summary>One segment per 10 degrees, at least two.</summary>
        Friend Overrides Function Segments() As Integer
            Return Math.Max(2, CInt(Math.Ceiling((m_T1 - m_T0) / (Math.PI / 18) - 0.000000001)))
        End Function

        Friend Overrides Function Transformed(t As Transform) As Curve
            Dim x As XYZ = t.OfVector(m_XDir)
            Return New Arc(t.OfPoint(m_Center), m_Radius * x.GetLength(), m_T0, m_T1, x, t.OfVector(m_YDir)) With {.m_Bound = m_Bound}
        End Function
    End Class

    ''' <summary>Ordered chain of curves (one boundary loop).</summary>
    Public Class CurveLoop
        Implements IEnumerable(Of Curve)
        Private ReadOnly m_Curves As New List(Of Curve)

        Public Sub New()
        End Sub

        Public Sub Append(curve As Curve)
            m_Curves.Add(curve)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Curve) Implements IEnumerable(Of Curve).GetEnumerator
            Return m_Curves.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return m_Curves.GetEnumerator()
        End Function
    End Class

    ''' <summary>List of curves with a 0-based Item and Size.</summary>
    Public Class CurveArray
        Implements IEnumerable(Of Curve)
        Private ReadOnly m_Curves As New List(Of Curve)

        Public Sub New()
        End Sub

        Public Sub Append(curve As Curve)
            m_Curves.Add(curve)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return m_Curves.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Curve
            Get
                Return m_Curves(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Curve) Implements IEnumerable(Of Curve).GetEnumerator
            Return m_Curves.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return m_Curves.GetEnumerator()
        End Function
    End Class

    ''' <summary>Axis-aligned box.</summary>
    Public Class BoundingBoxXYZ
        Public Property Min As XYZ = XYZ.Zero
        Public Property Max As XYZ = XYZ.Zero
    End Class

    ''' <summary>Reference to a piece of geometry (no data here).</summary>
    Public Class Reference
        Friend Sub New()
        End Sub
    End Class

End Namespace
