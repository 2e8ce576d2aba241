' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>Where an element is; moving it changes the element's own location.</summary>
    Public Class Location
        Friend Owner As Element

        Public Overridable Function Move(translation As XYZ) As Boolean
            Return False
        End Function

        Public Overridable Function Rotate(axis As Line, angle As Double) As Boolean
            Return False
        End Function
    End Class

    Public Class LocationPoint
        Inherits Location

        Public Sub New(point As XYZ)
            Me.Point = point
        End Sub

        Private m_Point As XYZ
        Public Property Point As XYZ
            Get
                Return m_Point
            End Get
            Set(value As XYZ)
                m_Point = value
                Owner?.OnChanged()
            End Set
        End Property

        Public Property Rotation As Double

        Public Overrides Function Move(translation As XYZ) As Boolean
            Point = Point + translation
            Return True
        End Function

        ''' <summary>Turns the point about the axis; the rotation grows by the angle about +Z.</summary>
        Public Overrides Function Rotate(axis As Line, angle As Double) As Boolean
            Point = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin).OfPoint(Point)
            Rotation += If(axis.Direction.Z < 0, -angle, angle)
            Return True
        End Function
    End Class

    Public Class LocationCurve
        Inherits Location

        Public Sub New(curve As Curve)
            Me.Curve = curve
        End Sub

        Private m_Curve As Curve
        Public Property Curve As Curve
            Get
                Return m_Curve
            End Get
            Set(value As Curve)
                m_Curve = value
                Owner?.OnChanged()
            End Set
        End Property

        Public Overrides Function Move(translation As XYZ) As Boolean
            Curve = Curve.CreateTransformed(Transform.CreateTranslation(translation))
            Return True
        End Function

        Public Overrides Function Rotate(axis As Line, angle As Double) As Boolean
            Curve = Curve.CreateTransformed(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin))
            Return True
        End Function
    End Class

End Namespace
