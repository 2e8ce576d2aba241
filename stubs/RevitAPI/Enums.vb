' Stand-in for the host's API (Revit 2020): plain in-memory replacement so the add-in can run here.
Option Explicit On

Namespace Autodesk.Revit.DB

    ''' <summary>Built-in categories (ids as the host numbers them).</summary>
    Public Enum BuiltInCategory
        INVALID = -1
        OST_Walls = -2000011
        OST_Floors = -2000032
        OST_Grids = -2000220
        OST_Levels = -2000240
        OST_ShaftOpening = -2000996
        OST_SWallRectOpening = -2001352
        OST_FloorOpening = -2000898
        OST_StructuralColumns = -2001330
        OST_StructuralFraming = -2001320
        OST_StructuralFoundation = -2001300
        OST_LoadCases = -2000970
        OST_Materials = -2000700
        OST_LoadCasesDead = -2005211
        OST_LoadCasesLive = -2005212
        OST_LoadCasesWind = -2005213
        OST_LoadCasesSnow = -2005214
        OST_LoadCasesRoofLive = -2005215
        OST_LoadCasesAccidental = -2005216
        OST_LoadCasesTemperature = -2005217
        OST_LoadCasesSeismic = -2005218
    End Enum

    ''' <summary>Built-in parameters the add-in reads or writes (ETABS_GUID is the add-in's own).</summary>
    Public Enum BuiltInParameter
            INVALID = -1
            ANALYTICAL_MATERIAL_PARAM
            ELEM_REFERENCE_NAME
            ELEMENT_IS_CURVE_DRIVEN
            END_Y_OFFSET_VALUE
            END_Z_OFFSET_VALUE
            ETABS_GUID
            FAMILY_BASE_LEVEL_OFFSET_PARAM
            FAMILY_BASE_LEVEL_PARAM
            FAMILY_TOP_LEVEL_OFFSET_PARAM
            FAMILY_TOP_LEVEL_PARAM
            FLOOR_ATTR_DEFAULT_THICKNESS_COMPOSITE_PARAM
            HOST_AREA_COMPUTED
            INSTANCE_REFERENCE_LEVEL_PARAM
            INSTANCE_ROTATION_PARAM
            LOAD_FORCE_X
            LOAD_FORCE_Y
            LOAD_FORCE_Z
            LOAD_MOMENT_X
            LOAD_MOMENT_Y
            LOAD_MOMENT_Z
            LOAD_NATURE_PARAM
            PHY_MATERIAL_PARAM_CLASS
            REBAR_BAR_DIAMETER
            REBAR_ELEM_QUANTITY_OF_BARS
            SLANTED_COLUMN_TYPE_PARAM
            START_Y_JUSTIFICATION
            START_Y_OFFSET_VALUE
            START_Z_JUSTIFICATION
            START_Z_OFFSET_VALUE
            STRUCTURAL_BEAM_END0_ELEVATION
            STRUCTURAL_BEAM_END1_ELEVATION
            STRUCTURAL_BEND_DIR_ANGLE
            STRUCTURAL_BOTTOM_RELEASE_FX
            STRUCTURAL_BOTTOM_RELEASE_FY
            STRUCTURAL_BOTTOM_RELEASE_FZ
            STRUCTURAL_BOTTOM_RELEASE_MX
            STRUCTURAL_BOTTOM_RELEASE_MY
            STRUCTURAL_BOTTOM_RELEASE_MZ
            STRUCTURAL_BOTTOM_RELEASE_TYPE
            STRUCTURAL_CAMBER
            STRUCTURAL_END_RELEASE_FX
            STRUCTURAL_END_RELEASE_FY
            STRUCTURAL_END_RELEASE_FZ
            STRUCTURAL_END_RELEASE_MX
            STRUCTURAL_END_RELEASE_MY
            STRUCTURAL_END_RELEASE_MZ
            STRUCTURAL_END_RELEASE_TYPE
            STRUCTURAL_FLOOR_REF_ANGLE
            STRUCTURAL_MATERIAL_PARAM
            STRUCTURAL_MATERIAL_PARAM_BEHAVIOR
            STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION
            STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_X
            STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Y
            STRUCTURAL_MATERIAL_PARAM_COEFFICIENT_OF_THERMAL_EXPANSION_Z
            STRUCTURAL_MATERIAL_PARAM_CONCRETE_COMPRESSION
            STRUCTURAL_MATERIAL_PARAM_DENSITY
            STRUCTURAL_MATERIAL_PARAM_LIGHTWEIGHT
            STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_METAL
            STRUCTURAL_MATERIAL_PARAM_MINIMUM_TENSILE_STRESS_REBAR
            STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_METAL
            STRUCTURAL_MATERIAL_PARAM_MINIMUM_YIELD_STRESS_REBAR
            STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY
            STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_X
            STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Y
            STRUCTURAL_MATERIAL_PARAM_MODULUS_OF_ELASTICITY_Z
            STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO
            STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_X
            STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Y
            STRUCTURAL_MATERIAL_PARAM_POISSONS_RATIO_Z
            STRUCTURAL_MATERIAL_PARAM_REDUCTION_FACTOR_METAL
            STRUCTURAL_MATERIAL_PARAM_RESISTANCE_CALC_STRENGTH
            STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS
            STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_X
            STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Y
            STRUCTURAL_MATERIAL_PARAM_SHEAR_MODULUS_Z
            STRUCTURAL_MATERIAL_PARAM_SHEAR_STRENGTH_REDUCTIION
            STRUCTURAL_NUMBER_OF_STUDS
            STRUCTURAL_START_RELEASE_FX
            STRUCTURAL_START_RELEASE_FY
            STRUCTURAL_START_RELEASE_FZ
            STRUCTURAL_START_RELEASE_MX
            STRUCTURAL_START_RELEASE_MY
            STRUCTURAL_START_RELEASE_MZ
            STRUCTURAL_START_RELEASE_TYPE
            STRUCTURAL_TOP_RELEASE_FX
            STRUCTURAL_TOP_RELEASE_FY
            STRUCTURAL_TOP_RELEASE_FZ
            STRUCTURAL_TOP_RELEASE_MX
            STRUCTURAL_TOP_RELEASE_MY
            STRUCTURAL_TOP_RELEASE_MZ
            STRUCTURAL_TOP_RELEASE_TYPE
            Y_JUSTIFICATION
            Y_LEVEL_JUSTIFICATION
            Y_OFFSET_VALUE
            YZ_JUSTIFICATION
            Z_JUSTIFICATION
            Z_LEVEL_JUSTIFICATION
            Z_OFFSET_VALUE
            LEVEL_ELEV
            WALL_BASE_CONSTRAINT
            WALL_BASE_OFFSET
            WALL_HEIGHT_TYPE
            WALL_USER_HEIGHT_PARAM
            WALL_STRUCTURAL_SIGNIFICANT
            LEVEL_PARAM
            FLOOR_PARAM_IS_STRUCTURAL
            FLOOR_HEIGHTABOVELEVEL_PARAM
            SYMBOL_NAME_PARAM
            ALL_MODEL_FAMILY_NAME
    End Enum

    Public Enum BuiltInParameterGroup
        INVALID = -1
        PG_MATERIALS
        PG_DATA
        PG_IDENTITY_DATA
        PG_STRUCTURAL
    End Enum

    Public Enum StorageType
        None
        [Integer]
        [Double]
        [String]
        ElementId
    End Enum

    Public Enum ParameterType
        Invalid
        Text
        [Integer]
        Number
        Length
        Angle
        Material
        YesNo
    End Enum

    Public Enum StructDeckEmbeddingType
        Merge
        Subtract
        Invalid
    End Enum

    Public Enum StructuralAssetClass
        Undefined
        Basic
        Generic
        Metal
        Concrete
        Wood
        Liquid
        Gas
        Plastic
    End Enum

    Public Enum StructuralBehavior
        Isotropic
        Orthotropic
        TransverseIsotropic
    End Enum

    Public Enum TransactionStatus
        Uninitialized
        Started
        RolledBack
        Committed
        Pending
        [Error]
        Proceed
    End Enum

    Public Enum UnitType
        UT_Undefined = -2
        UT_Custom = -1
        UT_Length = 0
        UT_Area
        UT_Volume
        UT_Angle
        UT_Force
    End Enum

    Public Enum DisplayUnitType
        DUT_UNDEFINED = -2
        DUT_DECIMAL_FEET = 1
        DUT_NEWTONS = 15
        DUT_KILONEWTONS = 16
        DUT_KIPS = 18
    End Enum

    Public Enum ViewDetailLevel
        Undefined
        Coarse
        Medium
        Fine
    End Enum

    Public Enum FamilySource
        Family
        Project
    End Enum

    Public Enum MaterialFunctionAssignment
        [Structure]
        Substrate
        Insulation
        Finish1
        Finish2
        Membrane
        StructuralDeck
    End Enum

End Namespace

Namespace Autodesk.Revit.Attributes

    Public Enum RegenerationOption
        Manual
    End Enum

    Public Enum TransactionMode
        Manual
        [ReadOnly]
    End Enum

    ''' <summary>How the host regenerates around the command.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public Sub New(opt As RegenerationOption)
            [Option] = opt
        End Sub
        Public ReadOnly Property [Option] As RegenerationOption
    End Class

    ''' <summary>How the host handles transactions for the command.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
        Public ReadOnly Property Mode As TransactionMode
    End Class

End Namespace

Namespace Autodesk.Revit.ApplicationServices

    Public Enum LanguageType
        Unknown = -1
        English_USA = 0
        German
        Spanish
        French
        Italian
        Dutch
        Chinese_Simplified
        Chinese_Traditional
        Japanese
    End Enum

End Namespace
