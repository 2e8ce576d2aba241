' Stand-in for the host's API (Revit 2020 Extensions, REX): plain in-memory replacement so the add-in can run here.
Option Explicit On

Imports Autodesk.Revit.DB
Imports REX.ContentGenerator.Families

Namespace Autodesk.REX.Framework

    ''' <summary>Assembly resolving of the REX framework; nothing is loaded here.</summary>
    Public Class REXAssemblies
        Public Shared Function Resolve(sender As Object, args As ResolveEventArgs, version As String, assembly As Reflection.Assembly) As Reflection.Assembly
            Return Nothing
        End Function
    End Class

End Namespace

Namespace REX.ContentGenerator.Families

    Public Enum ECategoryType
        Undefined = 0
        Framing = 1
        Column = 2
    End Enum

    ''' <summary>Section shapes; the SECTION_TYPE_ names of the same shape share its value.</summary>
    Public Enum ESectionType
        Undefined = 0
        Rectangular
        Circular
        DiameterCircular
        Channel
        ChannelTypeI
        ChannelTypeIOutOfPlane
        ISectionUnsymmetricType
        AsymmetricISection
        BuiltUpBoxGirder
        BuiltUpBoxGirder1C
        RectangularHSS
        RoundHssTube
        VoidedTee
        PrecastSingleTee
        PrecastInvertedTee
        AReinforcement
        UPnCPtype
        UEType
        UNPlusCWebType
        EType
        EZType
        HPShape
        SECTION_TYPE_RECTANGULAR_SECTION = Rectangular
        SECTION_TYPE_ROUND_BAR_SECTION = DiameterCircular
        SECTION_TYPE_SINGLE_TEE_SECTION = PrecastSingleTee
        SECTION_TYPE_SQUARE_SOLID_SECTION = 100
        SECTION_TYPE_PLATE_SECTION
        SECTION_TYPE_DOUBLE_TEE_SECTION
        SECTION_TYPE_DOUBLE_TEES_SECTION
        SECTION_TYPE_L_SHAPED_TEE_SECTION
        SECTION_TYPE_PRECAST_RECTANGULAR_SECTION
        SECTION_TYPE_PRECAST_RECTANGULAR_CUT_END_SECTION
        SECTION_TYPE_SOLID_FLAT_SLAB_SECTION
    End Enum

    ''' <summary>Base of the family descriptions the converter returns.</summary>
    Public Class REXFamilyType
    End Class

    ''' <summary>Family described by a parametric section.</summary>
    Public Class REXFamilyType_ParamSection
        Inherits REXFamilyType
        Public Property Parameters As New REXSectionParamDescription
    End Class

    Public Class REXSectionParamDescription
        Public Property SectionType As ESectionType
        Public Property Dimensions As New REXSectionParamDimensions
    End Class

    ''' <summary>Section dimensions in feet (0 when the shape has none).</summary>
    Public Class REXSectionParamDimensions
        Public Property b As Double
        Public Property b1 As Double
        Public Property b2 As Double
        Public Property d As Double
        Public Property h As Double
        Public Property t As Double
        Public Property tf As Double
        Public Property tf1 As Double
        Public Property tf2 As Double
        Public Property tw As Double
    End Class

End Namespace

Namespace REX.ContentGenerator.Converters

    ''' <summary>Reads a family symbol's section from its own type parameters.</summary>
    Public Class RVTFamilyConverter
        Private ReadOnly m_Document As Document

        Public Sub New(document As Document, b As Boolean)
            m_Document = document
        End Sub

        ''' <summary>
        ''' Section of the instance's symbol: dimensions from the symbol parameters named b, h, tf, tw, ...,
        ''' the shape from which of them exist and the family name. Nothing when no shape fits.
        ''' </summary>
        Public Function GetFamily(element As Element, category As ECategoryType) As REXFamilyType
            Dim symbol As FamilySymbol = If(TryCast(element, FamilySymbol), TryCast(element, FamilyInstance)?.Symbol)
            If symbol Is Nothing Then Return Nothing
            Dim has = Function(n As String) symbol.LookupParameter(n) IsNot Nothing
            Dim val = Function(n As String) If(has(n), symbol.LookupParameter(n).AsDouble(), 0.0)
            Dim dims As New REXSectionParamDimensions With {.b = val("b"), .b1 = val("b1"), .b2 = val("b2"), .d = val("d"),
                .h = val("h"), .t = val("t"), .tf = val("tf"), .tf1 = val("tf1"), .tf2 = val("tf2"), .tw = val("tw")}
            Dim fam As String = If(symbol.FamilyName, "").ToUpperInvariant()
            Dim st As ESectionType
            If has("b1") AndAlso has("b2") AndAlso has("tf1") AndAlso has("tf2") AndAlso has("tw") Then
                st = ESectionType.AsymmetricISection
            ElseIf has("b") AndAlso has("h") AndAlso has("tf") AndAlso has("tw") Then
                If fam.Contains("CHANNEL") Then
                    st = ESectionType.Channel
                ElseIf fam.Contains("BOX") Then
                    st = ESectionType.BuiltUpBoxGirder
                ElseIf fam.Contains("TEE") Then
                    st = If(fam.Contains("VOID") OrElse fam.Contains("L-SHAPED"), ESectionType.VoidedTee, ESectionType.PrecastSingleTee)
                Else
                    st = ESectionType.ISectionUnsymmetricType
                End If
            ElseIf has("t") AndAlso has("d") Then
                st = ESectionType.RoundHssTube
            ElseIf has("t") AndAlso has("b") AndAlso has("h") Then
                st = ESectionType.RectangularHSS
            ElseIf has("b") AndAlso has("h") Then
                st = ESectionType.Rectangular
            ElseIf (has("d") OrElse has("b")) AndAlso Not has("tf") AndAlso Not has("tw") Then
                st = If(fam.Contains("BAR"), ESectionType.DiameterCircular, ESectionType.Circular)
            Else
                Return Nothing
            End If
            Return New REXFamilyType_ParamSection With {.Parameters = New REXSectionParamDescription With {.SectionType = st, .Dimensions = dims}}
        End Function
    End Class

End Namespace

' Namespaces the add-in imports without using a member of them here.
Namespace REX.ContentGenerator
    Friend Module modContentGenerator
    End Module
End Namespace

Namespace REX.ContentGenerator.Families.Types
    Friend Module modFamiliesTypes
    End Module
End Namespace

Namespace REX.ContentGenerator.Shapes
    Friend Module modShapes
    End Module
End Namespace

Namespace REX.ContentGenerator.DataDefinitionService
    Friend Module modDataDefinitionService
    End Module
End Namespace

Namespace REX.Framework.UI
    Friend Module modFrameworkUI
    End Module
End Namespace
