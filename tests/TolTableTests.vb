Imports System.IO
Imports System.Xml.Linq
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports LanreBex

''' <summary>
''' xUnit creates a new instance of the class for each test, so every test gets its own folder and
''' application through the field initializers.
''' </summary>
Public Class TolTableTests

    ''' <summary>A fit class, a tolerance, none, and a symmetric tolerance; values in metres.</summary>
    Private Const DIMENSIONS As String =
        "<Dimension name='D1' value='0.05' text='Ø50' fitClass='H7' upperTolerance='0.000025' lowerTolerance='0'/>" &
        "<Dimension name='D2' value='0.03' upperTolerance='0.0001' lowerTolerance='-0.0002'/>" &
        "<Dimension name='D3' value='0.12'/>" &
        "<Dimension name='D4' value='0.0125' text='12.5' upperTolerance='0.00005' lowerTolerance='-0.00005'/>"

    Private ReadOnly _Folder As String = NewFolder()
    Private ReadOnly _App As New Application()
    ''' <summary>
    ''' _Tool stays Nothing until RunCommand first needs it. This lets a test write files into
    ''' _Folder before the tool starts, as the ClsTab.xml test does.
    ''' </summary>
    Private _Tool As VALRETIATool

    ''' <summary>Settings saved on a sheet: "Name=value;.." over the defaults.</summary>
    Private Shared Function SettingsOnSheet(settings As String) As String
        ' Each "Name=value" piece becomes a child element of TolTableProperties1. Empty pieces are
        ' dropped, so "" gives an element with no children and the tool's defaults apply.
        Dim xml As New XElement("TolTableProperties1",
            settings.Split(";"c).Where(Function(s) s <> "").Select(Function(s) New XElement(s.Split("="c)(0), s.Split("="c)(1))))
        ' The settings XML is wrapped in CDATA so that it becomes the text value of the attribute
        ' instead of nested markup.
        Return "<AttributeSet name='PBUSETools'><Attribute name='TolTableAttr'><![CDATA[" & xml.ToString() & "]]></Attribute></AttributeSet>"
    End Function

    Private Sub RunCommand(doc As DraftDocument, command As Short)
        ' Starts the tool only on the first command of a test, then reuses it for later commands
        ' on the same application.
        If _Tool Is Nothing Then _Tool = StartLanreBex(_App, _Folder)
        Dim docObject As Object = doc
        _Tool.StartCommand(command, docObject)
    End Sub

    ''' <summary>Draws the table with command 0 on a sheet with the dimensions and these settings.</summary>
    Private Function DrawTable(settings As String) As Sheet
        ' The dimensions and the settings attribute are placed on the same working sheet, which is
        ' the active sheet the command works on.
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS & SettingsOnSheet(settings))
        RunCommand(doc, 0)
        Return doc.ActiveSheet
    End Function

    Private Shared Function Texts(sheet As Sheet) As String
        ' Joins the text boxes in sheet order with "|". The assertions rely on this order: the
        ' header cells come first, then each row's cells from left to right.
        Return String.Join("|", sheet.TextBoxes.Cast(Of TextBox)().Select(Function(t) t.Text))
    End Function

    Private Shared Sub Area(sheet As Sheet, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double)
        ' Reads the range of the ToleranceTable group into the ByRef values. Per the assertions,
        ' x1 and y1 are the lower-left corner and x2 and y2 the upper-right.
        sheet.Groups.Item("ToleranceTable").Range(x1, y1, x2, y2)
    End Sub

    <Fact>
    Public Sub Command0DrawsTheTolerancedDimensionsSortedAtTheTopLeftCornerAndSavesTheSettings()
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS)
        RunCommand(doc, 0)

        Dim sheet As Sheet = doc.ActiveSheet
        ' D3 has no tolerance, so it is left out. The remaining rows sort ascending by value:
        ' 12.5, 30, then 50.
        Assert.Equal("Passmaß|Abmaße|12.5|+0.050 / -0.050|30|+0.100 / -0.200|Ø50 H7|+0.025 / 0", Texts(sheet))
        Dim x1, y1, x2, y2 As Double
        Area(sheet, x1, y1, x2, y2)
        ' With the default top-left corner the table starts 0.005 from the left edge and ends
        ' 0.005 below the top, since 0.297 − 0.005 = 0.292. Its height is four rows of 0.00573:
        ' the header plus three dimensions.
        Assert.Equal(0.005, x1, 9)
        Assert.Equal(0.292, y2, 9)
        Assert.Equal(0.048, x2 - x1, 9)
        Assert.Equal(4 * 0.00573, y2 - y1, 9)
        ' Every line of the table is expected on the layer Passmaß.
        Assert.All(sheet.Lines2d.Cast(Of Line2d)(), Sub(l) Assert.Equal("Passmaß", l.Layer))
        Assert.Equal("TolTableProperties1", SavedSettings(sheet).Name.LocalName)
    End Sub

    <Fact>
    Public Sub ASecondRunReplacesTheTableWhereItStandsAndDeletesOldNamesAndLayers()
        ' A table in the old form: layer Passmass, an "alt" text box on it, and the group
        ' Passmass-Tabelle, whose lines span x 0.1 to 0.2 and y 0.1 to 0.15.
        Dim oldTable As String = "<Layer name='Passmass'/><TextBox x='0.2' y='0.2' layer='Passmass'>alt</TextBox>" &
            "<Group name='Passmass-Tabelle'><Line2d x1='0.1' y1='0.15' x2='0.2' y2='0.15'/><Line2d x1='0.1' y1='0.1' x2='0.2' y2='0.1'/></Group>"
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS & SettingsOnSheet("SelectPos=BottomRight") & oldTable)

        ' The second run must replace the table, not add a second one. Eight text boxes are left,
        ' two header cells plus three rows of two, so the "alt" box is gone as well. With
        ' BottomRight, the new table keeps the old group's right edge at 0.2 and bottom edge at
        ' 0.1.
        RunCommand(doc, 0)
        RunCommand(doc, 0)

        Dim sheet As Sheet = doc.ActiveSheet
        Assert.Null(sheet.Groups.Item("Passmass-Tabelle"))
        Assert.Null(sheet.Layers.Item("Passmass"))
        Assert.Equal(8, sheet.TextBoxes.Cast(Of TextBox)().Count())
        Dim x1, y1, x2, y2 As Double
        Area(sheet, x1, y1, x2, y2)
        Assert.Equal(0.2, x2, 9)
        Assert.Equal(0.1, y1, 9)
    End Sub

    <Fact>
    Public Sub Command1OKDrawsWithTheDialogsSettingsAtTheirNewCornerAndSavesThem()
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS)
        ' The callback changes the TolTablePreferences object shown in the dialog's property grid
        ' before clicking OK. The drawn table and the saved settings must then reflect those
        ' changes.
        AnswerDialog(Sub(f)
                         Dim dialog As frmMain = CType(f, frmMain)
                         Dim prefs As TolTablePreferences = CType(dialog.PropertyGrid1.SelectedObject, TolTablePreferences)
                         prefs.SelectPos = TolTablePreferences.TablePosition.TopRight
                         prefs.Filter = TolTablePreferences.DimFilterConstants.OnlyClasses
                         dialog.cmdOK.PerformClick()
                     End Sub, Sub() RunCommand(doc, 1))

        Dim sheet As Sheet = doc.ActiveSheet
        Assert.Equal("Passmaß|Abmaße|Ø50 H7|+0.025 / 0", Texts(sheet))
        Dim x1, y1, x2, y2 As Double
        Area(sheet, x1, y1, x2, y2)
        ' At TopRight the right edge is 0.42 − 0.005 = 0.415.
        Assert.Equal(0.415, x2, 9)
        Assert.Equal("TopRight", SavedSettings(sheet).Element("SelectPos").Value)
        ' No forms may stay open once OK has been handled.
        Assert.Empty(System.Windows.Forms.Application.OpenForms)
    End Sub

    <Fact>
    Public Sub Command1CancelDrawsAndSavesNothing()
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS)
        ' Cancel must leave the sheet without text boxes and without saved settings.
        AnswerDialog(Sub(f) CType(f, frmMain).cmdCancel.PerformClick(), Sub() RunCommand(doc, 1))
        Assert.Equal(0, doc.ActiveSheet.TextBoxes.Cast(Of TextBox)().Count())
        Assert.Null(SavedSettings(doc.ActiveSheet))
    End Sub

    <Fact>
    Public Sub Command2RemovesTheTableAndItsSettings()
        ' After command 2 no lines or text boxes remain, and the settings attribute is gone.
        Dim sheet As Sheet = DrawTable("TableGroupNames=Tabelle")
        RunCommand(CType(_App.ActiveDocument, DraftDocument), 2)
        Assert.Equal(0, sheet.Lines2d.Cast(Of Line2d)().Count())
        Assert.Equal(0, sheet.TextBoxes.Cast(Of TextBox)().Count())
        Assert.Null(SavedSettings(sheet))
    End Sub

    <Fact>
    Public Sub Command2OnABackgroundSheetClearsOnlyItsSettings()
        ' The active sheet here is the background sheet BG. Command 2 must clear its settings but
        ' leave the line in its ToleranceTable group.
        Dim file As String = WriteDocument(_Folder, "bg.dft", "<Document type='Draft' activeSheet='BG'><Section type='Working'><Sheet name='Sheet1' background='BG'/></Section>" &
            "<Section type='Background'><Sheet name='BG'>" & SettingsOnSheet("") & "<Group name='ToleranceTable'><Line2d x1='0' y1='0' x2='1' y2='0'/></Group></Sheet></Section></Document>")
        Dim doc As DraftDocument = CType(_App.Documents.Open(file), DraftDocument)
        RunCommand(doc, 2)
        Assert.Null(SavedSettings(doc.ActiveSheet))
        Assert.Equal(1, doc.ActiveSheet.Lines2d.Cast(Of Line2d)().Count())
    End Sub

    <Fact>
    Public Sub TheHostsTableCommandsRedrawTheTableWithTheSheetsValues()
        Dim sheet As Sheet = DrawTable("")
        Dim doc As DraftDocument = CType(_App.ActiveDocument, DraftDocument)
        ' Changes D2's value directly in the document data, so only a redraw can show 31.
        doc.Data.Descendants("Dimension").First(Function(d) CStr(d.Attribute("name")) = "D2").SetAttributeValue("value", "0.031")

        ' After command 25038 the table still shows 30. After command 57083 it shows 31, and the
        ' count of eight text boxes proves the redraw replaced the table instead of adding one.
        _App.ApplicationEvents.RaiseAfterCommandRun(25038)
        Assert.Contains("|30|", Texts(sheet))
        _App.ApplicationEvents.RaiseAfterCommandRun(57083)
        Assert.Contains("|31|", Texts(sheet))
        Assert.Equal(8, sheet.TextBoxes.Cast(Of TextBox)().Count())
    End Sub

    <Theory>
    <InlineData("TolerancesAndClasses", "12.5|30|Ø50 H7")>
    <InlineData("OnlyClasses", "Ø50 H7")>
    <InlineData("OnlyTolerances", "12.5|30")>
    Public Sub TheFilterListsClassesTolerancesOrBoth(filter As String, sizes As String)
        Dim sheet As Sheet = DrawTable("TabellenForm=Limits;Filter=" & filter)
        ' The even-indexed text boxes form the first column, because every row here, header
        ' included, has two cells. Skip(1) drops the header Passmaß and leaves the size texts.
        Dim listed As IEnumerable(Of String) = sheet.TextBoxes.Cast(Of TextBox)().Select(Function(t) t.Text).Where(Function(t, i) i Mod 2 = 0).Skip(1)
        Assert.Equal(sizes, String.Join("|", listed))
    End Sub

    <Fact>
    Public Sub RowsSortDescendingWhenSet()
        Dim sheet As Sheet = DrawTable("SortAscending=false")
        ' With SortAscending false the rows run from 50 down to 12.5.
        Assert.Equal("Passmaß|Abmaße|Ø50 H7|+0.025 / 0|30|+0.100 / -0.200|12.5|+0.050 / -0.050", Texts(sheet))
    End Sub

    <Theory>
    <InlineData("Tolerances", "Passmaß|Abmaße")>
    <InlineData("Limits", "Passmaß|Grenzmaße")>
    <InlineData("TolerancesLimits", "Passmaß|Abmaße|Grenzmaße")>
    <InlineData("ToleranceUpperLower", "Passmaß|Abmaße|Höchstmaß|Mindestmaß")>
    <InlineData("UpperLower", "Passmaß|Höchstmaß|Mindestmaß")>
    Public Sub TheTableFormChoosesTheColumns(form As String, header As String)
        ' OnlyClasses leaves a single row, so only the header cells change with the table form.
        Dim sheet As Sheet = DrawTable("Filter=OnlyClasses;TabellenForm=" & form)
        Assert.StartsWith(header & "|Ø50 H7|", Texts(sheet))
    End Sub

    <Fact>
    Public Sub ValuesAreRoundedAsSetAndLimitsAreTheValuePlusEachTolerance()
        ' RundenMass=1 gives sizes one decimal (30.0), and RundenGrenze=2 gives limits two. For
        ' D2, 0.03 + 0.0001 m = 30.10 and 0.03 − 0.0002 m = 29.80. For D4, 12.5 ± 0.05 gives 12.55
        ' and 12.45.
        Dim sheet As Sheet = DrawTable("Filter=OnlyTolerances;TabellenForm=UpperLower;UseSEValueDisplay=false;RundenMass=1;RundenGrenze=2")
        Assert.Equal("Passmaß|Höchstmaß|Mindestmaß|12.5|12.55|12.45|30.0|30.10|29.80", Texts(sheet))
    End Sub

    <Theory>
    <InlineData("TopLeft", 0.01, 0.277)>
    <InlineData("TopRight", 0.38, 0.267)>
    <InlineData("BottomRight", 0.37, 0.06)>
    <InlineData("BottomLeft", 0.07, 0.08)>
    Public Sub TheTableSitsAtTheChosenCornerWithThatCornersDistances(corner As String, x As Double, y As Double)
        ' Each corner uses its own pair of distances. TopLeft: x1 = LeftT 0.01 and y2 = 0.297 −
        ' TopL 0.02 = 0.277. TopRight: x2 = 0.42 − RightT 0.04 = 0.38 and y2 = 0.297 − 0.03 =
        ' 0.267. BottomRight: x2 = 0.42 − RightB 0.05 = 0.37 and y1 = BottomR 0.06. BottomLeft: x1
        ' = LeftB 0.07 and y1 = BottomL 0.08.
        Dim sheet As Sheet = DrawTable("LeftT=0.01;TopL=0.02;TopR=0.03;RightT=0.04;RightB=0.05;BottomR=0.06;LeftB=0.07;BottomL=0.08;SelectPos=" & corner)
        Dim x1, y1, x2, y2 As Double
        Area(sheet, x1, y1, x2, y2)
        Assert.Equal(x, If(corner.EndsWith("Left"), x1, x2), 9)
        Assert.Equal(y, If(corner.StartsWith("Top"), y2, y1), 9)
    End Sub

    <Fact>
    Public Sub HeaderRowsAtTheBottomWithTheSecondLanguageScaled()
        ' With the header at the bottom, the class row comes first, followed by the header cells
        ' and the EN row. The height of 2.5 rows is one data row, one header row and the EN row
        ' scaled by 0.5.
        Dim sheet As Sheet = DrawTable("Filter=OnlyClasses;ColumnHeaderAtTop=false;SecondLanguageRow=EN;SecondLanguageScale=0.5")
        Assert.Equal("Ø50 H7|+0.025 / 0|Passmaß|Abmaße|Size|Tolerances", Texts(sheet))
        Assert.Equal(0.00175, sheet.TextBoxes.Cast(Of TextBox)().Last().TextSize, 9)
        Dim x1, y1, x2, y2 As Double
        Area(sheet, x1, y1, x2, y2)
        Assert.Equal(2.5 * 0.00573, y2 - y1, 9)
    End Sub

    <Fact>
    Public Sub ANewTableFitsItsColumnsToTheHeaderTextsAndItsCellsToTheFont()
        ' The file is written before the first command, so the lazily started tool reads it.
        ' BreiteMass stays 0.03. BreiteAbmass grows to fit its header: 10 × 0.005 × 0.7 = 0.035.
        ' CellHeight becomes 0.0075, which is 1.5 times the font size of 0.005.
        File.WriteAllText(Path.Combine(_Folder, "ClsTab.xml"), "<TolTableProperties1><PrimaryLanguage>FR</PrimaryLanguage><BreiteMass>0.03</BreiteMass>" &
                          "<BreiteAbmass>0.01</BreiteAbmass><Schriftgrad>0.005</Schriftgrad></TolTableProperties1>")
        Dim doc As DraftDocument = OpenDrawing(_App, _Folder, DIMENSIONS)
        RunCommand(doc, 0)

        Dim saved As XElement = SavedSettings(doc.ActiveSheet)
        Assert.Equal(0.03, CDbl(saved.Element("BreiteMass")), 9)
        Assert.Equal(10 * 0.005 * 0.7, CDbl(saved.Element("BreiteAbmass")), 9)
        Assert.Equal(0.0075, CDbl(saved.Element("CellHeight")), 9)
    End Sub

End Class
