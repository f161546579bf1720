' Holds the main tool preferences as get/set properties whose ComponentModel attributes tell a
' property grid how to group, name, describe and reset them. The constructor assigns the Main
' flags, logging level and rounding. The unit strings take their defaults from field initializers
' instead. Flags and numbers are stored exactly as given. Each unit setter keeps a string only
' when HasEnumDescription, called on the matching ToolOptionsValues enum, returns True; otherwise
' it falls back to that unit's initial value. Two version numbers sit beside the settings, and
' only FilePrefsVersion can be written.
Imports System.ComponentModel

<Category("VALRETIAToolGlobalPreferences")> <DisplayName("Preferences Main")> <DefaultProperty("DataSourceForGeneralData")> Public Class ToolGlobalPropertiesMain


    ''' <summary>
    ''' Only this initializer ever assigns the field, so ToolPrefsVersion reads 0 on every instance.
    ''' </summary>
    Private _ToolPrefsVersion As Integer = 0
    Private _FilePrefsVersion As Integer = 0

    ''' <summary>
    ''' Unlike ToolPrefsVersion, this one has a setter, so a loaded or assigned value replaces the
    ''' initial 0. No comparison between the two versions happens in this class.
    ''' </summary>
    <Description("Version of these preferences = 0, do NOT change")> <DisplayName("FilePrefsVersion")> <Category("Class")> Public Property FilePrefsVersion() As Integer
        Get
            Return _FilePrefsVersion
        End Get
        Set(ByVal value As Integer)
            _FilePrefsVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Browsable(False) hides this from the grid. With no setter, callers can read it but never
    ''' change it.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property ToolPrefsVersion() As Integer
        Get
            Return _ToolPrefsVersion
        End Get
    End Property
    ''' <summary>
    ''' New runs after the field initializers, so the unit fields already hold m, kg, mm^3, mm^2,
    ''' mm/s and s and are left alone here. Each value assigned below matches its DefaultValue
    ''' attribute. DefaultValue only tells the grid and serializers what counts as the default and
    ''' never sets a field, so a changed default must be edited in both places to stay consistent.
    ''' </summary>
    Public Sub New()
        'Main
        LoggingLevel = 0
        EnablePhysical = True
        EnableSheetMetal = False
        EnableAssembly = False
        EnableDraft = False
        EnableVariables = False
        EnablePropertyMapping = False
        EnableDialog = False

        'Units
        UseSolidEdgeUnits = False
        SplitNumberAndUnit = True
        ' Six decimal places by default. The setter accepts any integer, including values outside
        ' the -1 and 1..10 range named in the description.
        RoundNumbers = 6
    End Sub
#Region "Main"
    Private _LoggingLevel As Integer
    <Category("Main")> <DefaultValue(0)> <DisplayName("EnableLogging")> <Description("Level of logging output (0=minimum .. 4=maximum")> Public Property LoggingLevel() As Integer
        Get
            Return _LoggingLevel
        End Get
        Set(ByVal value As Integer)
            _LoggingLevel = value
        End Set
    End Property
    Private _EnablePhysical As Boolean
    <Category("Main")> <DisplayName("EnablePhysicalCalculation")> <Description("Process Variables and create properties for mass, volume und surface." & vbCrLf & _
     "See [PhysicalOptions]")> <DefaultValue(True)> Public Property EnablePhysical() As Boolean
        Get
            Return _EnablePhysical
        End Get
        Set(ByVal value As Boolean)
            _EnablePhysical = value
        End Set
    End Property
    Private _EnableSheetMetal As Boolean
    <DisplayName("EnableSheetMetalCalculation")> <Description("Create extra variables and properties in Sheet Metal. Some of the values need a flat pattern model." & vbCrLf & _
     "See [SheetMetalOptions] and [SheetMetalExtraOptions]")> <Category("Main")> _
    <DefaultValue(False)> Public Property EnableSheetMetal() As Boolean
        Get
            Return _EnableSheetMetal
        End Get
        Set(ByVal value As Boolean)
            _EnableSheetMetal = value
        End Set
    End Property
    Private _EnableAssembly As Boolean
    <Category("Main")> <Description("Create  variables and properties in Asm files for mass, volume and surface." & vbCrLf & _
     "See [AssemblyOptions]")> <DisplayName("EnableAssemblyCalculation")> <DefaultValue(False)> _
    Public Property EnableAssembly() As Boolean
        Get
            Return _EnableAssembly
        End Get
        Set(ByVal value As Boolean)
            _EnableAssembly = value
        End Set
    End Property
    Private _EnableDraft As Boolean
    <DefaultValue(False)> <Description("Create extra variables and properties in Draft files." & vbCrLf & _
     "See [DraftOptions]")> <DisplayName("EnableDraftCalculation")> <Category("Main")> _
    Public Property EnableDraft() As Boolean
        Get
            Return _EnableDraft
        End Get
        Set(ByVal value As Boolean)
            _EnableDraft = value
        End Set
    End Property
    Private _EnableVariables As Boolean
    <Description("Create properties from existing Variables/Dimensions to Number (real number) and Unit (text) Properties, Variable can also be published." & vbCrLf & "Process for all document types." & vbCrLf & _
      "See [UserVarOptions]")> <Category("Main")> <DisplayName("EnableVariablePublish")> <DefaultValue(False)> _
    Public Property EnableVariables() As Boolean
        Get
            Return _EnableVariables
        End Get
        Set(ByVal value As Boolean)
            _EnableVariables = value
        End Set
    End Property
    Private _EnablePropertyMapping As Boolean
    <Category("Main")> <DisplayName("EnablePropertyMapping")> <Description("Mapping (combining of property values)." & vbCrLf & "See [MappingOptions]")> <DefaultValue(False)> Public Property EnablePropertyMapping() As Boolean
        Get
            Return _EnablePropertyMapping
        End Get
        Set(ByVal value As Boolean)
            _EnablePropertyMapping = value
        End Set
    End Property
    Private _EnableDialog As Boolean
    <DefaultValue(False)> <DisplayName("EnablePropertyDialog")> <Description("Show property dialog before file save." & vbCrLf & _
     "See [PropDialogOptions],[User Translations]")> <Category("Main")> _
    Public Property EnableDialog() As Boolean
        Get
            Return _EnableDialog
        End Get
        Set(ByVal value As Boolean)
            _EnableDialog = value
        End Set
    End Property

#End Region


#Region "Units"
    ''' <summary>
    ''' Although this sits in the Units region, it and the next two properties carry Category Main,
    ''' so the grid lists them with the Main flags, not under Units.
    ''' </summary>
    Private _UseSolidEdgeUnits As Boolean
    <DefaultValue(False)> <Description("=False" & vbCrLf & _
    "  use Units defined here. Units are the same for all files." & vbCrLf & _
    "  only useful with SplitNumberAndUnit = True" & vbCrLf & _
    "=True " & vbCrLf & _
    "  use units of measure (UOM) from Solid Edge file - units of measure can vary from file to file")> <Category("Main")> Public Property UseSolidEdgeUnits() As Boolean
        Get
            Return _UseSolidEdgeUnits
        End Get
        Set(ByVal value As Boolean)
            _UseSolidEdgeUnits = value
        End Set
    End Property
    Private _SplitNumberAndUnit As Boolean
    <DefaultValue(True)> <Category("Main")> <Description("= True" & vbCrLf & _
    "  values will be written to custom properties for number and for unit of measure (UOM)" & vbCrLf & _
    "  both names can be defined, look for ..NumberName und ...UnitName" & vbCrLf & _
    "= False, no properties will be created.")> Public Property SplitNumberAndUnit() As Boolean
        Get
            Return _SplitNumberAndUnit
        End Get
        Set(ByVal value As Boolean)
            _SplitNumberAndUnit = value
        End Set
    End Property
    Private _RoundNumbers As Integer
    <Category("Main")> <DefaultValue(6)> <Description("General rounding of values written to Properties" & vbCrLf & _
     "=-1 no rounding, =1-10 number of decimal places, rounded")> Public Property RoundNumbers() As Integer
        Get
            Return _RoundNumbers
        End Get
        Set(ByVal value As Integer)
            _RoundNumbers = value
        End Set
    End Property
    ''' <summary>
    ''' The initializer and the setter's fallback both use m, so an instance reads m until an
    ''' accepted unit is assigned.
    ''' </summary>
    Private _LengthUnit As String = "m"
    <Description("Possible length values: mm, cm, m")> <Category("Units")> Public Property LengthUnit() As String
        Get
            Return _LengthUnit
        End Get
        Set(ByVal value As String)
            ' unitType holds the enum's zero value. Only its type matters, because it chooses
            ' which enum the HasEnumDescription extension checks value against.
            Dim unitType As ToolOptionsValues.LengthUnits = Nothing
            ' An accepted string is stored exactly as passed. A rejected one is silently replaced
            ' by m and raises no error, so reading LengthUnit right after a rejected assignment
            ' returns m rather than the input.
            If unitType.HasEnumDescription(value) Then
                _LengthUnit = value
            Else : _LengthUnit = "m"
            End If
        End Set
    End Property
    Private _MassUnit As String = "kg"
    <Category("Units")> <Description("Possible mass values: kg, g ")> Public Property MassUnit() As String
        Get
            Return _MassUnit
        End Get
        Set(ByVal value As String)
            ' Same pattern as LengthUnit, checked against MassUnits.
            Dim unitType As ToolOptionsValues.MassUnits = Nothing
            If unitType.HasEnumDescription(value) Then
                _MassUnit = value
            Else : _MassUnit = "kg"
            End If
        End Set
    End Property
    Private _VolumeUnit As String = "mm^3"
    <Description("Possible volume values: mm^3, cm^3, dm^3, m^3")> <Category("Units")> Public Property VolumeUnit() As String
        Get
            Return _VolumeUnit
        End Get
        Set(ByVal value As String)
            Dim unitType As ToolOptionsValues.VolumeUnits = Nothing
            ' Checked against VolumeUnits. Note the fallback is mm^3, while LengthUnit falls back
            ' to m, so the defaults are not all in one scale.
            If unitType.HasEnumDescription(value) Then
                _VolumeUnit = value
            Else : _VolumeUnit = "mm^3"
            End If
        End Set
    End Property
    Private _SurfaceUnit As String = "mm^2"
    <Description("Possible area values: mm^2, cm^2, m^2")> <Category("Units")> Public Property SurfaceUnit() As String
        Get
            Return _SurfaceUnit
        End Get
        Set(ByVal value As String)
            Dim unitType As ToolOptionsValues.SurfaceUnits = Nothing
            ' Checked against SurfaceUnits. The accepted string is kept as written, not
            ' normalised.
            If unitType.HasEnumDescription(value) Then
                _SurfaceUnit = value
            Else : _SurfaceUnit = "mm^2"
            End If
        End Set
    End Property
    Private _VelocityUnit As String = "mm/s"
    <Description("Possible velocity values:  mm/s, mm/min, m/s, m/min")> <Category("Units")> Public Property VelocityUnit() As String
        Get
            Return _VelocityUnit
        End Get
        Set(ByVal value As String)
            Dim unitType As ToolOptionsValues.VelocityUnits = Nothing
            ' Checked against VelocityUnits. The fallback below equals the initializer, so both
            ' start-up and bad input give mm/s.
            If unitType.HasEnumDescription(value) Then
                _VelocityUnit = value
            Else : _VelocityUnit = "mm/s"
            End If
        End Set
    End Property
    Private _TimeUnit As String = "s"
    <Category("Units")> <Description("Possible time values: s, min")> Public Property TimeUnit() As String
        Get
            Return _TimeUnit
        End Get
        Set(ByVal value As String)
            Dim unitType As ToolOptionsValues.TimeUnits = Nothing
            ' Checked against TimeUnits. The fallback below equals the initializer, so both
            ' start-up and bad input give s.
            If unitType.HasEnumDescription(value) Then
                _TimeUnit = value
            Else : _TimeUnit = "s"
            End If
        End Set
    End Property



#End Region

End Class
