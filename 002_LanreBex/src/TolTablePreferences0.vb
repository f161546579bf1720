' Holds the settings for a tolerance table, stored as XML under the root element
' TolTableProperties and read back through FromXmlString. Most settings shown in the property grid
' (category ClsTab) have a hidden twin whose name ends in WPF. The twins have no initial values,
' so they start at the type's default until other code copies values into them. The hidden lists
' hold choice lists and sample rows, not chosen settings. The initializers mean every new or
' deserialized instance starts from the defaults, and only the elements present in the XML
' overwrite them.
Imports System.IO
Imports System.ComponentModel
Imports System.Xml.Serialization

''' <summary>
''' Input passed to FromXmlString must use TolTableProperties as its root element name, not the
''' class name, or deserialization fails.
''' </summary>
<XmlRoot("TolTableProperties")>
Public Class TolTablePreferences0

  Private Const ATTR_LIST_NAME As String = "PBUSETools"
  Private Const ATTR_NAME_TOL_TAB As String = "TolTableAttr"

  ''' <summary>
  ''' Undefined (0) is what SelectPosWPF holds before it is set, because that property has no
  ''' initializer, while SelectPos starts at TopLeft.
  ''' </summary>
  Public Enum TablePosition
    Undefined = 0
    BottomLeft = 1
    TopLeft = 2
    TopRight = 3
    BottomRight = 4
  End Enum

  Public Enum DimFilterConstants
    TolerancesAndClasses = 1
    OnlyClasses = 2
    OnlyTolerances = 3
  End Enum

  ''' <summary>
  ''' XmlSerializer writes enum values by member name, not by number, so renaming a member in this
  ''' or any other enum here stops older saved XML from loading.
  ''' </summary>
  Public Enum SETextHzAlignment
    TextHzAlignLeft = 0
    TextHzAlignCenter = 1
    TextHzAlignRight = 2
    TextHzAlignIndent = 3
    TextHzAlignJustify = 16
  End Enum

  Public Enum TableColumns
    fitSize = 0
    tolerance = 1
    limit = 2
    max = 3
    min = 4
  End Enum

  ''' <summary>
  ''' Because of Flags, TolerancesLimits (3) equals Tolerances Or Limits, and UpperLower (5) equals
  ''' ToleranceUpperLower Or Tolerances. So HasFlag(Tolerances) is true for 1, 3 and 5.
  ''' </summary>
  <Flags()>
  Public Enum TableForm
    Tolerances = 1
    Limits = 2
    TolerancesLimits = 3
    ToleranceUpperLower = 4
    UpperLower = 5
  End Enum

  ''' <summary>
  ''' These lists are hidden from the grid but, being public read/write properties, are still
  ''' written to and read from the XML along with the settings.
  ''' </summary>
  <Browsable(False)>
  Public Property TextHeadersSecLang As List(Of String) = New List(Of String)
  <Browsable(False)>
  Public Property LangList As List(Of String) = New List(Of String)
  <Browsable(False)>
  Public Property Decimals As List(Of KeyValuePair(Of Integer, String)) =
    New List(Of KeyValuePair(Of Integer, String))
  <Browsable(False), DisplayName("LineWidthList")>
  Public Property LineWidthList As List(Of KeyValuePair(Of String, Double)) =
    New List(Of KeyValuePair(Of String, Double))
  <Browsable(False)>
  Public Property FontList As List(Of String) = New List(Of String)
  ''' <summary>
  ''' Both of these lists are keyed by the enums of TolTablePreferences, not by the nested enums of
  ''' this class.
  ''' </summary>
  <Browsable(False)>
  Public Property AlignmentList As List(Of KeyValuePair(Of TolTablePreferences.SETextHzAlignment, String)) =
    New List(Of KeyValuePair(Of TolTablePreferences.SETextHzAlignment, String))
  <Browsable(False)>
  Public Property TableColumnsList As List(Of KeyValuePair(Of TolTablePreferences.TableForm, String)) =
    New List(Of KeyValuePair(Of TolTablePreferences.TableForm, String))
  <Browsable(False)>
  Public Property SampleDataArray As List(Of List(Of String)) = New List(Of List(Of String))
  <Browsable(False)>
  Public Property SheetInfoWPF As String

  ''' <summary>
  ''' Friend limits callers to this assembly. The serializer is built for TolTablePreferences0 on
  ''' every call, even when the input is empty and it goes unused.
  ''' </summary>
  Friend Shared Function FromXmlString(serialString As String) As TolTablePreferences0
    Dim serializer As XmlSerializer
    Dim Prefs As TolTablePreferences0
    Dim theReader As StringReader

    serializer = New XmlSerializer(GetType(TolTablePreferences0))
    ' In VB, comparing Nothing with "" using = gives True, so a null string also returns a fresh
    ' instance with all defaults.
    If serialString = "" Then
      Prefs = New TolTablePreferences0
    Else
      theReader = New StringReader(serialString)
      ' Malformed XML or a wrong root element makes Deserialize throw InvalidOperationException,
      ' which reaches the caller unhandled.
      Prefs = CType(serializer.Deserialize(theReader), TolTablePreferences0)
      theReader.Close()
    End If
    Return Prefs
  End Function

  '---------- for automatic filling --------------------------
  <DisplayName("SelectPos"), Description("Key Point"), Category("ClsTab")>
  Public Property SelectPos As TablePosition = TablePosition.TopLeft

  ''' <summary>
  ''' According to the descriptions, each corner has a y and an x distance: BottomL/LeftB for bottom
  ''' left, LeftT/TopL for top left, TopR/RightT for top right, and RightB/BottomR for bottom right.
  ''' Each defaults to 0.005.
  ''' </summary>
  <DisplayName("BottomL"), Description("Distance to bottom/left y"), Category("ClsTab")>
  Public Property BottomL As Double = 0.005

  <DisplayName("LeftB"), Description("Distance to bottom/left x"), Category("ClsTab")>
  Public Property LeftB As Double = 0.005

  <DisplayName("LeftT"), Description("Distance to top/left x"), Category("ClsTab")>
  Public Property LeftT As Double = 0.005

  <DisplayName("TopL"), Description("Distance to top/left y"), Category("ClsTab")>
  Public Property TopL As Double = 0.005

  <DisplayName("TopR"), Description("Distance to top/right y"), Category("ClsTab")>
  Public Property TopR As Double = 0.005

  <DisplayName("RightT"), Description("Distance to top/right x"), Category("ClsTab")>
  Public Property RightT As Double = 0.005

  <DisplayName("RightB"), Description("Distance to bottom/right x"), Category("ClsTab")>
  Public Property RightB As Double = 0.005

  <DisplayName("BottomR"), Description("Distance to bottom/right y"), Category("ClsTab")>
  Public Property BottomR As Double = 0.005

  <DisplayName("AutoAlign"), Description("Auto alignment"), Category("ClsTab")>
  Public Property AutoAlign As Boolean = True

  ''' <summary>
  ''' Each WPF twin below mirrors the grid property of the same base name. Nothing in this class
  ''' copies values between the two, so they can differ.
  ''' </summary>
  <Browsable(False)>
  Public Property SelectPosWPF As TablePosition
  <Browsable(False)>
  Public Property BottomLWPF As Double
  <Browsable(False)>
  Public Property LeftBWPF As Double
  <Browsable(False)>
  Public Property LeftTWPF As Double
  <Browsable(False)>
  Public Property TopLWPF As Double
  <Browsable(False)>
  Public Property TopRWPF As Double
  <Browsable(False)>
  Public Property RightTWPF As Double
  <Browsable(False)>
  Public Property RightBWPF As Double
  <Browsable(False)>
  Public Property BottomRWPF As Double
  ''' <summary>
  ''' AutoAlignWPF and NoAutoAlignWPF are separate booleans, and this class does not keep them
  ''' opposite, so code that sets one must set the other.
  ''' </summary>
  <Browsable(False)>
  Public Property AutoAlignWPF As Boolean
  <Browsable(False)>
  Public Property NoAutoAlignWPF As Boolean
  '--------------------------------------------------

  <DisplayName("ColumnHeaderAtTop"), Description("Column header at top or bottom"), Category("ClsTab")>
  Public Property ColumnHeaderAtTop As Boolean = True

  ''' <summary>
  ''' The default Tolerances (1) sets only the lowest flag bit, as the TableForm values above show.
  ''' </summary>
  <DisplayName("Form"), Description("Table form, what columns are shown"), Category("ClsTab")>
  Public Property TabellenForm As TableForm = TableForm.Tolerances

  ''' <summary>
  ''' The five widths line up with ColWidth1 to ColWidth5: dimension, tolerances, upper limit, lower
  ''' limit and limits. The HAlign properties follow the same order.
  ''' </summary>
  <DisplayName("ColWidth1"), Description("Col width Dimension"), Category("ClsTab")>
  Public Property BreiteMass As Double = 0.01

  <DisplayName("ColWidth2"), Description("Col width Tolerances"), Category("ClsTab")>
  Public Property BreiteAbmass As Double = 0.01

  <DisplayName("ColWidth3"), Description("Col width upper limit"), Category("ClsTab")>
  Public Property BreiteHoechstmass As Double = 0.01

  <DisplayName("ColWidth4"), Description("Col width lower limit"), Category("ClsTab")>
  Public Property BreiteMindestmass As Double = 0.01

  <DisplayName("ColWidth5"), Description("Col width limits"), Category("ClsTab")>
  Public Property BreiteGrenzmass As Double = 0.01

  <DisplayName("ColAlign1"), Description("Col alignment Dimension"), Category("ClsTab")>
  Public Property HAlignMass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter

  <DisplayName("ColAlign2"), Description("Col alignment Tolerances"), Category("ClsTab")>
  Public Property HAlignAbmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter

  <DisplayName("ColAlign3"), Description("Col alignment upper limit"), Category("ClsTab")>
  Public Property HAlignHoechstmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter

  <DisplayName("ColAlign4"), Description("Col alignment lower limit"), Category("ClsTab")>
  Public Property HAlignMindestmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter

  <DisplayName("ColAlign5"), Description("Col alignment limits"), Category("ClsTab")>
  Public Property HAlignGrenzmass As SETextHzAlignment = SETextHzAlignment.TextHzAlignCenter

  ''' <summary>
  ''' ColumnCount has no initializer, so it is 0 until something sets it.
  ''' </summary>
  <Browsable(False)>
  Public Property ColumnCount As Integer

  ''' <summary>
  ''' The header position is kept as two independent booleans here, unlike the single
  ''' ColumnHeaderAtTop flag above, and nothing keeps them opposite.
  ''' </summary>
  <Browsable(False)>
  Public Property ColumnHeaderAtTopWPF As Boolean
  <Browsable(False)>
  Public Property ColumnHeaderAtBottomWPF As Boolean
  <Browsable(False)>
  Public Property TabellenFormWPF As TableForm
  <Browsable(False)>
  Public Property BreiteMassWPF As Double
  <Browsable(False)>
  Public Property BreiteAbmassWPF As Double
  <Browsable(False)>
  Public Property BreiteHoechstmassWPF As Double
  <Browsable(False)>
  Public Property BreiteMindestmassWPF As Double
  <Browsable(False)>
  Public Property BreiteGrenzmassWPF As Double
  <Browsable(False)>
  Public Property HAlignMassWPF As SETextHzAlignment
  <Browsable(False)>
  Public Property HAlignAbmassWPF As SETextHzAlignment
  <Browsable(False)>
  Public Property HAlignHoechstmassWPF As SETextHzAlignment
  <Browsable(False)>
  Public Property HAlignMindestmassWPF As SETextHzAlignment
  <Browsable(False)>
  Public Property HAlignGrenzmassWPF As SETextHzAlignment

  ''' <summary>
  ''' DimFilterConstants starts at 1 and has no member for 0.
  ''' </summary>
  <Category("ClsTab"), Description("Filter Dimensions"), DisplayName("Filter")>
  Public Property Filter As DimFilterConstants = DimFilterConstants.TolerancesAndClasses

  <Description("value like displayed on sheet"), Category("ClsTab"), DisplayName("UseDimDiplayValue")>
  Public Property UseSEValueDisplay As Boolean = True

  ''' <summary>
  ''' The rounding counts are numbers of decimals. With RundenMass 2, a value of 12.3456 would show
  ''' as 12.35, and with 3 for tolerances, 0.01234 would show as 0.012.
  ''' </summary>
  <DisplayName("RoundValue"), Description("Round value to n decimals"), Category("ClsTab")>
  Public Property RundenMass As Integer = 2

  <Description("Round tolerances to n decimals"), Category("ClsTab"), DisplayName("RoundTolerance")>
  Public Property RundenToleranz As Integer = 3

  <Description("Round limits to n decimals"), Category("ClsTab"), DisplayName("RoundLimit")>
  Public Property RundenGrenze As Integer = 3

  ''' <summary>
  ''' FilterWPF and TabellenFormWPF default to 0, which matches none of the named members of their
  ''' enums until they are assigned.
  ''' </summary>
  <Browsable(False)>
  Public Property FilterWPF As DimFilterConstants
  <Browsable(False)>
  Public Property UseSEValueDisplayWPF As Boolean
  <Browsable(False)>
  Public Property RundenMassWPF As Integer
  <Browsable(False)>
  Public Property RundenToleranzWPF As Integer
  <Browsable(False)>
  Public Property RundenGrenzeWPF As Integer
  <Browsable(False)>
  Public Property SecondLanguageWPF As String

  <Description("Cell height"), Category("ClsTab"), DisplayName("Height")>
  Public Property LineHeight As Double = 0.00573
  ''' <summary>
  ''' Its description gives the unit as meters, so the default 0.00025 is 0.25 mm.
  ''' </summary>
  <DisplayName("LineWidth"), Description("Line width (m)"), Category("ClsTab")>
  Public Property LineWidth As Double = 0.00025

  <Description("line color"), Category("ClsTab"), DisplayName("LineColor")>
  Public Property LineColor As String = "BLACK"

  <Description("sort direction"), Category("ClsTab"), DisplayName("SortDirection")>
  Public Property SortAscending As Boolean = True
  <Browsable(False)>
  Public Property LineHeightWPF As Double
  <Browsable(False), DisplayName("LineWidthWPF")>
  Public Property LineWidthWPF As Double
  <DisplayName("SortAscendingWPF"), Browsable(False)>
  Public Property SortAscendingWPF As Boolean

  ''' <summary>
  ''' The font name, size and color are plain values here. Nothing in this class checks them against
  ''' FontList or any other list.
  ''' </summary>
  <Description("font type"), DisplayName("Schriftart"), Category("ClsTab")>
  Public Property Schriftart As String = "Solid Edge ISO"

  <Description("font size"), DisplayName("Schriftgrad"), Category("ClsTab")>
  Public Property Schriftgrad As Double = 0.0035

  <Description("line color"), DisplayName("Schriftfarbe"), Category("ClsTab")>
  Public Property Schriftfarbe As String = "BLACK"

  ''' <summary>
  ''' Like the other twins, these start as Nothing or 0 and are serialized with those values unless
  ''' assigned.
  ''' </summary>
  <Browsable(False)>
  Public Property SchriftartWPF As String
  <Browsable(False)>
  Public Property SchriftgradWPF As Double
  <Browsable(False)>
  Public Property SchriftfarbeWPF As String

End Class
