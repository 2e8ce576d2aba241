' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.Creation

    ''' <summary>Makes plain objects for the application.</summary>
    Public Class Application
        Public Function NewCategorySet() As CategorySet
            Return New CategorySet()
        End Function

        Public Function NewGeometryOptions() As Options
            Return New Options()
        End Function

        Public Function NewInstanceBinding(categories As CategorySet) As InstanceBinding
            Return New InstanceBinding(categories)
        End Function
    End Class

    ''' <summary>Makes elements in a document.</summary>
    Public Class Document
        Private ReadOnly m_Doc As DB.Document

        Friend Sub New(doc As DB.Document)
            m_Doc = doc
        End Sub

        ''' <summary>A beam, brace or slanted column along the curve.</summary>
        Public Function NewFamilyInstance(curve As Curve, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return New FamilyInstance(m_Doc, symbol, New LocationCurve(curve), level, structuralType, Nothing)
        End Function

        ''' <summary>A column, footing or other point-placed instance.</summary>
        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, level As Level, structuralType As StructuralType) As FamilyInstance
            Return New FamilyInstance(m_Doc, symbol, New LocationPoint(location), level, structuralType, Nothing)
        End Function

        Public Function NewFamilyInstance(location As XYZ, symbol As FamilySymbol, host As Element, level As Level, structuralType As StructuralType) As FamilyInstance
            Return New FamilyInstance(m_Doc, symbol, New LocationPoint(location), level, structuralType, host)
        End Function

        Public Function NewFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean) As Floor
            Return New Floor(m_Doc, profile, floorType, level, structural)
        End Function

        Public Function NewFloor(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean, normal As XYZ) As Floor
            Return New Floor(m_Doc, profile, floorType, level, structural)
        End Function

        Public Function NewFoundationSlab(profile As CurveArray, floorType As FloorType, level As Level, structural As Boolean, normal As XYZ) As Floor
            Return New Floor(m_Doc, profile, floorType, level, structural)
        End Function

        ''' <summary>A floor rising along the arrow (plan direction from its start) by slope, rise over run.</summary>
        Public Function NewSlab(profile As CurveArray, level As Level, slopedArrow As Line, slope As Double, isStructural As Boolean) As Floor
            Dim tail = slopedArrow.GetEndPoint(0), dir = slopedArrow.GetEndPoint(1) - tail
            Dim run = Math.Sqrt(dir.X * dir.X + dir.Y * dir.Y)
            Dim lift = Function(p As XYZ) New XYZ(p.X, p.Y, p.Z + slope * ((p.X - tail.X) * dir.X + (p.Y - tail.Y) * dir.Y) / run)
            Dim outline = profile.Select(Function(c) If(TypeOf c Is Arc, CType(Arc.Create(lift(c.GetEndPoint(0)), lift(c.GetEndPoint(1)), lift(c.Evaluate(0.5, True))), Curve),
                                                          Line.CreateBound(lift(c.GetEndPoint(0)), lift(c.GetEndPoint(1))))).ToList()
            Dim ft = m_Doc.AllElements.OfType(Of FloorType)().First(Function(t) Not t.IsFoundationSlab)
            Return New Floor(m_Doc, profile, ft, level, isStructural, outline)
        End Function

        ''' <summary>An opening of the profile in a wall or floor.</summary>
        Public Function NewOpening(hostElement As Element, profile As CurveArray, bPerpendicularFace As Boolean) As Opening
            Return New Opening(m_Doc, hostElement, If(TypeOf hostElement Is Wall, BuiltInCategory.OST_SWallRectOpening, BuiltInCategory.OST_FloorOpening), profile, Nothing)
        End Function

        ''' <summary>A rectangular wall opening between two corner points.</summary>
        Public Function NewOpening(wall As Wall, pntStart As XYZ, pntEnd As XYZ) As Opening
            Return New Opening(m_Doc, wall, BuiltInCategory.OST_SWallRectOpening, Nothing, New List(Of XYZ) From {pntStart, pntEnd})
        End Function

        ''' <summary>A shaft opening between two levels.</summary>
        Public Function NewOpening(bottomLevel As Level, topLevel As Level, profile As CurveArray) As Opening
            Dim o As New Opening(m_Doc, Nothing, BuiltInCategory.OST_ShaftOpening, profile, Nothing)
            o.LevelId = bottomLevel.Id
            Return o
        End Function
    End Class

End Namespace
