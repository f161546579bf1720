''' <summary>
''' Loads the tool's settings from an INI file into typed private fields, which are exposed as
''' read/write properties. Each setting is named by a constant of the form Section\Entry.
''' ReadGlobalOptions passes each name with a default to ReadOptionEntry or AddOptionEntry. These
''' split the name, fetch the value through GetProfileValueByType according to the default's runtime
''' type, and record the result in _OptionsList. Repeating groups (dialog properties, users and
''' mappings) are read as numbered entries into index-aligned lists until the first missing number.
''' Everything is read once in the constructor, and the profile is then set read-only; when the file
''' does not exist, no field is filled.
''' </summary>
Friend Class ToolGlobalPropertiesINI

#Region "Config option names"

    ''' <summary>
    ''' Section names are plain strings. Every option constant below is built as Section &amp; "\"
    ''' &amp; Entry, and AddOptionEntry and OptionExists split on that backslash to get the two INI
    ''' coordinates. For example, "ToolOptions\EnableLogging" gives section "ToolOptions" and entry
    ''' "EnableLogging".
    ''' </summary>
    Private Const CONF_SECT_GLOBAL As String = "ToolOptions"

    ''' <summary>
    ''' Unlike the other entry names, this one carries no section prefix, because ReadGlobalOptions
    ''' writes it directly together with CONF_SECT_GLOBAL instead of passing it through the
    ''' backslash split.
    ''' </summary>
    Private Const CONF_VERSION As String = "Version"
    ''' <summary>
    ''' Tag that is written to the Version entry only when defaults are being saved; nothing in this
    ''' class reads it back or compares against it.
    ''' </summary>
    Private Const CONF_THIS_VERSION As String = "V102"

    ''' <summary>
    ''' The logging switch is read into an Integer through the Integer overload of ReadOptionEntry,
    ''' while the other Enable* switches below are read into Booleans.
    ''' </summary>
    Private Const CONF_ENABLE_LOG As String = CONF_SECT_GLOBAL & "\" & "EnableLogging"
    Private Const CONF_ENABLE_PHYSICAL As String = CONF_SECT_GLOBAL & "\" & "EnablePhysicalCalculation"
    Private Const CONF_ENABLE_SHEETMETAL As String = CONF_SECT_GLOBAL & "\" & "EnableSheetMetalCalculation"
    Private Const CONF_ENABLE_ASSEMBLY As String = CONF_SECT_GLOBAL & "\" & "EnableAssemblyCalculation"
    Private Const CONF_ENABLE_DRAFT As String = CONF_SECT_GLOBAL & "\" & "EnableDraftCalculation"
    Private Const CONF_ENABLE_VARIABLES As String = CONF_SECT_GLOBAL & "\" & "EnableVariablePublish"
    Private Const CONF_ENABLE_MAPPING As String = CONF_SECT_GLOBAL & "\" & "EnablePropertyMapping"
    Private Const CONF_ENABLE_DIALOG As String = CONF_SECT_GLOBAL & "\" & "EnablePropertyDialog"

    ''' <summary>
    ''' The unit settings are kept as plain text with defaults such as "mm" and "kg"; this class
    ''' stores them as read and performs no check or conversion on them.
    ''' </summary>
    Private Const CONF_SE_UNITS As String = CONF_SECT_GLOBAL & "\" & "UseSolidEdgeUnits"
    Private Const CONF_DO_SPLIT As String = CONF_SECT_GLOBAL & "\" & "SplitNumberAndUnit"
    Private Const CONF_ROUND_VALUES As String = CONF_SECT_GLOBAL & "\" & "RoundNumbers"
    Private Const CONF_LENGTH_UNIT As String = CONF_SECT_GLOBAL & "\" & "LengthUnit"
    Private Const CONF_MASS_UNIT As String = CONF_SECT_GLOBAL & "\" & "MassUnit"
    Private Const CONF_VOLUME_UNIT As String = CONF_SECT_GLOBAL & "\" & "VolumeUnit"
    Private Const CONF_SURFACE_UNIT As String = CONF_SECT_GLOBAL & "\" & "SurfaceUnit"
    Private Const CONF_VELOCITY_UNIT As String = CONF_SECT_GLOBAL & "\" & "VelocityUnit"
    Private Const CONF_TIME_UNIT As String = CONF_SECT_GLOBAL & "\" & "TimeUnit"

    ''' <summary>
    ''' Each physical quantity has a property name plus separate Number and Unit property names.
    ''' Surface additionally has a variable name, which mass and volume lack.
    ''' </summary>
    Private Const CONF_SECT_PHYS As String = "PhysicalOptions"

    Private Const CONF_MASS_PROP_NAME As String = CONF_SECT_PHYS & "\" & "MassPropertyName"
    Private Const CONF_MASS_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\" & "MassPropertyNumberName"
    Private Const CONF_MASS_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\" & "MassPropertyUnitName"

    Private Const CONF_VOLUME_PROP_NAME As String = CONF_SECT_PHYS & "\" & "VolumePropertyName"
    Private Const CONF_VOLUME_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\" & "VolumePropertyNumberName"
    Private Const CONF_VOLUME_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\" & "VolumePropertyUnitName"

    Private Const CONF_SURFACE_VAR_NAME As String = CONF_SECT_PHYS & "\" & "SurfaceVariableName"
    Private Const CONF_SURFACE_PROP_NAME As String = CONF_SECT_PHYS & "\" & "SurfacePropertyName"
    Private Const CONF_SURFACE_PROP_NUM_NAME As String = CONF_SECT_PHYS & "\" & "SurfacePropertyNumberName"
    Private Const CONF_SURFACE_PROP_UOM_NAME As String = CONF_SECT_PHYS & "\" & "SurfacePropertyUnitName"

    ''' <summary>
    ''' Sheet metal options pair a variable name with property names for bends, maximum bend length,
    ''' cut length, cut velocity and cut time. Velocity and time also carry formula text, and bends
    ''' has no Unit name.
    ''' </summary>
    Private Const CONF_SECT_SHEET_METL As String = "SheetMetalOptions"

    Private Const CONF_BENDS_VAR_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendsVariableName"
    Private Const CONF_BENDS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendsPropertyName"
    Private Const CONF_BENDS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendsPropertyNumberName"

    Private Const CONF_MAX_BEND_VAR_NAME As String = CONF_SECT_SHEET_METL & "\" & "MaxBendLengthVariableName"
    Private Const CONF_MAX_BEND_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "MaxBendLengthPropertyName"
    Private Const CONF_MAX_BEND_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "MaxBendLengthPropertyNumberName"
    Private Const CONF_MAX_BEND_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "MaxBendLengthPropertyUnitName"

    Private Const CONF_CUT_LENGTH_VAR_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutLengthVariableName"
    Private Const CONF_CUT_LENGTH_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutLengthPropertyName"
    Private Const CONF_CUT_LENGTH_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutLengthPropertyNumberName"
    Private Const CONF_CUT_LENGTH_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutLengthPropertyUnitName"

    Private Const CONF_CUT_VELOCITY_VAR_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutVelocityVariableName"
    Private Const CONF_CUT_VELOCITY_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutVelocityPropertyName"
    Private Const CONF_CUT_VELOCITY_FORMULA As String = CONF_SECT_SHEET_METL & "\" & "CutVelocityFormula"
    Private Const CONF_CUT_VELOCITY_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutVelocityPropertyNumberName"
    Private Const CONF_CUT_VELOCITY_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutVelocityPropertyUnitName"

    Private Const CONF_CUT_TIME_VAR_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutTimeVariableName"
    Private Const CONF_CUT_TIME_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutTimePropertyName"
    Private Const CONF_CUT_TIME_FORMULA As String = CONF_SECT_SHEET_METL & "\" & "CutTimeFormula"
    Private Const CONF_CUT_TIME_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutTimePropertyNumberName"
    Private Const CONF_CUT_TIME_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "CutTimePropertyUnitName"

    ''' <summary>
    ''' Thickness unit and the flat dimension switch share the sheet metal section with the property
    ''' names that follow.
    ''' </summary>
    Private Const CONF_THICKNESS_UNIT As String = CONF_SECT_SHEET_METL & "\" & "ThicknessUnit"
    Private Const CONF_FLAT_PROP_ENABLE As String = CONF_SECT_SHEET_METL & "\" & "EnableSheetMetalPublishFlatDimension"

    Private Const CONF_THICKNESS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "ThicknessPropertyName"
    Private Const CONF_BENDRADIUS_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendRadiusPropertyName"
    Private Const CONF_THICKNESS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "ThicknessPropertyNumberName"
    Private Const CONF_THICKNESS_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "ThicknessPropertyUnitName"
    Private Const CONF_BENDRADIUS_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendRadiusPropertyNumberName"
    Private Const CONF_BENDRADIUS_PROP_UOM_NAME As String = CONF_SECT_SHEET_METL & "\" & "BendRadiusPropertyUnitName"

    Private Const CONF_FLAT_X_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "FlatXPropertyName"
    Private Const CONF_FLAT_Y_PROP_NAME As String = CONF_SECT_SHEET_METL & "\" & "FlatYPropertyName"
    Private Const CONF_FLAT_X_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "FlatXPropertyNumberName"
    Private Const CONF_FLAT_Y_PROP_NUM_NAME As String = CONF_SECT_SHEET_METL & "\" & "FlatYPropertyNumberName"

    ''' <summary>
    ''' Assembly options mix Boolean and Integer settings; the sum modes for surface and error are
    ''' read as Integers, and those for mass and volume as Booleans.
    ''' </summary>
    Private Const CONF_SECT_ASM As String = "AssemblyOptions"

    Private Const CONF_ASM_RECAL_DIALOG As String = CONF_SECT_ASM & "\" & "RecalculationDialog"

    Private Const CONF_SUM_SURFACE_MODE As String = CONF_SECT_ASM & "\" & "SumSurfaceMode"
    Private Const CONF_SUM_VOLUME_MODE As String = CONF_SECT_ASM & "\" & "SumVolumeMode"
    Private Const CONF_SUM_MASS_MODE As String = CONF_SECT_ASM & "\" & "SumMassMode"
    Private Const CONF_SUM_ERROR_MODE As String = CONF_SECT_ASM & "\" & "SumErrorMode"

    ''' <summary>
    ''' A property name and a value, read as two separate strings with separate defaults in
    ''' ReadGlobalOptions.
    ''' </summary>
    Private Const CONF_SUM_SKIP_PARTS_PROP As String = CONF_SECT_ASM & "\" & "SkipRecalculateParProp"
    Private Const CONF_SUM_SKIP_PARTS_PROP_VAL As String = CONF_SECT_ASM & "\" & "SkipRecalculateParPropValue"

    ''' <summary>
    ''' Draft options hold a variable name, property names and one Integer switch for sheet scale
    ''' updates.
    ''' </summary>
    Private Const CONF_SECT_DRAFT As String = "DraftOptions"

    Private Const CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME As String = CONF_SECT_DRAFT & "\" & "DraftMainScale"
    Private Const CONF_DRAFT_MAIN_SCALE_PROP_NAME As String = CONF_SECT_DRAFT & "\" & "DraftMainScaleFactor"
    Private Const CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME As String = CONF_SECT_DRAFT & "\" & "DraftMainScaleText"
    Private Const CONF_DRAFT_SHEET_SCALE_UPDATE As String = CONF_SECT_DRAFT & "\" & "DraftSheetScaleUpdate"
    Private Const CONF_DRAFT_SHEET_SIZE As String = CONF_SECT_DRAFT & "\" & "DraftSheetSize"

    Private Const CONF_SECT_VARS As String = "UserVarOptions"

    ''' <summary>
    ''' Used only as a prefix: ReadGlobalOptions appends the digits 0 through 9, giving the entries
    ''' UserVariable0 to UserVariable9.
    ''' </summary>
    Private Const CONF_USER_VARNAME As String = CONF_SECT_VARS & "\" & "UserVariable"
    '    (beim einlesen können maximal bis 9 Einträge geprüft werden!)
    Private Const CONF_SECT_DIALOG As String = "PropDialog"

    ''' <summary>
    ''' The dialog section's settings are scalar values read once; the Property* keys further down
    ''' are numbered prefixes.
    ''' </summary>
    Private Const CONF_PROPS_SPECIAL_CUSTOMER As String = CONF_SECT_DIALOG & "\" & "Firma"
    Private Const CONF_PROPS_SHOW_FAVORITE_MATERIALS As String = CONF_SECT_DIALOG & "\" & "ShowFavoriteMaterials"

    Private Const CONF_PROPS_LABEL_WIDTH As String = CONF_SECT_DIALOG & "\" & "TitleWidth"
    Private Const CONF_PROPS_VALUE_WIDTH As String = CONF_SECT_DIALOG & "\" & "FieldWidth"
    Private Const CONF_PROPS_VALUE_COLOR_STD As String = CONF_SECT_DIALOG & "\" & "FieldColorStd"
    Private Const CONF_PROPS_VALUE_COLOR_MAND As String = CONF_SECT_DIALOG & "\" & "FieldColorMandatory"

    ''' <summary>
    ''' The dialog property keys are prefixes. A number starting at 1 is appended for each property,
    ''' so PropertyName1, PropertyAlias1, PropertyMadatory1 and so on together describe the first
    ''' dialog field.
    ''' </summary>
    Private Const CONF_PROPS_NAME As String = CONF_SECT_DIALOG & "\" & "PropertyName"
    Private Const CONF_PROPS_ALIAS As String = CONF_SECT_DIALOG & "\" & "PropertyAlias"
    ''' <summary>
    ''' The INI entry is spelled PropertyMadatory, and a file must use that exact spelling for the
    ''' value to be found.
    ''' </summary>
    Private Const CONF_PROPS_MAND As String = CONF_SECT_DIALOG & "\" & "PropertyMadatory"
    Private Const CONF_PROPS_DEFAULT As String = CONF_SECT_DIALOG & "\" & "PropertyDefault"
    Private Const CONF_PROPS_FILENAME As String = CONF_SECT_DIALOG & "\" & "PropertyFilenameConnect"
    Private Const CONF_PROPS_OPTION As String = CONF_SECT_DIALOG & "\" & "PropertyOption"
    ''' <summary>
    ''' The default option text for user variables and dialog properties is a single space
    ''' character.
    ''' </summary>
    Private Const CONF_PROPS_OPTION_STD As String = " "
    Private Const CONF_PROPS_OPTION_NO_ASM As String = "NOASM"
    Private Const CONF_PROPS_OPTION_NO_DFT As String = "NODFT"
    Private Const CONF_PROPS_OPTION_MAT As String = "MATERIAL"

    Private Const CONF_SECT_MAPPINGS As String = "Mappings"

    ''' <summary>
    ''' Numbered prefixes for mappings. Only KeyProperty{i} decides whether mapping i exists;
    ''' Mapping{i} and NoDialogWhenKeyMatch{i} are read alongside it.
    ''' </summary>
    Private Const CONF_MAPPINGS_KEY_PROP As String = CONF_SECT_MAPPINGS & "\" & "KeyProperty"
    Private Const CONF_MAPPINGS_MAPPING As String = CONF_SECT_MAPPINGS & "\" & "Mapping"
    Private Const CONF_MAPPINGS_MATCH_NO_DIALOG As String = CONF_SECT_MAPPINGS & "\" & "NoDialogWhenKeyMatch"

    Private Const CONF_SECT_USERS As String = "UserTable"

    ''' <summary>
    ''' The separator and standard user are single entries; User is a numbered prefix read as User1,
    ''' User2 and so on until the first gap.
    ''' </summary>
    Private Const CONF_USER_SEPERATOR As String = CONF_SECT_USERS & "\" & "SeparatorCharacter"
    Private Const CONF_USER_STD_USER As String = CONF_SECT_USERS & "\" & "StandardUsername"
    Private Const CONF_USER_Field As String = CONF_SECT_USERS & "\" & "User"

#End Region

    ''' <summary>
    ''' Holds the logging value as read, with 0 as the fallback default.
    ''' </summary>
    Private _EnableLogging As Integer
    Private _EnablePhysicalCalculation As Boolean
    Private _EnableSheetMetalCalculation As Boolean
    Private _EnableAssemblyCalculation As Boolean
    Private _EnableDraftCalculation As Boolean
    Private _EnableVariablePublish As Boolean
    Private _EnablePropertyMapping As Boolean
    Private _EnablePropertyDialog As Boolean

    ''' <summary>
    ''' Boolean switches read with CBool, so the INI may hold True/False text or numbers, where 0
    ''' means False.
    ''' </summary>
    Private _UseSolidEdgeUnits As Boolean
    Private _SplitNumberAndUnit As Boolean
    ''' <summary>
    ''' Number of decimals setting, with a default of 6 when the entry is absent.
    ''' </summary>
    Private _RoundNumbers As Integer
    Private _LengthUnit As String
    Private _MassUnit As String
    Private _VolumeUnit As String
    Private _SurfaceUnit As String
    Private _VelocityUnit As String
    Private _TimeUnit As String

    Private _MassPropertyName As String
    Private _MassPropertyNumberName As String
    Private _MassPropertyUnitName As String

    Private _VolumePropertyName As String
    Private _VolumePropertyNumberName As String
    Private _VolumePropertyUnitName As String

    Private _SurfaceVariableName As String
    Private _SurfacePropertyName As String
    Private _SurfacePropertyNumberName As String
    Private _SurfacePropertyUnitName As String

    Private _BendsVariableName As String
    Private _BendsPropertyName As String
    Private _BendsPropertyNumberName As String

    Private _MaxBendLengthVariableName As String
    Private _MaxBendLengthPropertyName As String
    Private _MaxBendLengthPropertyNumberName As String
    Private _MaxBendLengthPropertyUnitName As String

    Private _CutLengthVariableName As String
    Private _CutLengthPropertyName As String
    Private _CutLengthPropertyNumberName As String
    Private _CutLengthPropertyUnitName As String

    Private _CutVelocityVariableName As String
    Private _CutVelocityPropertyName As String
    Private _CutVelocityFormula As String
    Private _CutVelocityPropertyNumberName As String
    Private _CutVelocityPropertyUnitName As String

    Private _CutTimeVariableName As String
    Private _CutTimePropertyName As String
    Private _CutTimeFormula As String
    Private _CutTimePropertyNumberName As String
    Private _CutTimePropertyUnitName As String

    Private _ThicknessUnit As String
    Private _EnableSheetMetalPublishFlatDimension As Boolean

    Private _ThicknessPropertyName As String
    Private _BendRadiusPropertyName As String

    Private _ThicknessPropertyNumberName As String
    Private _ThicknessPropertyUnitName As String
    Private _BendRadiusPropertyNumberName As String
    Private _BendRadiusPropertyUnitName As String

    Private _FlatXPropertyName As String
    Private _FlatYPropertyName As String
    Private _FlatXPropertyNumberName As String
    Private _FlatYPropertyNumberName As String

    Private _RecalculationDialog As Boolean

    ''' <summary>
    ''' Mass and volume sum modes are Booleans, with defaults True and False; surface and error sum
    ''' modes below are Integers, both defaulting to 0.
    ''' </summary>
    Private _SumMassMode As Boolean
    Private _SumVolumeMode As Boolean
    Private _SumSurfaceMode As Integer
    Private _SumErrorMode As Integer

    Private _SkipRecalculateParProp As String
    Private _SkipRecalculateParPropValue As String

    Private _DraftMainScaleVariableName As String
    Private _DraftMainScaleFactorPropertyName As String
    Private _DraftMainScalePropertyName As String
    ''' <summary>
    ''' Integer switch with a default of 1, read through the Integer overload.
    ''' </summary>
    Private _DraftSheetScaleUpdate As Integer
    Private _DraftSheetSizePropertyName As String

    ''' <summary>
    ''' After a load, this list always holds ten items in the order UserVariable0 to UserVariable9.
    ''' It is Nothing if the constructor found no file.
    ''' </summary>
    Private _UserVarOptions As List(Of String)

    Private _Customer As String
    Private _ShowFavoriteMaterials As Boolean
    Private _TitleWidth As Integer
    Private _FieldWidth As Integer
    Private _FieldColorStd As String
    Private _FieldColorMandatory As String

    ''' <summary>
    ''' All six dialog lists are filled in the same loop iteration, so they always have equal
    ''' length. Index k in each list refers to the INI entries numbered k + 1.
    ''' </summary>
    Private _PropertyName As List(Of String)
    Private _PropertyAlias As List(Of String)
    Private _PropertyMandatory As List(Of String)
    Private _PropertyDefault As List(Of String)
    Private _PropertyFilenameConnect As List(Of Boolean)
    Private _propertyOption As List(Of String)

    ''' <summary>
    ''' These three mapping lists are filled together per index and stay aligned, just as the dialog
    ''' lists do.
    ''' </summary>
    Private _KeyProperty As List(Of String)
    Private _Mapping As List(Of String)
    Private _NoDialogWhenKeyMatch As List(Of Boolean)

    Private _SeparatorCharacter As String
    Private _StandardUsername As String
    ''' <summary>
    ''' Raw user lines as stored in the file. There is at least one after a load, because User1
    ''' falls back to a default when it is missing.
    ''' </summary>
    Private _User As List(Of String)


    ''' <summary>
    ''' Profile opened in the constructor. Every read and write in this class goes through this
    ''' field, and it is switched to read-only at the end of ReadGlobalOptions.
    ''' </summary>
    Private _GlobalProfile As AMS.Profile.Ini
    ''' <summary>
    ''' Registry of every option read, keyed by the full Section\Entry name. Because AddOptionEntry
    ''' adds only unseen keys, the first read of a name is the one kept.
    ''' </summary>
    Private _OptionsList As New SortedList(Of String, OptionEntry)

    ''' <summary>
    ''' Record of one option: its INI section and entry, the value obtained, and whether that value
    ''' compared equal to the default passed in.
    ''' </summary>
    Private Class OptionEntry
        Public SectionName As String
        Public EntryName As String
        Public Value As Object
        ''' <summary>
        ''' Set to True by AddOptionEntry when the read value equals the default; it stays False
        ''' when the comparison cannot be made.
        ''' </summary>
        Public IsDefault As Boolean = False
        Public Sub New(Name As String)
        End Sub
    End Class

#Region "Properties"

    ''' <summary>
    ''' Returns the integer exactly as read; 0 is both the default and the value left when
    ''' conversion fails.
    ''' </summary>
    Public Property EnableLogging() As Integer
        Get
            EnableLogging = _EnableLogging
        End Get
        Set(value As Integer)
            _EnableLogging = value
        End Set
    End Property

    Public Property EnablePhysicalCalculation() As Boolean
        Get
            EnablePhysicalCalculation = _EnablePhysicalCalculation
        End Get
        Set(value As Boolean)
            _EnablePhysicalCalculation = value
        End Set
    End Property

    Public Property EnableSheetMetalCalculation() As Boolean
        Get
            EnableSheetMetalCalculation = _EnableSheetMetalCalculation
        End Get
        Set(value As Boolean)
            _EnableSheetMetalCalculation = value
        End Set
    End Property

    Public Property EnableAssemblyCalculation() As Boolean
        Get
            EnableAssemblyCalculation = _EnableAssemblyCalculation
        End Get
        Set(value As Boolean)
            _EnableAssemblyCalculation = value
        End Set
    End Property

    Public Property EnableDraftCalculation() As Boolean
        Get
            EnableDraftCalculation = _EnableDraftCalculation
        End Get
        Set(value As Boolean)
            _EnableDraftCalculation = value
        End Set
    End Property

    Public Property EnableVariablePublish() As Boolean
        Get
            EnableVariablePublish = _EnableVariablePublish
        End Get
        Set(value As Boolean)
            _EnableVariablePublish = value
        End Set
    End Property

    Public Property EnablePropertyMapping() As Boolean
        Get
            EnablePropertyMapping = _EnablePropertyMapping
        End Get
        Set(value As Boolean)
            _EnablePropertyMapping = value
        End Set
    End Property

    Public Property EnablePropertyDialog() As Boolean
        Get
            EnablePropertyDialog = _EnablePropertyDialog
        End Get
        Set(value As Boolean)
            _EnablePropertyDialog = value
        End Set
    End Property

    Public Property UseSolidEdgeUnits() As Boolean
        Get
            UseSolidEdgeUnits = _UseSolidEdgeUnits
        End Get
        Set(value As Boolean)
            _UseSolidEdgeUnits = value
        End Set
    End Property

    Public Property SplitNumberAndUnit() As Boolean
        Get
            SplitNumberAndUnit = _SplitNumberAndUnit
        End Get
        Set(value As Boolean)
            _SplitNumberAndUnit = value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever Integer the file supplied, or 6 when the entry was absent; no range is
    ''' enforced here.
    ''' </summary>
    Public Property RoundNumbers() As Integer
        Get
            RoundNumbers = _RoundNumbers
        End Get
        Set(value As Integer)
            _RoundNumbers = value
        End Set
    End Property

    Public Property LengthUnit() As String
        Get
            LengthUnit = _LengthUnit
        End Get
        Set(value As String)
            _LengthUnit = value
        End Set
    End Property

    Public Property MassUnit() As String
        Get
            MassUnit = _MassUnit
        End Get
        Set(value As String)
            _MassUnit = value
        End Set
    End Property

    Public Property VolumeUnit() As String
        Get
            VolumeUnit = _VolumeUnit
        End Get
        Set(value As String)
            _VolumeUnit = value
        End Set
    End Property

    Public Property SurfaceUnit() As String
        Get
            SurfaceUnit = _SurfaceUnit
        End Get
        Set(value As String)
            _SurfaceUnit = value
        End Set
    End Property

    Public Property VelocityUnit() As String
        Get
            VelocityUnit = _VelocityUnit
        End Get
        Set(value As String)
            _VelocityUnit = value
        End Set
    End Property

    Public Property TimeUnit() As String
        Get
            TimeUnit = _TimeUnit
        End Get
        Set(value As String)
            _TimeUnit = value
        End Set
    End Property

    Public Property MassPropertyName() As String
        Get
            MassPropertyName = _MassPropertyName
        End Get
        Set(value As String)
            _MassPropertyName = value
        End Set
    End Property

    Public Property MassPropertyNumberName() As String
        Get
            MassPropertyNumberName = _MassPropertyNumberName
        End Get
        Set(value As String)
            _MassPropertyNumberName = value
        End Set
    End Property

    Public Property MassPropertyUnitName() As String
        Get
            MassPropertyUnitName = _MassPropertyUnitName
        End Get
        Set(value As String)
            _MassPropertyUnitName = value
        End Set
    End Property

    Public Property VolumePropertyName() As String
        Get
            VolumePropertyName = _VolumePropertyName
        End Get
        Set(value As String)
            _VolumePropertyName = value
        End Set
    End Property

    Public Property VolumePropertyNumberName() As String
        Get
            VolumePropertyNumberName = _VolumePropertyNumberName
        End Get
        Set(value As String)
            _VolumePropertyNumberName = value
        End Set
    End Property

    Public Property VolumePropertyUnitName() As String
        Get
            VolumePropertyUnitName = _VolumePropertyUnitName
        End Get
        Set(value As String)
            _VolumePropertyUnitName = value
        End Set
    End Property

    Public Property SurfaceVariableName() As String
        Get
            SurfaceVariableName = _SurfaceVariableName
        End Get
        Set(value As String)
            _SurfaceVariableName = value
        End Set
    End Property

    Public Property SurfacePropertyName() As String
        Get
            SurfacePropertyName = _SurfacePropertyName
        End Get
        Set(value As String)
            _SurfacePropertyName = value
        End Set
    End Property

    Public Property SurfacePropertyNumberName() As String
        Get
            SurfacePropertyNumberName = _SurfacePropertyNumberName
        End Get
        Set(value As String)
            _SurfacePropertyNumberName = value
        End Set
    End Property

    Public Property SurfacePropertyUnitName() As String
        Get
            SurfacePropertyUnitName = _SurfacePropertyUnitName
        End Get
        Set(value As String)
            _SurfacePropertyUnitName = value
        End Set
    End Property

    Public Property BendsVariableName() As String
        Get
            BendsVariableName = _BendsVariableName
        End Get
        Set(value As String)
            _BendsVariableName = value
        End Set
    End Property

    Public Property BendsPropertyName() As String
        Get
            BendsPropertyName = _BendsPropertyName
        End Get
        Set(value As String)
            _BendsPropertyName = value
        End Set
    End Property

    Public Property BendsPropertyNumberName() As String
        Get
            BendsPropertyNumberName = _BendsPropertyNumberName
        End Get
        Set(value As String)
            _BendsPropertyNumberName = value
        End Set
    End Property

    Public Property MaxBendLengthVariableName() As String
        Get
            MaxBendLengthVariableName = _MaxBendLengthVariableName
        End Get
        Set(value As String)
            _MaxBendLengthVariableName = value
        End Set
    End Property

    Public Property MaxBendLengthPropertyName() As String
        Get
            MaxBendLengthPropertyName = _MaxBendLengthPropertyName
        End Get
        Set(value As String)
            _MaxBendLengthPropertyName = value
        End Set
    End Property

    Public Property MaxBendLengthPropertyNumberName() As String
        Get
            MaxBendLengthPropertyNumberName = _MaxBendLengthPropertyNumberName
        End Get
        Set(value As String)
            _MaxBendLengthPropertyNumberName = value
        End Set
    End Property

    Public Property MaxBendLengthPropertyUnitName() As String
        Get
            MaxBendLengthPropertyUnitName = _MaxBendLengthPropertyUnitName
        End Get
        Set(value As String)
            _MaxBendLengthPropertyUnitName = value
        End Set
    End Property

    Public Property CutLengthVariableName() As String
        Get
            CutLengthVariableName = _CutLengthVariableName
        End Get
        Set(value As String)
            _CutLengthVariableName = value
        End Set
    End Property

    Public Property CutLengthPropertyName() As String
        Get
            CutLengthPropertyName = _CutLengthPropertyName
        End Get
        Set(value As String)
            _CutLengthPropertyName = value
        End Set
    End Property

    Public Property CutLengthPropertyNumberName() As String
        Get
            CutLengthPropertyNumberName = _CutLengthPropertyNumberName
        End Get
        Set(value As String)
            _CutLengthPropertyNumberName = value
        End Set
    End Property

    Public Property CutLengthPropertyUnitName() As String
        Get
            CutLengthPropertyUnitName = _CutLengthPropertyUnitName
        End Get
        Set(value As String)
            _CutLengthPropertyUnitName = value
        End Set
    End Property

    Public Property CutVelocityVariableName() As String
        Get
            CutVelocityVariableName = _CutVelocityVariableName
        End Get
        Set(value As String)
            _CutVelocityVariableName = value
        End Set
    End Property

    Public Property CutVelocityPropertyName() As String
        Get
            CutVelocityPropertyName = _CutVelocityPropertyName
        End Get
        Set(value As String)
            _CutVelocityPropertyName = value
        End Set
    End Property

    Public Property CutVelocityFormula() As String
        Get
            CutVelocityFormula = _CutVelocityFormula
        End Get
        Set(value As String)
            _CutVelocityFormula = value
        End Set
    End Property

    Public Property CutVelocityPropertyNumberName() As String
        Get
            CutVelocityPropertyNumberName = _CutVelocityPropertyNumberName
        End Get
        Set(value As String)
            _CutVelocityPropertyNumberName = value
        End Set
    End Property

    Public Property CutVelocityPropertyUnitName() As String
        Get
            CutVelocityPropertyUnitName = _CutVelocityPropertyUnitName
        End Get
        Set(value As String)
            _CutVelocityPropertyUnitName = value
        End Set
    End Property

    Public Property CutTimeVariableName() As String
        Get
            CutTimeVariableName = _CutTimeVariableName
        End Get
        Set(value As String)
            _CutTimeVariableName = value
        End Set
    End Property

    Public Property CutTimePropertyName() As String
        Get
            CutTimePropertyName = _CutTimePropertyName
        End Get
        Set(value As String)
            _CutTimePropertyName = value
        End Set
    End Property

    Public Property CutTimeFormula() As String
        Get
            CutTimeFormula = _CutTimeFormula
        End Get
        Set(value As String)
            _CutTimeFormula = value
        End Set
    End Property

    Public Property CutTimePropertyNumberName() As String
        Get
            CutTimePropertyNumberName = _CutTimePropertyNumberName
        End Get
        Set(value As String)
            _CutTimePropertyNumberName = value
        End Set
    End Property

    Public Property CutTimePropertyUnitName() As String
        Get
            CutTimePropertyUnitName = _CutTimePropertyUnitName
        End Get
        Set(value As String)
            _CutTimePropertyUnitName = value
        End Set
    End Property

    Public Property ThicknessUnit() As String
        Get
            ThicknessUnit = _ThicknessUnit
        End Get
        Set(value As String)
            _ThicknessUnit = value
        End Set
    End Property

    Public Property EnableSheetMetalPublishFlatDimension() As Boolean
        Get
            EnableSheetMetalPublishFlatDimension = _EnableSheetMetalPublishFlatDimension
        End Get
        Set(value As Boolean)
            _EnableSheetMetalPublishFlatDimension = value
        End Set
    End Property

    Public Property ThicknessPropertyName() As String
        Get
            ThicknessPropertyName = _ThicknessPropertyName
        End Get
        Set(value As String)
            _ThicknessPropertyName = value
        End Set
    End Property

    Public Property BendRadiusPropertyName() As String
        Get
            BendRadiusPropertyName = _BendRadiusPropertyName
        End Get
        Set(value As String)
            _BendRadiusPropertyName = value
        End Set
    End Property

    Public Property ThicknessPropertyNumberName() As String
        Get
            ThicknessPropertyNumberName = _ThicknessPropertyNumberName
        End Get
        Set(value As String)
            _ThicknessPropertyNumberName = value
        End Set
    End Property

    Public Property ThicknessPropertyUnitName() As String
        Get
            ThicknessPropertyUnitName = _ThicknessPropertyUnitName
        End Get
        Set(value As String)
            _ThicknessPropertyUnitName = value
        End Set
    End Property

    Public Property BendRadiusPropertyNumberName() As String
        Get
            BendRadiusPropertyNumberName = _BendRadiusPropertyNumberName
        End Get
        Set(value As String)
            _BendRadiusPropertyNumberName = value
        End Set
    End Property

    Public Property BendRadiusPropertyUnitName() As String
        Get
            BendRadiusPropertyUnitName = _BendRadiusPropertyUnitName
        End Get
        Set(value As String)
            _BendRadiusPropertyUnitName = value
        End Set
    End Property

    Public Property FlatXPropertyName() As String
        Get
            FlatXPropertyName = _FlatXPropertyName
        End Get
        Set(value As String)
            _FlatXPropertyName = value
        End Set
    End Property

    Public Property FlatYPropertyName() As String
        Get
            FlatYPropertyName = _FlatYPropertyName
        End Get
        Set(value As String)
            _FlatYPropertyName = value
        End Set
    End Property

    Public Property FlatXPropertyNumberName() As String
        Get
            FlatXPropertyNumberName = _FlatXPropertyNumberName
        End Get
        Set(value As String)
            _FlatXPropertyNumberName = value
        End Set
    End Property

    Public Property FlatYPropertyNumberName() As String
        Get
            FlatYPropertyNumberName = _FlatYPropertyNumberName
        End Get
        Set(value As String)
            _FlatYPropertyNumberName = value
        End Set
    End Property

    Public Property RecalculationDialog() As Boolean
        Get
            RecalculationDialog = _RecalculationDialog
        End Get
        Set(value As Boolean)
            _RecalculationDialog = value
        End Set
    End Property

    Public Property SumMassMode() As Boolean
        Get
            SumMassMode = _SumMassMode
        End Get
        Set(value As Boolean)
            _SumMassMode = value
        End Set
    End Property

    Public Property SumVolumeMode() As Boolean
        Get
            SumVolumeMode = _SumVolumeMode
        End Get
        Set(value As Boolean)
            _SumVolumeMode = value
        End Set
    End Property

    Public Property SumSurfaceMode() As Integer
        Get
            SumSurfaceMode = _SumSurfaceMode
        End Get
        Set(value As Integer)
            _SumSurfaceMode = value
        End Set
    End Property

    Public Property SumErrorMode() As Integer
        Get
            SumErrorMode = _SumErrorMode
        End Get
        Set(value As Integer)
            _SumErrorMode = value
        End Set
    End Property

    Public Property SkipRecalculateParProp() As String
        Get
            SkipRecalculateParProp = _SkipRecalculateParProp
        End Get
        Set(value As String)
            _SkipRecalculateParProp = value
        End Set
    End Property

    Public Property SkipRecalculateParPropValue() As String
        Get
            SkipRecalculateParPropValue = _SkipRecalculateParPropValue
        End Get
        Set(value As String)
            _SkipRecalculateParPropValue = value
        End Set
    End Property

    Public Property DraftMainScaleVariableName() As String
        Get
            DraftMainScaleVariableName = _DraftMainScaleVariableName
        End Get
        Set(value As String)
            _DraftMainScaleVariableName = value
        End Set
    End Property

    Public Property DraftMainScaleFactorPropertyName() As String
        Get
            DraftMainScaleFactorPropertyName = _DraftMainScaleFactorPropertyName
        End Get
        Set(value As String)
            _DraftMainScaleFactorPropertyName = value
        End Set
    End Property

    Public Property DraftMainScalePropertyName() As String
        Get
            DraftMainScalePropertyName = _DraftMainScalePropertyName
        End Get
        Set(value As String)
            _DraftMainScalePropertyName = value
        End Set
    End Property

    Public Property DraftSheetScaleUpdate() As Integer
        Get
            DraftSheetScaleUpdate = _DraftSheetScaleUpdate
        End Get
        Set(value As Integer)
            _DraftSheetScaleUpdate = value
        End Set
    End Property

    Public Property DraftSheetSizePropertyName() As String
        Get
            DraftSheetSizePropertyName = _DraftSheetSizePropertyName
        End Get
        Set(value As String)
            _DraftSheetSizePropertyName = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the list instance itself, so a caller's changes to it are seen through
    ''' this object too. The setter replaces the reference without copying it.
    ''' </summary>
    Public Property UserVarOptions() As List(Of String)
        Get
            UserVarOptions = _UserVarOptions
        End Get
        Set(value As List(Of String))
            _UserVarOptions = value
        End Set
    End Property

    Public Property Customer() As String
        Get
            Customer = _Customer
        End Get
        Set(value As String)
            _Customer = value
        End Set
    End Property

    Public Property ShowFavoriteMaterials() As Boolean
        Get
            ShowFavoriteMaterials = _ShowFavoriteMaterials
        End Get
        Set(value As Boolean)
            _ShowFavoriteMaterials = value
        End Set
    End Property

    Public Property TitleWidth() As Integer
        Get
            TitleWidth = _TitleWidth
        End Get
        Set(value As Integer)
            _TitleWidth = value
        End Set
    End Property

    Public Property FieldWidth() As Integer
        Get
            FieldWidth = _FieldWidth
        End Get
        Set(value As Integer)
            _FieldWidth = value
        End Set
    End Property

    Public Property FieldColorStd() As String
        Get
            FieldColorStd = _FieldColorStd
        End Get
        Set(value As String)
            _FieldColorStd = value
        End Set
    End Property

    Public Property FieldColorMandatory() As String
        Get
            FieldColorMandatory = _FieldColorMandatory
        End Get
        Set(value As String)
            _FieldColorMandatory = value
        End Set
    End Property

    ''' <summary>
    ''' Entries are raw PropertyName values, such as the default "Custom|&lt;Name&gt;". An entry's
    ''' index lines up with the same index in PropertyAlias, PropertyMandatory, PropertyDefault,
    ''' PropertyFilenameConnect and propertyOption.
    ''' </summary>
    Public Property PropertyName() As List(Of String)
        Get
            PropertyName = _PropertyName
        End Get
        Set(value As List(Of String))
            _PropertyName = value
        End Set
    End Property

    Public Property PropertyAlias() As List(Of String)
        Get
            PropertyAlias = _PropertyAlias
        End Get
        Set(value As List(Of String))
            _PropertyAlias = value
        End Set
    End Property

    ''' <summary>
    ''' Holds text even though the default passed for this entry is the integer 0; the Object value
    ''' is converted to String when it is added to the list.
    ''' </summary>
    Public Property PropertyMandatory() As List(Of String)
        Get
            PropertyMandatory = _PropertyMandatory
        End Get
        Set(value As List(Of String))
            _PropertyMandatory = value
        End Set
    End Property

    Public Property PropertyDefault() As List(Of String)
        Get
            PropertyDefault = _PropertyDefault
        End Get
        Set(value As List(Of String))
            _PropertyDefault = value
        End Set
    End Property

    ''' <summary>
    ''' Each element is the Boolean read for PropertyFilenameConnect{k+1}, and it defaults to False.
    ''' </summary>
    Public Property PropertyFilenameConnect() As List(Of Boolean)
        Get
            PropertyFilenameConnect = _PropertyFilenameConnect
        End Get
        Set(value As List(Of Boolean))
            _PropertyFilenameConnect = value
        End Set
    End Property

    ''' <summary>
    ''' Raw option text per dialog property; a property with no option entry gets the single-space
    ''' default.
    ''' </summary>
    Public Property propertyOption() As List(Of String)
        Get
            propertyOption = _propertyOption
        End Get
        Set(value As List(Of String))
            _propertyOption = value
        End Set
    End Property

    ''' <summary>
    ''' Aligned with Mapping and NoDialogWhenKeyMatch by index. Element 0 comes from KeyProperty1,
    ''' or from the default "Custom|CADENASNORM" when no mapping exists in the file.
    ''' </summary>
    Public Property KeyProperty() As List(Of String)
        Get
            KeyProperty = _KeyProperty
        End Get
        Set(value As List(Of String))
            _KeyProperty = value
        End Set
    End Property

    Public Property Mapping() As List(Of String)
        Get
            Mapping = _Mapping
        End Get
        Set(value As List(Of String))
            _Mapping = value
        End Set
    End Property

    Public Property NoDialogWhenKeyMatch() As List(Of Boolean)
        Get
            NoDialogWhenKeyMatch = _NoDialogWhenKeyMatch
        End Get
        Set(value As List(Of Boolean))
            _NoDialogWhenKeyMatch = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as read, with ";" as the default. No length check is made, so the value can be longer
    ''' than one character.
    ''' </summary>
    Public Property SeparatorCharacter() As String
        Get
            SeparatorCharacter = _SeparatorCharacter
        End Get
        Set(value As String)
            _SeparatorCharacter = value
        End Set
    End Property

    Public Property StandardUsername() As String
        Get
            StandardUsername = _StandardUsername
        End Get
        Set(value As String)
            _StandardUsername = value
        End Set
    End Property

    ''' <summary>
    ''' User lines are not split here; for example, the default "WindowsUser;Username" stays one
    ''' string, and SeparatorCharacter holds the separator text.
    ''' </summary>
    Public Property User() As List(Of String)
        Get
            User = _User
        End Get
        Set(value As List(Of String))
            _User = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The only entry point. It reads all options at construction time from the given path, and
    ''' nothing is re-read afterwards.
    ''' </summary>
    Public Sub New(ByVal FilePath As String)
        ' If the file does not exist, nothing is read. Booleans stay False, Integers stay 0, and
        ' strings and lists stay Nothing, so callers get neither the "mm"-style defaults nor
        ' non-empty lists in that case.
        If (System.IO.File.Exists(FilePath)) Then

            ' Empties the registry before reading so that it holds only entries from this file.
            If _OptionsList.Count > 0 Then _OptionsList.Clear()

            _GlobalProfile = New AMS.Profile.Ini(FilePath)

            ' Reads with SaveDefaults set to False. Missing entries then get their defaults in
            ' memory only, the version tag is not written, and the file is left unchanged.
            ReadGlobalOptions(_GlobalProfile, False)

        End If
    End Sub

    ''' <summary>
    ''' Fills every field from _GlobalProfile in a fixed order. Scalar options go through
    ''' ReadOptionEntry, which never writes. The numbered and repeated entries go through
    ''' AddOptionEntry with SaveDefaults, which writes the default of a missing entry when
    ''' SaveDefaults is True. The default literal's type chooses how the value is read, so changing
    ''' a default from 0 to 0.0 would switch that option to the Double path.
    ''' </summary>
    Private Sub ReadGlobalOptions(GlobalProf As AMS.Profile.Profile, SaveDefaults As Boolean)

        ' The default 0 is an Int32, so GetProfileValueByType takes the String/Int32/Boolean
        ' branch, and the Integer overload converts the result with CInt.
        ReadOptionEntry(CONF_ENABLE_LOG, 0, _EnableLogging)

        ' The version stamp is written only in save mode; the constructor's False skips it.
        If SaveDefaults Then
            _GlobalProfile.SetValue(CONF_SECT_GLOBAL, CONF_VERSION, CONF_THIS_VERSION)
        End If

        ' Among the Enable* switches, physical calculation is the only one that defaults to True.
        ReadOptionEntry(CONF_ENABLE_PHYSICAL, True, _EnablePhysicalCalculation)
        ReadOptionEntry(CONF_ENABLE_SHEETMETAL, False, _EnableSheetMetalCalculation)
        ReadOptionEntry(CONF_ENABLE_ASSEMBLY, False, _EnableAssemblyCalculation)
        ReadOptionEntry(CONF_ENABLE_DRAFT, False, _EnableDraftCalculation)
        ReadOptionEntry(CONF_ENABLE_VARIABLES, False, _EnableVariablePublish)
        ReadOptionEntry(CONF_ENABLE_MAPPING, False, _EnablePropertyMapping)
        ReadOptionEntry(CONF_ENABLE_DIALOG, False, _EnablePropertyDialog)

        ReadOptionEntry(CONF_SE_UNITS, False, _UseSolidEdgeUnits)

        ReadOptionEntry(CONF_DO_SPLIT, False, _SplitNumberAndUnit)
        ' When the stored text cannot be converted by CInt, the exception is swallowed and
        ' RoundNumbers keeps its previous value, which is 0 on the first load rather than 6.
        ReadOptionEntry(CONF_ROUND_VALUES, 6, _RoundNumbers)
        ReadOptionEntry(CONF_LENGTH_UNIT, "mm", _LengthUnit)
        ReadOptionEntry(CONF_MASS_UNIT, "kg", _MassUnit)
        ReadOptionEntry(CONF_VOLUME_UNIT, "mm^3", _VolumeUnit)
        ReadOptionEntry(CONF_SURFACE_UNIT, "mm^2", _SurfaceUnit)
        ReadOptionEntry(CONF_VELOCITY_UNIT, "mm/s", _VelocityUnit)
        ReadOptionEntry(CONF_TIME_UNIT, "s", _TimeUnit)

        ' Surface has both a variable name and a property name, and both default to "Surface".
        ReadOptionEntry(CONF_SURFACE_VAR_NAME, "Surface", _SurfaceVariableName)
        ReadOptionEntry(CONF_MASS_PROP_NAME, "Mass", _MassPropertyName)
        ReadOptionEntry(CONF_VOLUME_PROP_NAME, "Volume", _VolumePropertyName)
        ReadOptionEntry(CONF_SURFACE_PROP_NAME, "Surface", _SurfacePropertyName)

        ReadOptionEntry(CONF_MASS_PROP_NUM_NAME, "MassNumber", _MassPropertyNumberName)
        ReadOptionEntry(CONF_MASS_PROP_UOM_NAME, "MassUnit", _MassPropertyUnitName)

        ReadOptionEntry(CONF_VOLUME_PROP_NUM_NAME, "VolumeNumber", _VolumePropertyNumberName)
        ReadOptionEntry(CONF_VOLUME_PROP_UOM_NAME, "VolumeUnit", _VolumePropertyUnitName)

        ReadOptionEntry(CONF_SURFACE_PROP_NUM_NAME, "SurfaceNumber", _SurfacePropertyNumberName)
        ReadOptionEntry(CONF_SURFACE_PROP_UOM_NAME, "SurfaceUnit", _SurfacePropertyUnitName)

        ReadOptionEntry(CONF_THICKNESS_UNIT, "mm", _ThicknessUnit)

        ReadOptionEntry(CONF_FLAT_PROP_ENABLE, False, _EnableSheetMetalPublishFlatDimension)

        ' These property name defaults are German words. Their Number and Unit counterparts append
        ' "Number" or "Unit" to the same text, so "Biegeradius" goes with "BiegeradiusNumber" and
        ' "BiegeradiusUnit".
        ReadOptionEntry(CONF_THICKNESS_PROP_NAME, "Materialstärke", _ThicknessPropertyName)
        ReadOptionEntry(CONF_BENDRADIUS_PROP_NAME, "Biegeradius", _BendRadiusPropertyName)
        ReadOptionEntry(CONF_FLAT_X_PROP_NAME, "Abwicklung_x_Schnittgröße", _FlatXPropertyName)
        ReadOptionEntry(CONF_FLAT_Y_PROP_NAME, "Abwicklung_y_Schnittgröße", _FlatYPropertyName)
        ReadOptionEntry(CONF_THICKNESS_PROP_NUM_NAME, "MaterialstärkeNumber", _ThicknessPropertyNumberName)
        ReadOptionEntry(CONF_THICKNESS_PROP_UOM_NAME, "MaterialstärkeUnit", _ThicknessPropertyUnitName)
        ReadOptionEntry(CONF_BENDRADIUS_PROP_NUM_NAME, "BiegeradiusNumber", _BendRadiusPropertyNumberName)
        ReadOptionEntry(CONF_BENDRADIUS_PROP_UOM_NAME, "BiegeradiusUnit", _BendRadiusPropertyUnitName)
        ReadOptionEntry(CONF_FLAT_X_PROP_NUM_NAME, "Abwicklung_x_SchnittgrößeNumber", _FlatXPropertyNumberName)
        ReadOptionEntry(CONF_FLAT_Y_PROP_NUM_NAME, "Abwicklung_y_SchnittgrößeNumber", _FlatYPropertyNumberName)

        ' Each variable name defaults to the same text as the matching property name read below;
        ' for example, both default to "Bends".
        ReadOptionEntry(CONF_BENDS_VAR_NAME, "Bends", _BendsVariableName)
        ReadOptionEntry(CONF_MAX_BEND_VAR_NAME, "MaxBendLength", _MaxBendLengthVariableName)
        ReadOptionEntry(CONF_CUT_LENGTH_VAR_NAME, "CutLength", _CutLengthVariableName)
        ReadOptionEntry(CONF_CUT_VELOCITY_VAR_NAME, "CutVelocity", _CutVelocityVariableName)
        ReadOptionEntry(CONF_CUT_TIME_VAR_NAME, "CutTime", _CutTimeVariableName)

        ' The formula defaults include the surrounding double-quote characters in the value
        ' itself. The names inside them match defaults read above: "Materialstärke" is the
        ' thickness property default, while CutLength and CutVelocity are the variable name
        ' defaults. The text is stored as is and is not evaluated here.
        ReadOptionEntry(CONF_CUT_VELOCITY_FORMULA, """Materialstärke * 5.8""", _CutVelocityFormula)
        ReadOptionEntry(CONF_CUT_TIME_FORMULA, """CutLength / CutVelocity""", _CutTimeFormula)

        ReadOptionEntry(CONF_BENDS_PROP_NAME, "Bends", _BendsPropertyName)
        ReadOptionEntry(CONF_MAX_BEND_PROP_NAME, "MaxBendLength", _MaxBendLengthPropertyName)
        ReadOptionEntry(CONF_CUT_LENGTH_PROP_NAME, "CutLength", _CutLengthPropertyName)
        ReadOptionEntry(CONF_CUT_VELOCITY_PROP_NAME, "CutVelocity", _CutVelocityPropertyName)
        ReadOptionEntry(CONF_CUT_TIME_PROP_NAME, "CutTime", _CutTimePropertyName)

        ReadOptionEntry(CONF_BENDS_PROP_NUM_NAME, "BendsNumber", _BendsPropertyNumberName)
        ReadOptionEntry(CONF_MAX_BEND_PROP_NUM_NAME, "MaxBendLengthNumber", _MaxBendLengthPropertyNumberName)
        ReadOptionEntry(CONF_MAX_BEND_PROP_UOM_NAME, "MaxBendLengthUnit", _MaxBendLengthPropertyUnitName)
        ReadOptionEntry(CONF_CUT_LENGTH_PROP_NUM_NAME, "CutLengthNumber", _CutLengthPropertyNumberName)
        ReadOptionEntry(CONF_CUT_LENGTH_PROP_UOM_NAME, "CutLengthUnit", _CutLengthPropertyUnitName)
        ReadOptionEntry(CONF_CUT_VELOCITY_PROP_NUM_NAME, "CutVelocityNumber", _CutVelocityPropertyNumberName)
        ReadOptionEntry(CONF_CUT_VELOCITY_PROP_UOM_NAME, "CutVelocityUnit", _CutVelocityPropertyUnitName)
        ReadOptionEntry(CONF_CUT_TIME_PROP_NUM_NAME, "CutTimeNumber", _CutTimePropertyNumberName)
        ReadOptionEntry(CONF_CUT_TIME_PROP_UOM_NAME, "CutTimeUnit", _CutTimePropertyUnitName)

        ' The recalculation dialog flag is Boolean. The error and surface modes are Integers with
        ' default 0, and mass and volume modes are Booleans with defaults True and False.
        ReadOptionEntry(CONF_ASM_RECAL_DIALOG, False, _RecalculationDialog)
        ReadOptionEntry(CONF_SUM_ERROR_MODE, 0, _SumErrorMode)
        ReadOptionEntry(CONF_SUM_MASS_MODE, True, _SumMassMode)
        ReadOptionEntry(CONF_SUM_VOLUME_MODE, False, _SumVolumeMode)
        ReadOptionEntry(CONF_SUM_SURFACE_MODE, 0, _SumSurfaceMode)

        ' The defaults name a property and a value as plain text; this class only stores them.
        ReadOptionEntry(CONF_SUM_SKIP_PARTS_PROP, "Teamcenter-Elementtyp", _SkipRecalculateParProp)
        ReadOptionEntry(CONF_SUM_SKIP_PARTS_PROP_VAL, "Standard", _SkipRecalculateParPropValue)

        ' "MainScale" is the default both for the variable name and for the long property name at
        ' the next-but-one line, while the factor property defaults to "MainScaleFactor".
        ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_VARIABLE_NAME, "MainScale", _DraftMainScaleVariableName)
        ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_PROP_NAME, "MainScaleFactor", _DraftMainScaleFactorPropertyName)
        ReadOptionEntry(CONF_DRAFT_MAIN_SCALE_LONG_PROP_NAME, "MainScale", _DraftMainScalePropertyName)
        ReadOptionEntry(CONF_DRAFT_SHEET_SCALE_UPDATE, 1, _DraftSheetScaleUpdate)
        ReadOptionEntry(CONF_DRAFT_SHEET_SIZE, "SheetSize", _DraftSheetSizePropertyName)

        Dim entry As OptionEntry

        ' A new list is built on every call, replacing any earlier instance held by the property.
        _UserVarOptions = New List(Of String)

        ' Reads exactly ten entries, UserVariable0 to UserVariable9, whether or not they exist. A
        ' missing one contributes the single-space default, so the list always has ten items in
        ' index order.
        For j As Integer = 0 To 9
            ' Calls AddOptionEntry directly so that SaveDefaults applies: in save mode, a missing
            ' UserVariableN is written to the file with the default.
            entry = AddOptionEntry(CONF_USER_VARNAME & j.ToString, CONF_PROPS_OPTION_STD, SaveDefaults)
            _UserVarOptions.Add(entry.Value)
        Next

        ReadOptionEntry(CONF_PROPS_SPECIAL_CUSTOMER, "", _Customer)
        ReadOptionEntry(CONF_PROPS_SHOW_FAVORITE_MATERIALS, False, _ShowFavoriteMaterials)
        ' The widths are stored as Integers, with defaults of 1400 and 3600.
        ReadOptionEntry(CONF_PROPS_LABEL_WIDTH, 1400, _TitleWidth)
        ReadOptionEntry(CONF_PROPS_VALUE_WIDTH, 3600, _FieldWidth)
        ' The colour values stay as text in VB hex-literal form and are not converted to numbers
        ' here.
        ReadOptionEntry(CONF_PROPS_VALUE_COLOR_STD, "&H00FFFF80", _FieldColorStd)
        ReadOptionEntry(CONF_PROPS_VALUE_COLOR_MAND, "&H00FFFFFF", _FieldColorMandatory)

        Dim i As Integer = 0
        Dim bFound As Boolean

        ' Fresh lists are created so that a repeated call never appends to an earlier load.
        _PropertyName = New List(Of String)
        _PropertyAlias = New List(Of String)
        _PropertyMandatory = New List(Of String)
        _PropertyDefault = New List(Of String)
        _PropertyFilenameConnect = New List(Of Boolean)
        _propertyOption = New List(Of String)

        ' Stops at the first gap. With PropertyName1, PropertyName2 and PropertyName4 present, i =
        ' 1 and i = 2 are added. At i = 3 the entry is not found and i is not 1, so nothing is
        ' added and the loop ends, leaving PropertyName4 unread.
        Do
            i += 1

            ' Only PropertyName{i} decides whether index i exists. The alias, mandatory, default,
            ' filename and option entries for that index fall back to their defaults when absent.
            bFound = OptionExists(CONF_PROPS_NAME & i.ToString)

            ' Index 1 is taken even when it is missing, so the lists always get at least one
            ' element. With no dialog entries in the file, they hold one set of placeholders such
            ' as "Custom|<Name>" and "<DisplayName>".
            If bFound Or (bFound = False And i = 1) Then

                entry = AddOptionEntry(CONF_PROPS_NAME & i.ToString, "Custom|<Name>", SaveDefaults)
                _PropertyName.Add(entry.Value)

                entry = AddOptionEntry(CONF_PROPS_ALIAS & i.ToString, "<DisplayName>", SaveDefaults)
                _PropertyAlias.Add(entry.Value)

                ' The default is the integer 0, so this entry is read through the Int32 branch
                ' before it is stored as text in the list.
                entry = AddOptionEntry(CONF_PROPS_MAND & i.ToString, 0, SaveDefaults)
                _PropertyMandatory.Add(entry.Value)

                entry = AddOptionEntry(CONF_PROPS_DEFAULT & i.ToString, "", SaveDefaults)
                _PropertyDefault.Add(entry.Value)

                ' The Boolean default False routes this entry through the Boolean branch of
                ' GetProfileValueByType.
                entry = AddOptionEntry(CONF_PROPS_FILENAME & i.ToString, False, SaveDefaults)
                _PropertyFilenameConnect.Add(entry.Value)

                entry = AddOptionEntry(CONF_PROPS_OPTION & i.ToString, CONF_PROPS_OPTION_STD, SaveDefaults)
                _propertyOption.Add(entry.Value)

            End If

        Loop While bFound

        ' The separator and standard user are read before the user lines, but they are not applied
        ' to those lines here.
        ReadOptionEntry(CONF_USER_SEPERATOR, ";", _SeparatorCharacter)
        ReadOptionEntry(CONF_USER_STD_USER, "N.N", _StandardUsername)

        ' Same numbered-read pattern as the dialog properties: User1, User2 and so on up to the
        ' first gap, with one default entry when User1 is missing.
        i = 0
        _User = New List(Of String)
        Do
            i += 1

            bFound = OptionExists(CONF_USER_Field & i.ToString)

            If bFound Or (bFound = False And i = 1) Then

                ' The default user line uses ";", which matches the SeparatorCharacter default.
                entry = AddOptionEntry(CONF_USER_Field & i.ToString, "WindowsUser;Username", SaveDefaults)
                _User.Add(entry.Value)

            End If

        Loop While bFound

        ' Counter reset and new lists for the mapping group, which follows the same first-gap
        ' rule.
        i = 0
        _Mapping = New List(Of String)
        _KeyProperty = New List(Of String)
        _NoDialogWhenKeyMatch = New List(Of Boolean)

        Do
            i += 1

            ' KeyProperty{i} alone decides whether mapping i is read; the other two entries for
            ' that index fall back to their defaults.
            bFound = OptionExists(CONF_MAPPINGS_KEY_PROP & i.ToString)

            If bFound Or (bFound = False And i = 1) Then

                ' Three entries are read per index, in the order key, no-dialog flag, mapping
                ' text, and each goes into its own list so the lists stay aligned.
                entry = AddOptionEntry(CONF_MAPPINGS_KEY_PROP & i.ToString, "Custom|CADENASNORM", SaveDefaults)
                _KeyProperty.Add(entry.Value)

                entry = AddOptionEntry(CONF_MAPPINGS_MATCH_NO_DIALOG & i.ToString, False, SaveDefaults)
                _NoDialogWhenKeyMatch.Add(entry.Value)

                ' The default mapping text includes the surrounding double-quote characters as
                ' part of the value.
                entry = AddOptionEntry(CONF_MAPPINGS_MAPPING & i.ToString, """Zieleigenschaft:<Eigenschaft>text...<Eigenschaft>...""", SaveDefaults)
                _Mapping.Add(entry.Value)

            End If

        Loop While bFound

        ' Switches the profile to read-only after loading. Any writes for defaults or the version
        ' tag happen earlier in this method.
        _GlobalProfile.ReadOnly = True

    End Sub

    ''' <summary>
    ''' Reads one option, writes its default first when asked to, registers the option in
    ''' _OptionsList, and returns the entry with its value. The runtime type of DefaultVal decides
    ''' how the value is read and written.
    ''' </summary>
    Private Function AddOptionEntry(OptionName As String, DefaultVal As Object, CreateValue As Boolean) As OptionEntry

        ' OptionName must contain a backslash, as every constant here does; without one, key(1)
        ' does not exist and indexing it throws.
        Dim key As String() = OptionName.Split("\")
        Dim addEntry As OptionEntry

        ' Writes the default only in save mode and only when the entry is absent, so an existing
        ' value is never overwritten here.
        If CreateValue AndAlso Not _GlobalProfile.HasEntry(key(0), key(1)) Then
            SetProfileValueByType(_GlobalProfile, key(0), key(1), DefaultVal)
        End If

        addEntry = New OptionEntry(OptionName)
        ' The read comes after the optional write, so in save mode a newly written default is read
        ' straight back.
        addEntry.Value = GetProfileValueByType(_GlobalProfile, key(0), key(1), DefaultVal)
        addEntry.SectionName = key(0)
        addEntry.EntryName = key(1)

        ' A late-bound equality check marks entries still at their default; for example,
        ' LengthUnit read as "mm" against the default "mm" sets IsDefault. Values that cannot be
        ' compared throw, and the empty Catch then leaves IsDefault False.
        Try
            If addEntry.Value = DefaultVal Then
                addEntry.IsDefault = True
            End If
        Catch
        End Try

        ' Only the first registration of a name is kept, and a later read of the same name does
        ' not update the registry.
        If Not _OptionsList.ContainsKey(OptionName) Then
            _OptionsList.Add(OptionName, addEntry)
        End If

        ' Returns the new entry even when the registry already held one for this name, so the
        ' caller always gets the value just read.
        Return addEntry

    End Function

    ''' <summary>
    ''' The overloads are chosen by the type of the field passed ByRef, and all three read with
    ''' CreateValue False, so they never write defaults. When conversion fails, the exception is
    ''' swallowed and the field keeps its previous value, which on the first load is the type's
    ''' default.
    ''' </summary>
    Private Sub ReadOptionEntry(OptionName As String, DefaultVal As Object, ByRef OptionValue As Boolean)

        Dim optEntry As OptionEntry

        optEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            ' CBool accepts Booleans, "True"/"False" text and numbers, where 0 gives False and any
            ' other number gives True.
            OptionValue = CBool(optEntry.Value)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the Boolean overload, but the read value is converted with CInt.
    ''' </summary>
    Private Sub ReadOptionEntry(OptionName As String, DefaultVal As Object, ByRef OptionValue As Integer)

        Dim optEntry As OptionEntry

        optEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            ' CInt rounds fractional input to the nearest even integer, so a stored "2.5" gives 2
            ' and "3.5" gives 4.
            OptionValue = CInt(optEntry.Value)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as the other overloads, with the value taken directly as a String.
    ''' </summary>
    Private Sub ReadOptionEntry(OptionName As String, DefaultVal As Object, ByRef OptionValue As String)

        Dim optEntry As OptionEntry

        optEntry = AddOptionEntry(OptionName, DefaultVal, False)
        Try
            ' DirectCast succeeds only when the value is already a String or Nothing; a boxed
            ' number or Boolean throws and leaves the field unchanged.
            OptionValue = DirectCast(optEntry.Value, String)
        Catch

        End Try

    End Sub


    ''' <summary>
    ''' Checks whether an entry is present without reading or registering it. The numbered loops
    ''' rely on it to find where each list ends.
    ''' </summary>
    Private Function OptionExists(OptionName As String) As Boolean

        Dim key As String() = OptionName.Split("\")

        ' A name without a backslash reports False here, whereas AddOptionEntry would throw on it.
        If key.Length >= 2 Then
            OptionExists = _GlobalProfile.HasEntry(key(0), key(1))
        Else
            OptionExists = False
        End If

    End Function

    ''' <summary>
    ''' The runtime type of DefaultValue selects the read path, so DefaultValue must not be Nothing,
    ''' because GetType on it would throw before the Select. String, Int32 and Boolean defaults are
    ''' handed to the profile's own GetValue together with the default.
    ''' </summary>
    Private Function GetProfileValueByType(TheProfile As AMS.Profile.Profile, ProfileSect As String, ProfileEntry As String, DefaultValue As Object) As Object

        Dim ReturnValue As Object = Nothing
        Dim EnUsCulture As System.Globalization.CultureInfo
        Dim RawValue As Object
        Dim ParsedValue As Object
        Dim DefName As String = DefaultValue.GetType.ToString

        Select Case DefName
            Case "System.String", "System.Int32", "System.Boolean"

                ReturnValue = TheProfile.GetValue(ProfileSect, ProfileEntry, DefaultValue)

            ' Doubles are read as raw values and parsed with en-US rules, so the decimal separator
            ' in the file is a dot on any machine. NumberStyles.Number also accepts thousands
            ' separators, so "1,500" reads as 1500.
            Case "System.Double"

                EnUsCulture = New System.Globalization.CultureInfo("en-US")

                RawValue = TheProfile.GetValue(ProfileSect, ProfileEntry)

                ' An absent entry returns the default unchanged.
                If (RawValue Is Nothing) Then
                    ReturnValue = DefaultValue
                Else
                    ParsedValue = CDbl(0)

                    If Double.TryParse(RawValue.ToString, System.Globalization.NumberStyles.Number, EnUsCulture, ParsedValue) Then
                        ReturnValue = ParsedValue
                    End If

                End If

            ' Dates follow the same path as Doubles, parsed with en-US rules.
            Case "System.DateTime"

                EnUsCulture = New System.Globalization.CultureInfo("en-US")

                RawValue = TheProfile.GetValue(ProfileSect, ProfileEntry)

                ' As with Doubles, an absent entry returns the default.
                If (RawValue Is Nothing) Then
                    ReturnValue = DefaultValue
                Else
                    ParsedValue = #1/1/1900#
                    If DateTime.TryParse(RawValue.ToString, EnUsCulture, System.Globalization.DateTimeStyles.None, ParsedValue) Then
                        ReturnValue = ParsedValue
                    End If

                End If

            ' Any other default type raises VB error 5, with the type name in the message.
            Case Else

                Err.Raise(5, , "Value Type not supported: " & DefaultValue.GetType.ToString)

        End Select

        GetProfileValueByType = ReturnValue

    End Function

    ''' <summary>
    ''' Counterpart of GetProfileValueByType: the runtime type of the value chooses how it is
    ''' written, so Value must not be Nothing.
    ''' </summary>
    Private Sub SetProfileValueByType(TheProfile As AMS.Profile.Profile, ProfileSect As String, ProfileEntry As String, Value As Object)

        Dim EnUsCulture As System.Globalization.CultureInfo
        Dim ValueText As Object = Nothing

        EnUsCulture = New System.Globalization.CultureInfo("en-US")

        Dim ValName As String = Value.GetType.ToString

        Select Case ValName
            Case "System.String", "System.Int32", "System.Boolean"

                ' String, Int32 and Boolean values are handed to the profile unchanged.
                TheProfile.SetValue(ProfileSect, ProfileEntry, Value)

            Case "System.Double"
                ' Doubles are written as en-US "G" text so that GetProfileValueByType, which
                ' parses with the same culture, can read them back; 1234.5 is stored as "1234.5"
                ' on any machine.
                ValueText = String.Format(EnUsCulture, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, ValueText)

            Case "System.DateTime"
                ' Dates are written as en-US "G" text too, matching the culture used when they are
                ' parsed back.
                ValueText = String.Format(EnUsCulture, "{0:G}", Value)
                TheProfile.SetValue(ProfileSect, ProfileEntry, ValueText)

            Case Else

                ' An unsupported type raises VB error 5 with the type name in the message, just
                ' like the read path.
                Err.Raise(5, , "Value Type not supported: " & Value.GetType.ToString)

        End Select

    End Sub

End Class
