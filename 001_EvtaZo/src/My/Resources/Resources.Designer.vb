Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EvtaZo.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_CATEGORY_NAME.
        '''</summary>
        Friend ReadOnly Property categoryName() As String
            Get
                Return ResourceManager.GetString("categoryName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Category Parameters.
        '''</summary>
        Friend ReadOnly Property CategoryName1() As String
            Get
                Return ResourceManager.GetString("CategoryName1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Category Type Parameters.
        '''</summary>
        Friend ReadOnly Property CategoryName2() As String
            Get
                Return ResourceManager.GetString("CategoryName2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Category Instance Parameters.
        '''</summary>
        Friend ReadOnly Property CategoryName3() As String
            Get
                Return ResourceManager.GetString("CategoryName3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_COLUMNS.
        '''</summary>
        Friend ReadOnly Property nameStructuralColumns() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumns", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_COLUMNS_CONCRETE.
        '''</summary>
        Friend ReadOnly Property nameStructuralColumnsConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsConcrete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_COLUMNS_STEEL.
        '''</summary>
        Friend ReadOnly Property nameStructuralColumnsSteel() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsSteel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_COLUMNS_WOOD.
        '''</summary>
        Friend ReadOnly Property nameStructuralColumnsWood() As String
            Get
                Return ResourceManager.GetString("nameStructuralColumnsWood", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_FRAMING.
        '''</summary>
        Friend ReadOnly Property nameStructuralFraming() As String
            Get
                Return ResourceManager.GetString("nameStructuralFraming", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_FRAMING_CONCRETE.
        '''</summary>
        Friend ReadOnly Property nameStructuralFramingConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingConcrete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_FRAMING_PRECAST_CONCRETE.
        '''</summary>
        Friend ReadOnly Property nameStructuralFramingPrecaseConcrete() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingPrecaseConcrete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_FRAMING_STEEL.
        '''</summary>
        Friend ReadOnly Property nameStructuralFramingSteel() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingSteel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_NAME_STRUCTURAL_FRAMING_WOOD.
        '''</summary>
        Friend ReadOnly Property nameStructuralFramingWood() As String
            Get
                Return ResourceManager.GetString("nameStructuralFramingWood", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STR_ANGLE.
        '''</summary>
        Friend ReadOnly Property strAngle() As String
            Get
                Return ResourceManager.GetString("strAngle", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 1007.
        '''</summary>
        Friend ReadOnly Property strCONCRETE_RECTANGULAR_BEAM() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_RECTANGULAR_BEAM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 1008.
        '''</summary>
        Friend ReadOnly Property strCONCRETE_RECTANGULAR_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_RECTANGULAR_COLUMN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 1009.
        '''</summary>
        Friend ReadOnly Property strCONCRETE_ROUND_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_ROUND_COLUMN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 1006.
        '''</summary>
        Friend ReadOnly Property strCONCRETE_SQUARE_COLUMN() As String
            Get
                Return ResourceManager.GetString("strCONCRETE_SQUARE_COLUMN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DEPTH.
        '''</summary>
        Friend ReadOnly Property strDEPTH() As String
            Get
                Return ResourceManager.GetString("strDEPTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Half OD.
        '''</summary>
        Friend ReadOnly Property String1() As String
            Get
                Return ResourceManager.GetString("String1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to OD.
        '''</summary>
        Friend ReadOnly Property String2() As String
            Get
                Return ResourceManager.GetString("String2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to LENGTH.
        '''</summary>
        Friend ReadOnly Property strLENGTH() As String
            Get
                Return ResourceManager.GetString("strLENGTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to PLATE.
        '''</summary>
        Friend ReadOnly Property strPlate() As String
            Get
                Return ResourceManager.GetString("strPlate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3005.
        '''</summary>
        Friend ReadOnly Property strPRECAST_DOUBLE_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_DOUBLE_TEE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3001.
        '''</summary>
        Friend ReadOnly Property strPRECAST_INVERTED_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_INVERTED_TEE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3003.
        '''</summary>
        Friend ReadOnly Property strPRECAST_L_SHAPED_BEAM() As String
            Get
                Return ResourceManager.GetString("strPRECAST_L_SHAPED_BEAM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3006.
        '''</summary>
        Friend ReadOnly Property strPRECAST_RECTANGULAR_BEAM() As String
            Get
                Return ResourceManager.GetString("strPRECAST_RECTANGULAR_BEAM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3000.
        '''</summary>
        Friend ReadOnly Property strPRECAST_RECTANGULAR_COLUMN() As String
            Get
                Return ResourceManager.GetString("strPRECAST_RECTANGULAR_COLUMN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 3004.
        '''</summary>
        Friend ReadOnly Property strPRECAST_SINGLE_TEE() As String
            Get
                Return ResourceManager.GetString("strPRECAST_SINGLE_TEE", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 4000.
        '''</summary>
        Friend ReadOnly Property strPSL_PARALLEL_STRAND_LUMBER_COLUMN() As String
            Get
                Return ResourceManager.GetString("strPSL_PARALLEL_STRAND_LUMBER_COLUMN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to ROUND BAR.
        '''</summary>
        Friend ReadOnly Property strRoundBar() As String
            Get
                Return ResourceManager.GetString("strRoundBar", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SEAT.
        '''</summary>
        Friend ReadOnly Property strSeat() As String
            Get
                Return ResourceManager.GetString("strSeat", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to SLAB DEPTH.
        '''</summary>
        Friend ReadOnly Property strSLAB_DEPTH() As String
            Get
                Return ResourceManager.GetString("strSLAB_DEPTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to STEM WIDTH.
        '''</summary>
        Friend ReadOnly Property strSTEM_WIDTH() As String
            Get
                Return ResourceManager.GetString("strSTEM_WIDTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to TEE WIDTH.
        '''</summary>
        Friend ReadOnly Property strTEE_WIDTH() As String
            Get
                Return ResourceManager.GetString("strTEE_WIDTH", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to THICKNESS.
        '''</summary>
        Friend ReadOnly Property strTHICKNESS() As String
            Get
                Return ResourceManager.GetString("strTHICKNESS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Columns.
        '''</summary>
        Friend ReadOnly Property StructuralColumns() As String
            Get
                Return ResourceManager.GetString("StructuralColumns", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Columns Concrete.
        '''</summary>
        Friend ReadOnly Property StructuralColumnsConcrete() As String
            Get
                Return ResourceManager.GetString("StructuralColumnsConcrete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Columns Steel.
        '''</summary>
        Friend ReadOnly Property StructuralColumnsSteel() As String
            Get
                Return ResourceManager.GetString("StructuralColumnsSteel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Columns Wood.
        '''</summary>
        Friend ReadOnly Property StructuralColumnsWood() As String
            Get
                Return ResourceManager.GetString("StructuralColumnsWood", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Framing.
        '''</summary>
        Friend ReadOnly Property StructuralFraming() As String
            Get
                Return ResourceManager.GetString("StructuralFraming", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Framing Concrete.
        '''</summary>
        Friend ReadOnly Property StructuralFramingConcrete() As String
            Get
                Return ResourceManager.GetString("StructuralFramingConcrete", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Framing Steel.
        '''</summary>
        Friend ReadOnly Property StructuralFramingSteel() As String
            Get
                Return ResourceManager.GetString("StructuralFramingSteel", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Structural Framing Wood.
        '''</summary>
        Friend ReadOnly Property StructuralFramingWood() As String
            Get
                Return ResourceManager.GetString("StructuralFramingWood", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to WIDTH.
        '''</summary>
        Friend ReadOnly Property strWIDTH() As String
            Get
                Return ResourceManager.GetString("strWIDTH", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
