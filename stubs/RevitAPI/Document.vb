' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On
Option Strict Off

Namespace Autodesk.Revit.DB

    ''' <summary>An open project: elements kept in memory by id.</summary>
    Partial Public Class Document
        Private ReadOnly m_Elements As New SortedDictionary(Of Integer, Element)
        Private m_NextId As Integer = 100000

        ''' <summary>An empty project.</summary>
        Public Sub New()
            Create = New Creation.Document(Me)
            Settings = New Settings(Me)
            ParameterBindings = New BindingMap()
            ActiveView = New View(Me)
            AddTemplateContent()
        End Sub

        ''' <summary>What a new project from the structural template starts with: concrete and steel, wall and floor types.</summary>
        Private Sub AddTemplateContent()
            Const ksi As Double = 6894757.0 * 0.3048   ' one ksi in internal units (kg/(ft s2))
            Dim conc As New StructuralAsset("Concrete", StructuralAssetClass.Concrete) With {.Density = 2400 * 0.0283168,
                .YoungModulus = New XYZ(3600 * ksi, 3600 * ksi, 3600 * ksi), .PoissonRatio = New XYZ(0.2, 0.2, 0.2),
                .ShearModulus = New XYZ(1500 * ksi, 1500 * ksi, 1500 * ksi), .ThermalExpansionCoefficient = New XYZ(0.00001, 0.00001, 0.00001),
                .ConcreteCompression = 4 * ksi, .ConcreteBendingReinforcement = 60 * ksi, .ConcreteShearReinforcement = 60 * ksi, .ConcreteShearStrengthReduction = 1}
            Dim steel As New StructuralAsset("Steel", StructuralAssetClass.Metal) With {.Density = 7850 * 0.0283168,
                .YoungModulus = New XYZ(29000 * ksi, 29000 * ksi, 29000 * ksi), .PoissonRatio = New XYZ(0.3, 0.3, 0.3),
                .ShearModulus = New XYZ(11154 * ksi, 11154 * ksi, 11154 * ksi), .ThermalExpansionCoefficient = New XYZ(0.0000117, 0.0000117, 0.0000117),
                .MinimumYieldStress = 50 * ksi, .MinimumTensileStrength = 65 * ksi, .MetalReductionFactor = 1, .MetalResistanceCalculationStrength = 50 * ksi}
            Dim concId As ElementId = Nothing
            For Each a In {conc, steel}
                Dim m = CType(GetElement(Material.Create(Me, a.Name)), Material)
                m.MaterialClass = a.Name
                m.StructuralAssetId = PropertySetElement.Create(Me, a).Id
                If concId Is Nothing Then concId = m.Id
            Next
            Dim wt As New WallType(Me, "Generic - 8""")
            wt.SetCompoundStructure(CompoundStructure.CreateSimpleCompoundStructure({New CompoundStructureLayer(8 / 12, MaterialFunctionAssignment.[Structure], concId)}))
            Dim ft As New FloorType(Me, "Generic 12""", False)
            ft.SetCompoundStructure(CompoundStructure.CreateSimpleCompoundStructure({New CompoundStructureLayer(1, MaterialFunctionAssignment.[Structure], concId)}))
            Dim fs As New FloorType(Me, "12"" Foundation Slab", True)
            fs.SetCompoundStructure(ft.GetCompoundStructure())
        End Sub

        Public Property PathName As String = ""
        Public Property Title As String = "Project1"
        Public ReadOnly Property Create As Creation.Document
        Public ReadOnly Property Settings As Settings
        Public ReadOnly Property ParameterBindings As BindingMap
        Public Property ActiveView As View
        Friend Property Application As ApplicationServices.Application
        Private ReadOnly m_Units As New Units()

        ''' <summary>A fresh id for something that is not stored as an element (subcategories).</summary>
        Friend Function NewId() As ElementId
            m_NextId += 1
            Return New ElementId(m_NextId)
        End Function

        Friend Function AddElement(elem As Element) As ElementId
            m_NextId += 1
            m_Elements(m_NextId) = elem
            Return New ElementId(m_NextId)
        End Function

        ''' <summary>The element table as it is now (for rolling back).</summary>
        Friend Function Snapshot() As Dictionary(Of Integer, Element)
            Return New Dictionary(Of Integer, Element)(m_Elements)
        End Function

        Friend Sub Restore(before As Dictionary(Of Integer, Element))
            m_Elements.Clear()
            For Each kv In before
                m_Elements(kv.Key) = kv.Value
            Next
        End Sub

        ''' <summary>Every element, in id order.</summary>
        Friend ReadOnly Property AllElements As IEnumerable(Of Element)
            Get
                Return m_Elements.Values.ToList()
            End Get
        End Property

        Public Function GetElement(id As ElementId) As Element
            Dim e As Element = Nothing
            If id IsNot Nothing Then m_Elements.TryGetValue(id.IntegerValue, e)
            Return e
        End Function

        ''' <summary>Removes the elements and those they host; returns the ids removed.</summary>
        Public Function Delete(ids As ICollection(Of ElementId)) As ICollection(Of ElementId)
            Dim gone As New List(Of ElementId)
            Dim todo As New Queue(Of ElementId)(ids)
            While todo.Count > 0
                Dim id = todo.Dequeue()
                If Not m_Elements.Remove(id.IntegerValue) Then Continue While
                gone.Add(id)
                For Each e In m_Elements.Values
                    If e.HostElementId = id OrElse e.TypeId = id Then todo.Enqueue(e.Id)
                Next
            End While
            Return gone
        End Function

        Public Function Delete(id As ElementId) As ICollection(Of ElementId)
            Return Delete(New List(Of ElementId) From {id})
        End Function

        Public Function GetUnits() As Units
            Return m_Units
        End Function

        ''' <summary>Nothing to recompute: values are kept up to date as they are set.</summary>
        Public Sub Regenerate()
        End Sub
    End Class

End Namespace
