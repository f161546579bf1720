' Holds the settings for a tolerance table on a draft sheet and stores them as XML in a named
' attribute on that sheet. The Category, DisplayName, Description and Browsable attributes arrange
' the properties for a property grid. XmlSerializer persists every public read/write property
' under its property name. ReadPasTabAttributes first tries the current XML layout. If that
' throws, it parses the text as TolTablePreferences0 and copies it across with
' UpgradeFromPreviousVersion. SavePasTabAttributes, ClearPasTabAttributes and HasPasTabAttributes
' write, delete and test the same sheet attribute, each through a fresh SEAttributes object.
#Region " Imports "

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Xml.Serialization


#End Region

''' <summary>
''' XmlRoot fixes the root element as TolTableProperties1. Text written by another type under a
''' different root fails to deserialize here, and that failure is what sends ReadPasTabAttributes to
''' its fallback parser.
''' </summary>
<Category("VALRETIAToolGlobalPreferences")> _
<XmlRoot("TolTableProperties1")> _
Public Class TolTablePreferences


#Region " SharedConstants "
    ''' <summary>
    ''' XmlSerializer writes enum properties as member names, so renaming a member in any of these
    ''' enums makes stored preferences that use the old name fail to load.
    ''' </summary>
    Public Enum TablePosition
        Undefined
        BottomLeft
        TopLeft
        TopRight
        BottomRight
    End Enum
    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a member; the TabellenForm field initializer sets
    ''' Tolerances, so a new instance never holds 0.
    ''' </summary>
    Public Enum TableForm
        Tolerances = 1
        Limits = 2
        TolerancesLimits = 3
        ToleranceUpperLower = 4
        UpperLower = 5
    End Enum
    ''' <summary>
    ''' No explicit values, so the members run from fitSize = 0 to min = 4; this class does not use
    ''' this enum in any of its members.
    ''' </summary>
    Public Enum TableColumns
        fitSize
        tolerance
        limit
        max
        min
    End Enum

    ''' <summary>
    ''' The values are explicit and not contiguous (3 is followed by 16), so code that maps other
    ''' alignment numbers in by CType must use these exact values.
    ''' </summary>
    Public Enum SETextHzAlignment
        TextHzAlignLeft = 0
        TextHzAlignCenter = 1
        TextHzAlignRight = 2
        TextHzAlignIndent = 3   'For left-to-right writing, align text left at indent. For right-to-left writing, align text right at indent.
        TextHzAlignJustify = 16 'Left justify the text, stretching or condensing the text to fit the set width of the text window.
    End Enum
    ''' <summary>
    ''' Numbered 1 to 3; UpgradeFromPreviousVersion converts the old Filter value into this enum by
    ''' number.
    ''' </summary>
    Public Enum DimFilterConstants
        TolerancesAndClasses = 1                   '  Display tolerances and class symbols.
        OnlyClasses = 2                    '  Display only class symbols
        OnlyTolerances = 3                '  Display only tolerances
    End Enum

#End Region


    ''' <summary>
    ''' These two names locate the stored XML on the sheet: the attribute list and the attribute
    ''' within it. Read, save, clear and has-checks all use them, so changing either leaves existing
    ''' sheets' stored preferences unreachable.
    ''' </summary>
    Private Const ATTR_LIST_NAME As String = "PBUSETools"
    Private Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"
    ''' <summary>
    ''' These category names only group properties in the property grid; they do not affect the XML.
    ''' </summary>
    Private Const CAT_TABLE As String = "Table"
    Private Const CAT_POSITION As String = "TablePosition"
    Private Const CAT_COL As String = "TableColumns"
    Private Const CAT_VAL As String = "ValueOptions"
    Private Const CAT_CELLS As String = "TableCells"
    Private Const CAT_TEXT As String = "TableText"

    ''' <summary>
    ''' XmlSerializer needs this public parameterless constructor. Deserialization starts from the
    ''' field initializer defaults and overwrites only the elements present in the XML, so a
    ''' property missing from older text keeps its default.
    ''' </summary>
    Public Sub New()
    End Sub
#Region " Version "
    ''' <summary>
    ''' keeps track of version
    ''' </summary>
    ''' <remarks></remarks>
    Private _ToolPrefsVersion As Integer = 1
    ''' <summary>
    ''' Read-only, so XmlSerializer does not write it, and Browsable(False) hides it from the grid;
    ''' it always reports the value 1 from its initializer.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ToolPrefsVersion() As Integer
        Get
            Return _ToolPrefsVersion
        End Get
    End Property
    ''' <summary>
    ''' version of serialized preferences, 0 means UNKNOWN
    ''' </summary>
    ''' <remarks></remarks>
    Private _FilePrefsVersion As Integer = 0
    ''' <summary>
    ''' Unlike ToolPrefsVersion, this property is serialized. It stays 0 on a new instance and is
    ''' set from the XML on load. UpgradeFromPreviousVersion sets it to ToolPrefsVersion, so an
    ''' upgraded object saves as version 1.
    ''' </summary>
    <Category("Class")> _
    <DisplayName("FilePrefsVersion")> _
    <Description("Version of these preferences = 1, do NOT change")> _
    Public Property FilePrefsVersion() As Integer
        Get
            Return _FilePrefsVersion
        End Get
        Set(ByVal value As Integer)
            _FilePrefsVersion = value
        End Set
    End Property

#End Region

#Region " Table Layer "
    ''' <summary>
    ''' Kept as one string with its ';' separators; this class never splits it.
    ''' </summary>
    Private _TableLayerNames As String = "Passmaß;Passmass"
    ''' <summary>
    ''' list of layer names if mutliple, use only first for creation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category(CAT_TABLE)> _
    <DisplayName("TableLayerNames")> _
    <Description("Table Layer Name, use ';' to add old names to delete")> _
    Public Property TableLayerNames() As String
        Get
            Return _TableLayerNames
        End Get
        Set(ByVal value As String)
            _TableLayerNames = value
        End Set
    End Property

    ''' <summary>
    ''' Same single-string storage as TableLayerNames, with ';' as the separator.
    ''' </summary>
    Private _TableGroupNames As String = "ToleranceTable;Passmass-Tabelle"
    ''' <summary>
    ''' list of group names for table in multiple languages
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Category(CAT_TABLE)> _
    <DisplayName("TableGroupNames")> _
    <Description("Table Group Name, use ';' to add old names to delete")> _
    Public Property TableGroupNames() As String
        Get
            Return _TableGroupNames
        End Get
        Set(ByVal value As String)
            _TableGroupNames = value
        End Set
    End Property
#End Region

#Region " Table Position "
    ''' <summary>
    ''' Chooses which corner the table is placed against; Undefined is a legal value the grid can
    ''' offer.
    ''' </summary>
    Private _SelectPos As TablePosition = TablePosition.TopLeft
    <Category(CAT_POSITION)> _
    <DisplayName("SelectPos")> _
    <Description("Key Point")> _
    Public Property SelectPos() As TablePosition
        Get
            Return _SelectPos
        End Get
        Set(ByVal value As TablePosition)
            _SelectPos = value
        End Set
    End Property

    ''' <summary>
    ''' The eight distance properties form one x and one y value per corner, paired as their
    ''' Description texts state. All start at 0.005 and are copied one-to-one during an upgrade.
    ''' </summary>
    Private _BottomL As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("BottomL")> _
    <Description("Distance to bottom/left y")> _
    Public Property BottomL() As Double
        Get
            Return _BottomL
        End Get
        Set(ByVal value As Double)
            _BottomL = value
        End Set
    End Property

    Private _LeftB As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("LeftB")> _
    <Description("Distance to bottom/left x")> _
    Public Property LeftB() As Double
        Get
            Return _LeftB
        End Get
        Set(ByVal value As Double)
            _LeftB = value
        End Set
    End Property

    Private _LeftT As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("LeftT")> _
    <Description("Distance to top/left x")> _
    Public Property LeftT() As Double
        Get
            Return _LeftT
        End Get
        Set(ByVal value As Double)
            _LeftT = value
        End Set
    End Property

    Private _TopL As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("TopL")> _
    <Description("Distance to top/left y")> _
    Public Property TopL() As Double
        Get
            Return _TopL
        End Get
        Set(ByVal value As Double)
            _TopL = value
        End Set
    End Property

    Private _TopR As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("TopR")> _
    <Description("Distance to top/right y")> _
    Public Property TopR() As Double
        Get
            Return _TopR
        End Get
        Set(ByVal value As Double)
            _TopR = value
        End Set
    End Property

    Private _RightT As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("RightT")> _
    <Description("Distance to top/right x")> _
    Public Property RightT() As Double
        Get
            Return _RightT
        End Get
        Set(ByVal value As Double)
            _RightT = value
        End Set
    End Property

    Private _RightB As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("RightB")> _
    <Description("Distance to bottom/right x")> _
    Public Property RightB() As Double
        Get
            Return _RightB
        End Get
        Set(ByVal value As Double)
            _RightB = value
        End Set
    End Property

    Private _BottomR As Double = 0.005
    <Category(CAT_POSITION)> _
    <DisplayName("BottomR")> _
    <Description("Distance to bottom/right y")> _
    Public Property BottomR() As Double
        Get
            Return _BottomR
        End Get
        Set(ByVal value As Double)
            _BottomR = value
        End Set
    End Property

    ''' <summary>
    ''' Copied from the old format on upgrade, unlike AllowTableMove below, which keeps its default
    ''' of True.
    ''' </summary>
    Private _AutoAlign As Boolean = True
    <Category(CAT_POSITION)> _
    <DisplayName("AutoAlign")> _
    <Description("Auto alignment")> _
    Public Property AutoAlign() As Boolean
        Get
            Return _AutoAlign
        End Get
        Set(ByVal value As Boolean)
            _AutoAlign = value
        End Set
    End Property

    ''' <summary>
    ''' Should Table be movable across the sheet
    ''' NOTE: this will move linked Items across the sheet
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _AllowTableMove As Boolean = True
    <Category(CAT_POSITION)> _
    <DisplayName("TableMovable")> _
    <Description("Allow Table movement")> _
    Public Property AllowTableMove() As Boolean
        Get
            Return _AllowTableMove
        End Get
        Set(ByVal value As Boolean)
            _AllowTableMove = value
        End Set
    End Property
#End Region

#Region " Table Appearance "
    Private _ColumnHeaderAtTop As Boolean = True
    <Category(CAT_COL)> _
    <DisplayName("ColumnHeaderAtTop")> _
    <Description("Column header at top or bottom")> _
    Public Property ColumnHeaderAtTop() As Boolean
        Get
            Return _ColumnHeaderAtTop
        End Get
        Set(ByVal value As Boolean)
            _ColumnHeaderAtTop = value
        End Set
    End Property

    ''' <summary>
    ''' The grid shows this as "Form", but the XML element name comes from the property name
    ''' TabellenForm. Only the DisplayName can be renamed without breaking stored preferences, and
    ''' the same holds for every property here.
    ''' </summary>
    Private _TabellenForm As TableForm = TableForm.Tolerances
    <Category(CAT_COL)> _
    <DisplayName("Form")> _
    <Description("Table form, what columns are shown")> _
    Public Property TabellenForm() As TableForm
        Get
            Return _TabellenForm
        End Get
        Set(ByVal value As TableForm)
            _TabellenForm = value
        End Set
    End Property

    ''' <summary>
    ''' The five width properties appear in the grid as ColWidth1 to ColWidth5, and the five
    ''' alignment properties below as ColAlign1 to ColAlign5, with the same numbering.
    ''' </summary>
    Private _BreiteMass As Double = 0.024
    <Category(CAT_COL)> _
    <DisplayName("ColWidth1")> _
    <Description("Col width Dimension")> _
    Public Property BreiteMass() As Double
        Get
            Return _BreiteMass
        End Get
        Set(ByVal value As Double)
            _BreiteMass = value
        End Set
    End Property

    Private _BreiteAbmass As Double = 0.024
    <Category(CAT_COL)> _
    <DisplayName("ColWidth2")> _
    <Description("Col width Tolerances")> _
    Public Property BreiteAbmass() As Double
        Get
            Return _BreiteAbmass
        End Get
        Set(ByVal value As Double)
            _BreiteAbmass = value
        End Set
    End Property

    Private _BreiteHoechstmass As Double = 0.027
    <Category(CAT_COL)> _
    <DisplayName("ColWidth3")> _
    <Description("Col width upper limit")> _
    Public Property BreiteHoechstmass() As Double
        Get
            Return _BreiteHoechstmass
        End Get
        Set(ByVal value As Double)
            _BreiteHoechstmass = value
        End Set
    End Property

    Private _BreiteMindestmass As Double = 0.027
    <Category(CAT_COL)> _
    <DisplayName("ColWidth4")> _
    <Description("Col width lower limit")> _
    Public Property BreiteMindestmass() As Double
        Get
            Return _BreiteMindestmass
        End Get
        Set(ByVal value As Double)
            _BreiteMindestmass = value
        End Set
    End Property

    Private _BreiteGrenzmass As Double = 0.025
    <Category(CAT_COL)> _
    <DisplayName("ColWidth5")> _
    <Description("Col width limits")> _
    Public Property BreiteGrenzmass() As Double
        Get
            Return _BreiteGrenzmass
        End Get
        Set(ByVal value As Double)
            _BreiteGrenzmass = value
        End Set
    End Property

    ''' <summary>
    ''' All five column alignments start centred.
    ''' </summary>
    Private _HAlignMass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter
    <Category(CAT_COL)> _
    <DisplayName("ColAlign1")> _
    <Description("Col alignment Dimension")> _
    Public Property HAlignMass() As SETextHzAlignment
        Get
            Return _HAlignMass
        End Get
        Set(ByVal value As SETextHzAlignment)
            _HAlignMass = value
        End Set
    End Property

    Private _HAlignAbmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter
    <Category(CAT_COL)> _
    <DisplayName("ColAlign2")> _
    <Description("Col alignment Tolerances")> _
    Public Property HAlignAbmass() As SETextHzAlignment
        Get
            Return _HAlignAbmass
        End Get
        Set(ByVal value As SETextHzAlignment)
            _HAlignAbmass = value
        End Set
    End Property

    Private _HAlignHoechstmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter
    <Category(CAT_COL)> _
    <DisplayName("ColAlign3")> _
    <Description("Col alignment upper limit")> _
    Public Property HAlignHoechstmass() As SETextHzAlignment
        Get
            Return _HAlignHoechstmass
        End Get
        Set(ByVal value As SETextHzAlignment)
            _HAlignHoechstmass = value
        End Set
    End Property

    Private _HAlignMindestmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter
    <Category(CAT_COL)> _
    <DisplayName("ColAlign4")> _
    <Description("Col alignment lower limit")> _
    Public Property HAlignMindestmass() As SETextHzAlignment
        Get
            Return _HAlignMindestmass
        End Get
        Set(ByVal value As SETextHzAlignment)
            _HAlignMindestmass = value
        End Set
    End Property

    Private _HAlignGrenzmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter
    <Category(CAT_COL)> _
    <DisplayName("ColAlign5")> _
    <Description("Col alignment limits")> _
    Public Property HAlignGrenzmass() As SETextHzAlignment
        Get
            Return _HAlignGrenzmass
        End Get
        Set(ByVal value As SETextHzAlignment)
            _HAlignGrenzmass = value
        End Set
    End Property
#End Region

#Region " Values "
    ''' <summary>
    ''' Defaults to TolerancesAndClasses, the member with value 1.
    ''' </summary>
    Private _Filter As DimFilterConstants = DimFilterConstants.TolerancesAndClasses
    <Category(CAT_VAL)> _
    <DisplayName("Filter")> _
    <Description("Filter Dimensions")> _
    Public Property Filter() As DimFilterConstants
        Get
            Return _Filter
        End Get
        Set(ByVal value As DimFilterConstants)
            _Filter = value
        End Set
    End Property

    Private _UseSEValueDisplay As Boolean = True
    <Category(CAT_VAL)> _
    <DisplayName("UseDimDiplayValue")> _
    <Description("value like displayed on sheet")> _
    Public Property UseSEValueDisplay() As Boolean
        Get
            Return _UseSEValueDisplay
        End Get
        Set(ByVal value As Boolean)
            _UseSEValueDisplay = value
        End Set
    End Property

    ''' <summary>
    ''' Each rounding setting is a decimal count the setter stores as given; for example, 2 here and
    ''' 3 for tolerances and limits.
    ''' </summary>
    Private _RundenMass As Integer = 2 ' 0,00
    <Category(CAT_VAL)> _
    <DisplayName("RoundValue")> _
    <Description("Round value to n decimals")> _
    Public Property RundenMass() As Integer
        Get
            Return _RundenMass
        End Get
        Set(ByVal value As Integer)
            _RundenMass = value
        End Set
    End Property

    Private _RundenToleranz As Integer = 3 ' 0,000
    <Category(CAT_VAL)> _
    <DisplayName("RoundTolerance")> _
    <Description("Round tolerances to n decimals")> _
    Public Property RundenToleranz() As Integer
        Get
            Return _RundenToleranz
        End Get
        Set(ByVal value As Integer)
            _RundenToleranz = value
        End Set
    End Property

    Private _RundenGrenze As Integer = 3 ' 0,000
    <Category(CAT_VAL)> _
    <DisplayName("RoundLimit")> _
    <Description("Round limits to n decimals")> _
    Public Property RundenGrenze() As Integer
        Get
            Return _RundenGrenze
        End Get
        Set(ByVal value As Integer)
            _RundenGrenze = value
        End Set
    End Property

    ''' <summary>
    ''' Primary language for tables
    ''' </summary>
    ''' <remarks></remarks>
    Private _PrimaryLanguage As String = "DE"
    <Category(CAT_VAL)> _
    <DisplayName("PrimaryLanguage")> _
    <Description("Primary language")> _
    Public Property PrimaryLanguage() As String
        Get
            Return _PrimaryLanguage
        End Get
        Set(ByVal value As String)
            _PrimaryLanguage = value
        End Set
    End Property

    ''' <summary>
    ''' Generate tables in multiple languages
    ''' </summary>
    ''' <remarks></remarks>
    Private _DoMultiLanguage As Boolean = False
    <Category(CAT_VAL)> _
    <DisplayName("DoMultiLanguage")> _
    <Description("Generate tables in multiple languages (use Groups if True, use Layers if False (old behavior)")> _
    Public Property DoMultiLanguage() As Boolean
        Get
            Return _DoMultiLanguage
        End Get
        Set(ByVal value As Boolean)
            _DoMultiLanguage = value
        End Set
    End Property
    ''' <summary>
    ''' Comma separated Secondary Languages for tables
    ''' </summary>
    ''' <remarks></remarks>
    Private _SecondaryLanguages As String = "EN,FR"
    ''' <summary>
    ''' Separated by commas, whereas the layer and group name lists use ';', so code parsing these
    ''' strings must use different separators.
    ''' </summary>
    <Category(CAT_VAL)> _
    <DisplayName("SecondaryLanguages")> _
    <Description("Comma separated list of desired languages, layer must exist")> _
    Public Property SecondaryLanguages() As String
        Get
            Return _SecondaryLanguages
        End Get
        Set(ByVal value As String)
            _SecondaryLanguages = value
        End Set
    End Property


    ''' <summary>
    ''' Upgrades do not copy any of the language settings, so an upgraded object keeps these
    ''' initializer values.
    ''' </summary>
    Private _SecondLanguageRow As String = String.Empty ' secondary language row, empty to disable
    <Category(CAT_VAL)> _
    <DisplayName("SecondLanguage")> _
    <Description("Second language row")> _
    Public Property SecondLanguageRow() As String
        Get
            Return _SecondLanguageRow
        End Get
        Set(ByVal value As String)
            _SecondLanguageRow = value
        End Set
    End Property
    Private _SecondLanguageScale As Double = 0.7
    <Category(CAT_VAL)> _
    <DisplayName("SecondLanguageScale")> _
    <Description("Second language scale")> _
    Public Property SecondLanguageScale() As Double
        Get
            Return _SecondLanguageScale
        End Get
        Set(ByVal value As Double)
            _SecondLanguageScale = value
        End Set
    End Property


#End Region

#Region " Cell "
    ''' <summary>
    ''' An upgrade fills this from the old format's LineHeight property, not from a CellHeight
    ''' property.
    ''' </summary>
    Private _CellHeight As Double = 0.00573 ' muss 5,55893097 schwarz und 0,8 weiß betragen.
    <Category(CAT_CELLS)> _
    <DisplayName("CellHeight")> _
    <Description("Cell height")> _
    Public Property CellHeight() As Double
        Get
            Return _CellHeight
        End Get
        Set(ByVal value As Double)
            _CellHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the grid by Browsable(False) but still serialized, because it is public
    ''' read/write; upgrades leave it at 0.0.
    ''' </summary>
    Private _RandOffset As Double = 0.0
    <Browsable(False)> _
    <Description("Text Padding")> _
    Public Property RandOffset() As Double
        Get
            Return _RandOffset
        End Get
        Set(ByVal value As Double)
            _RandOffset = value
        End Set
    End Property

    Private _LineWidth As Double = 0.00025  ' muss value sein damit 5,55893097 schwarz und 0,8 weiß da stehen
    <Category(CAT_CELLS)> _
    <DisplayName("LineWidth")> _
    <Description("Line width (m)")> _
    Public Property LineWidth() As Double
        Get
            Return _LineWidth
        End Get
        Set(ByVal value As Double)
            _LineWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text with no check against a colour list.
    ''' </summary>
    Private _LineColor As String = "BLACK"
    <Category(CAT_CELLS)> _
    <DisplayName("LineColor")> _
    <Description("line color")> _
    Public Property LineColor() As String
        Get
            Return _LineColor
        End Get
        Set(ByVal value As String)
            _LineColor = value
        End Set
    End Property


    Private _SortAscending As Boolean = True
    <Category(CAT_CELLS)> _
    <DisplayName("SortDirectionAscending")> _
    <Description("sort direction")> _
    Public Property SortAscending() As Boolean
        Get
            Return _SortAscending
        End Get
        Set(ByVal value As Boolean)
            _SortAscending = value
        End Set
    End Property

#End Region


#Region " Text "

    ''' <summary>
    ''' Schriftart =  "Solid Edge ISO"
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private _Schriftart As String = "Solid Edge ISO"
    ''' <summary>
    ''' Upgrades copy the three text settings directly from the old object.
    ''' </summary>
    <Category(CAT_TEXT)> _
    <DisplayName("Schriftart")> _
    <Description("font type")> _
    Public Property Schriftart() As String
        Get
            Return _Schriftart
        End Get
        Set(ByVal value As String)
            _Schriftart = value
        End Set
    End Property

    Private _Schriftgrad As Double = 0.0035
    <Category(CAT_TEXT)> _
    <DisplayName("Schriftgrad")> _
    <Description("font size")> _
    Public Property Schriftgrad() As Double
        Get
            Return _Schriftgrad
        End Get
        Set(ByVal value As Double)
            _Schriftgrad = value
        End Set
    End Property

    Private _Schriftfarbe As String = "BLACK"
    <Category(CAT_TEXT)> _
    <DisplayName("Schriftfarbe")> _
    <Description("line color")> _
    Public Property Schriftfarbe() As String
        Get
            Return _Schriftfarbe
        End Get
        Set(ByVal value As String)
            _Schriftfarbe = value
        End Set
    End Property

#End Region

#Region " Upgrade "

    ''' <summary>
    ''' Copies the old object's settings onto Me property by property. The table layer and group
    ''' names, AllowTableMove, RandOffset and all language settings are not copied, so they keep
    ''' this instance's current values. The enum values are converted with CType, which maps by
    ''' number, not member name, so the old and new enum numbering must match.
    ''' </summary>
    Friend Sub UpgradeFromPreviousVersion(ByVal OldPrefs As TolTablePreferences0)
        With OldPrefs
            Me.SelectPos = CType(.SelectPos, TablePosition)
            Me.AutoAlign = .AutoAlign
            Me.BottomL = .BottomL
            Me.LeftB = .LeftB
            Me.LeftT = .LeftT
            Me.TopL = .TopL
            Me.TopR = .TopR
            Me.RightT = .RightT
            Me.RightB = .RightB
            Me.BottomR = .BottomR
            Me.ColumnHeaderAtTop = .ColumnHeaderAtTop
            Me.TabellenForm = CType(.TabellenForm, TableForm)
            Me.BreiteMass = .BreiteMass
            Me.BreiteAbmass = .BreiteAbmass
            Me.BreiteHoechstmass = .BreiteHoechstmass
            Me.BreiteMindestmass = .BreiteMindestmass
            Me.BreiteGrenzmass = .BreiteGrenzmass
            Me.HAlignMass = CType(.HAlignMass, SETextHzAlignment)
            Me.HAlignAbmass = CType(.HAlignAbmass, SETextHzAlignment)
            Me.HAlignHoechstmass = CType(.HAlignHoechstmass, SETextHzAlignment)
            Me.HAlignMindestmass = CType(.HAlignMindestmass, SETextHzAlignment)
            Me.HAlignGrenzmass = CType(.HAlignGrenzmass, SETextHzAlignment)
            Me.Filter = CType(.Filter, DimFilterConstants)
            Me.UseSEValueDisplay = .UseSEValueDisplay
            Me.RundenMass = .RundenMass
            Me.RundenToleranz = .RundenToleranz
            Me.RundenGrenze = .RundenGrenze
            ' The old object's LineHeight becomes CellHeight.
            Me.CellHeight = .LineHeight
            Me.LineWidth = .LineWidth
            Me.LineColor = .LineColor
            Me.SortAscending = .SortAscending
            Me.Schriftart = .Schriftart
            Me.Schriftgrad = .Schriftgrad
            Me.Schriftfarbe = .Schriftfarbe

            'here we changed a rule we can not copy, by problems with next preferences version
            Me.FilePrefsVersion = ToolPrefsVersion
        End With

    End Sub

#End Region


    ''' <summary>
    ''' Convenience overload that saves this instance through the shared SavePasTabAttributes.
    ''' </summary>
    Friend Sub SavePasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet)
        SavePasTabAttributes(DftSheet, Me)
    End Sub


    ''' <summary>
    ''' Every field is a value type, an enum or an immutable String, so the memberwise copy can be
    ''' changed without affecting the original.
    ''' </summary>
    Friend Function ShallowCopy() As TolTablePreferences
        Return CType(Me.MemberwiseClone(), TolTablePreferences)
    End Function


    ''' <summary>
    ''' Serializes Me to XML text, with the root element TolTableProperties1. On any exception it
    ''' shows the message in a MessageBox and returns Nothing, and SavePasTabAttributes passes that
    ''' Nothing straight on.
    ''' </summary>
    Private Function ToXmlString() As String

        Try
            ' Serialize
            Dim mySerializer As New XmlSerializer(GetType(TolTablePreferences))

            Dim MyWriter As New System.IO.StringWriter
            mySerializer.Serialize(MyWriter, Me)

            ' ToString still works after Close, because the text stays in the writer's
            ' StringBuilder.
            MyWriter.Close()

            Return MyWriter.ToString


        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error xml serializer")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing when the sheet's attribute list reports no attributes or when neither format
    ''' parses. Otherwise it returns the current-format object as stored, or a new object upgraded
    ''' from the old format.
    ''' </summary>
    Friend Shared Function ReadPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet) As TolTablePreferences

        Dim SEAtt As New VALRETIA.SolidEdge.Model.SEAttributes
        Dim MyTabProp As TolTablePreferences = Nothing

        SEAtt.AttributeListName = ATTR_LIST_NAME
        ' A count above zero does not guarantee that ATTR_NAME_TOL_TAB is present;
        ' HasPasTabAttributes checks both conditions.
        If SEAtt.AttributesCount(DftSheet) > 0 Then
            Dim SerialString As String = SEAtt.GetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
            'Jetzt xml laden und Object herstellen
            Try
                ' Any exception from the current-format parse, such as a root element other than
                ' TolTableProperties1, is caught and treated as "try the old format".
                Return FromXmlString(SerialString)
            Catch ex As Exception

                Try
                    ' The upgrade starts from a fresh instance, so the fields
                    ' UpgradeFromPreviousVersion skips keep their initializer defaults.
                    Dim OldPrefs As TolTablePreferences0 = TolTablePreferences0.FromXmlString(SerialString)

                    MyTabProp = New TolTablePreferences()
                    MyTabProp.UpgradeFromPreviousVersion(OldPrefs)
                    Return MyTabProp
                Catch
                    ' Both formats failed; the caller gets Nothing, with no message.
                    Return Nothing
                End Try
            End Try
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Overwrites the sheet's stored XML with the serialized form of NewTabPreferences; a Nothing
    ''' sheet returns without doing anything.
    ''' </summary>
    Public Shared Sub SavePasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet, NewTabPreferences As TolTablePreferences)

        Dim SEAtt As New VALRETIA.SolidEdge.Model.SEAttributes

        If DftSheet Is Nothing Then Exit Sub
        SEAtt.AttributeListName = ATTR_LIST_NAME

        'Jetzt alles serialisieren wir wollen weg von ImMailbox
        SEAtt.SetAttributeByName(DftSheet, ATTR_NAME_TOL_TAB, NewTabPreferences.ToXmlString)
    End Sub

    ''' <summary>
    ''' Parses XML written by ToXmlString. An empty string yields a new instance with all defaults
    ''' instead of a parse. Malformed XML, or XML with a different root, throws from Deserialize,
    ''' and ReadPasTabAttributes relies on that exception to switch formats.
    ''' </summary>
    Friend Shared Function FromXmlString(ByVal serialString As String) As TolTablePreferences
        Dim mySerializer As New XmlSerializer(GetType(TolTablePreferences))

        Dim Prefs As TolTablePreferences = Nothing
        If serialString = "" Then
            Prefs = New TolTablePreferences
        Else
            ' wir noch deserialisieren
            Using MyReader As New IO.StringReader(serialString)
                Prefs = CType(mySerializer.Deserialize(MyReader), TolTablePreferences)
            End Using
        End If

        Return Prefs
    End Function


    ''' <summary>
    ''' Deletes only the tolerance-table attribute from the list; a Nothing sheet returns without
    ''' doing anything.
    ''' </summary>
    Public Shared Sub ClearPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet)
        Dim SEAtt As New VALRETIA.SolidEdge.Model.SEAttributes
        If DftSheet Is Nothing Then Exit Sub

        SEAtt.AttributeListName = ATTR_LIST_NAME
        SEAtt.DeleteAttributeByName(DftSheet, ATTR_NAME_TOL_TAB)
    End Sub
    ''' <summary>
    ''' True only when the attribute list has entries and contains ATTR_NAME_TOL_TAB. It does not
    ''' check whether the stored text parses, so ReadPasTabAttributes can still return Nothing
    ''' afterwards.
    ''' </summary>
    Public Shared Function HasPasTabAttributes(ByRef DftSheet As SolidEdgeDraft_VALRETIA.Sheet) As Boolean
        Dim SEAtt As New VALRETIA.SolidEdge.Model.SEAttributes

        Dim nIndex As Integer

        SEAtt.AttributeListName = ATTR_LIST_NAME
        ' AndAlso skips IsAttributePresent when the count is zero. nIndex receives the found
        ' position, but this method ignores it.
        If SEAtt.AttributesCount(DftSheet) > 0 AndAlso SEAtt.IsAttributePresent(DftSheet, ATTR_NAME_TOL_TAB, nIndex) Then

            Return True
        End If

        Return False
    End Function


End Class
