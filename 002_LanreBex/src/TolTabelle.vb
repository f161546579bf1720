Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports Column = LanreBex.TolTablePreferences.TableColumns
Imports Alignment = LanreBex.TolTablePreferences.SETextHzAlignment

''' <summary>
''' The table of dimension tolerances (Passmaßtabelle) on the active sheet of the active drawing:
''' one row for each dimension of the sheet with a tolerance or a fit class, drawn with 2D lines and
''' text boxes on the table layer and grouped, at a corner of the sheet; its settings are saved on
''' the sheet (or read from the sheet's background sheet).
''' </summary>
Friend Module TolTabelle

    ''' <summary>Where saved settings were found.</summary>
    Friend Enum EPasTabSaveLocation
        NotFound
        WorkingSheet
        BackgroundSheet
    End Enum

    ' Breite eines Zeichens und Höhe einer Textzeile im Verhältnis zur Schrifthöhe
    Private Const CHAR_WIDTH_FACTOR As Double = 0.7
    Private Const LINE_HEIGHT_FACTOR As Double = 1.5

    ''' <summary>The end of the names of a column's settings: "Breite" and "HAlign" with it.</summary>
    Private ReadOnly ColumnSettings As New Dictionary(Of Column, String) From {
        {Column.fitSize, "Mass"}, {Column.tolerance, "Abmass"}, {Column.limit, "Grenzmass"},
        {Column.max, "Hoechstmass"}, {Column.min, "Mindestmass"}}

    ''' <summary>One row of the table: a text for each column, its height and text size.</summary>
    Private Class TableRow
        Friend Texts() As String
        Friend Height As Double
        Friend TextSize As Double
    End Class

    Private _DraftDoc As DraftDocument
    Private _ActSheet As Sheet

    Friend PositionOption As TolTableProperties.TablePositionOption

    ''' <summary>The active drawing and its active sheet, for the other members.</summary>
    Friend Sub InitObjects()
        _DraftDoc = CType(VALRETIATool.SEApplication.ActiveDocument, DraftDocument)
        _ActSheet = _DraftDoc.ActiveSheet
    End Sub

    Friend Sub ReleaseObjects()
        ToolBase.ReleaseCOM(_ActSheet)
        ToolBase.ReleaseCOM(_DraftDoc)
        _ActSheet = Nothing
        _DraftDoc = Nothing
    End Sub

    ''' <summary>The table belongs on working sheets; a background sheet carries at most settings.</summary>
    Friend Function IsSheetAllowedForPMTable() As Boolean
        Return _DraftDoc.ActiveSectionType = SheetSectionTypeConstants.igWorkingSection
    End Function

    ''' <summary>
    ''' The settings saved on the active sheet, else on its background sheet; Nothing with
    ''' NotFound when neither holds readable settings.
    ''' </summary>
    Friend Function GetSavedPassTabAttributes(ByRef SaveLocation As EPasTabSaveLocation) As TolTablePreferences
        Return SavedPreferences(_ActSheet, SaveLocation)
    End Function

    Private Function SavedPreferences(ByVal DftSheet As Sheet, ByRef SaveLocation As EPasTabSaveLocation) As TolTablePreferences
        Dim Prefs As TolTablePreferences = Nothing
        SaveLocation = EPasTabSaveLocation.NotFound
        If TolTablePreferences.HasPasTabAttributes(DftSheet) Then
            Prefs = TolTablePreferences.ReadPasTabAttributes(DftSheet)
            If Prefs IsNot Nothing Then SaveLocation = EPasTabSaveLocation.WorkingSheet
        ElseIf DftSheet.Background IsNot Nothing AndAlso TolTablePreferences.HasPasTabAttributes(DftSheet.Background) Then
            Prefs = TolTablePreferences.ReadPasTabAttributes(DftSheet.Background)
            If Prefs IsNot Nothing Then SaveLocation = EPasTabSaveLocation.BackgroundSheet
        End If
        Return Prefs
    End Function

    ''' <summary>The settings saved on the sheet, else the global preferences, else the defaults.</summary>
    Private Function TablePreferences(ByVal DftSheet As Sheet) As TolTablePreferences
        Dim SaveLocation As EPasTabSaveLocation
        Dim Prefs As TolTablePreferences = SavedPreferences(DftSheet, SaveLocation)
        If Prefs IsNot Nothing Then Return Prefs
        If VALRETIATool.ToolOptions.HasGlobalPrefs Then Return VALRETIATool.ToolOptions.GlobalConfig
        Return New TolTablePreferences()
    End Function

    ''' <summary>Saves the settings on the active sheet, or on its background sheet.</summary>
    Friend Sub SavePassTabAttributes(ByVal Prefs As TolTablePreferences, ByVal ToBackground As Boolean)
        TolTablePreferences.SavePasTabAttributes(If(ToBackground, _ActSheet.Background, _ActSheet), Prefs)
    End Sub

    ''' <summary>Clears the settings of the table on the working sheet and forgets where it stood.</summary>
    Friend Sub ClearWorkingPassTabAttributes()
        TolTablePreferences.ClearPasTabAttributes(_ActSheet)
        SETable.Found = False
    End Sub

    ''' <summary>Clears the settings saved on the active sheet itself.</summary>
    Friend Sub ClearSheetPassTabAttributes()
        TolTablePreferences.ClearPasTabAttributes(_ActSheet)
    End Sub

    ''' <summary>The columns of a table form, left to right.</summary>
    Friend Function FormColumns(ByVal Form As TolTablePreferences.TableForm) As Column()
        Select Case Form
            Case TolTablePreferences.TableForm.Limits : Return {Column.fitSize, Column.limit}
            Case TolTablePreferences.TableForm.TolerancesLimits : Return {Column.fitSize, Column.tolerance, Column.limit}
            Case TolTablePreferences.TableForm.ToleranceUpperLower : Return {Column.fitSize, Column.tolerance, Column.max, Column.min}
            Case TolTablePreferences.TableForm.UpperLower : Return {Column.fitSize, Column.max, Column.min}
            Case Else : Return {Column.fitSize, Column.tolerance}
        End Select
    End Function

    Private Function ColumnWidth(ByVal Prefs As TolTablePreferences, ByVal Col As Column) As Double
        Return CDbl(CallByName(Prefs, "Breite" & ColumnSettings(Col), CallType.Get))
    End Function

    Private Function ColumnAlignment(ByVal Prefs As TolTablePreferences, ByVal Col As Column) As Alignment
        Return CType(CallByName(Prefs, "HAlign" & ColumnSettings(Col), CallType.Get), Alignment)
    End Function

    Private Function TextWidth(ByVal Text As String, ByVal TextSize As Double) As Double
        Return Text.Length * TextSize * CHAR_WIDTH_FACTOR
    End Function

    ''' <summary>
    ''' Widens each column of the table form that is narrower than its header text (in the primary
    ''' language, and in the second language row's at its size) with the text padding.
    ''' </summary>
    Friend Sub CorrectColWiths(ByVal TabProps As TolTableProperties, ByVal HeaderTexts As LangTranslations)
        With TabProps.TablePreferences
            For Each Col As Column In FormColumns(.TabellenForm)
                Dim Needed As Double = TextWidth(HeaderTexts.GetText(Col.ToString, .PrimaryLanguage), .Schriftgrad)
                If .SecondLanguageRow <> "" Then
                    Needed = Math.Max(Needed, TextWidth(HeaderTexts.GetText(Col.ToString, .SecondLanguageRow), .Schriftgrad * .SecondLanguageScale))
                End If
                Needed += 2 * .RandOffset
                If ColumnWidth(TabProps.TablePreferences, Col) < Needed Then
                    CallByName(TabProps.TablePreferences, "Breite" & ColumnSettings(Col), CallType.Let, Needed)
                End If
            Next
        End With
    End Sub

    ''' <summary>Makes the cells at least as high as a line of text with the text padding.</summary>
    Friend Sub CorrectRowHeight(ByVal TabProps As TolTableProperties)
        With TabProps.TablePreferences
            .CellHeight = Math.Max(.CellHeight, .Schriftgrad * LINE_HEIGHT_FACTOR + 2 * .RandOffset)
        End With
    End Sub

    ''' <summary>Whether the filter lists a dimension: one with a fit class, or with a tolerance.</summary>
    Private Function IsListed(ByVal Dimension As Dimension, ByVal Filter As TolTablePreferences.DimFilterConstants) As Boolean
        Select Case Filter
            Case TolTablePreferences.DimFilterConstants.OnlyClasses : Return Dimension.FitClass <> ""
            Case TolTablePreferences.DimFilterConstants.OnlyTolerances : Return Dimension.FitClass = "" AndAlso Dimension.HasTolerance
            Case Else : Return Dimension.FitClass <> "" OrElse Dimension.HasTolerance
        End Select
    End Function

    Private Function Rounded(ByVal Value As Double, ByVal Decimals As Integer) As String
        Return Math.Round(Value, Decimals, MidpointRounding.AwayFromZero).ToString("F" & Decimals)
    End Function

    ''' <summary>A deviation with its sign, "0" when it rounds to nothing.</summary>
    Private Function Deviation(ByVal Value As Double, ByVal Decimals As Integer) As String
        Dim RoundedValue As Double = Math.Round(Value, Decimals, MidpointRounding.AwayFromZero)
        If RoundedValue = 0 Then Return "0"
        Return If(RoundedValue > 0, "+", "") & Rounded(RoundedValue, Decimals)
    End Function

    ''' <summary>The text of a dimension's cell, in mm: limits are the value plus each tolerance.</summary>
    Private Function CellText(ByVal Dimension As Dimension, ByVal Col As Column, ByVal Prefs As TolTablePreferences) As String
        Dim Size As Double = Dimension.Value * 1000
        Dim Upper As Double = Dimension.UpperTolerance * 1000
        Dim Lower As Double = Dimension.LowerTolerance * 1000
        With Prefs
            Select Case Col
                Case Column.tolerance : Return Deviation(Upper, .RundenToleranz) & " / " & Deviation(Lower, .RundenToleranz)
                Case Column.limit : Return Rounded(Size + Upper, .RundenGrenze) & " / " & Rounded(Size + Lower, .RundenGrenze)
                Case Column.max : Return Rounded(Size + Upper, .RundenGrenze)
                Case Column.min : Return Rounded(Size + Lower, .RundenGrenze)
                Case Else
                    Dim Text As String = If(.UseSEValueDisplay, Dimension.DisplayedText, Rounded(Size, .RundenMass))
                    Return If(Dimension.FitClass = "", Text, Text & " " & Dimension.FitClass)
            End Select
        End With
    End Function

    Private Function HeaderRow(ByVal Cols() As Column, ByVal Language As String, ByVal Height As Double, ByVal TextSize As Double) As TableRow
        Return New TableRow With {.Texts = Cols.Select(Function(c) SETable.HeaderTexts.GetText(c.ToString, Language)).ToArray(),
                                  .Height = Height, .TextSize = TextSize}
    End Function

    ''' <summary>The names of a ';' separated list; the first is the one in use, the others are old ones.</summary>
    Private Function Names(ByVal List As String) As String()
        Return List.Split(";"c).Select(Function(n) n.Trim).Where(Function(n) n <> "").ToArray()
    End Function

    ''' <summary>
    ''' Draws the table on the sheet (the active one for Nothing) in place of an existing one: the
    ''' header row(s) at top or bottom and a row for each listed dimension, sorted by value.
    ''' </summary>
    Friend Sub PasTab_Zeichnen(ByVal TabProps As TolTableProperties, ByVal DftSheet As Sheet)
        If DftSheet Is Nothing Then DftSheet = _ActSheet
        Dim Prefs As TolTablePreferences = TabProps.TablePreferences
        Dim Cols() As Column = FormColumns(Prefs.TabellenForm)
        Dim Widths() As Double = Cols.Select(Function(c) ColumnWidth(Prefs, c)).ToArray()

        Dim Dimensions As IEnumerable(Of Dimension) = DftSheet.Dimensions.Cast(Of Dimension)().Where(Function(d) IsListed(d, Prefs.Filter))
        Dimensions = If(Prefs.SortAscending, Dimensions.OrderBy(Function(d) d.Value), Dimensions.OrderByDescending(Function(d) d.Value))
        Dim Rows As List(Of TableRow) = Dimensions.Select(Function(d) New TableRow With {
            .Texts = Cols.Select(Function(c) CellText(d, c, Prefs)).ToArray(), .Height = Prefs.CellHeight, .TextSize = Prefs.Schriftgrad}).ToList()
        Dim Header As New List(Of TableRow) From {HeaderRow(Cols, Prefs.PrimaryLanguage, Prefs.CellHeight, Prefs.Schriftgrad)}
        If Prefs.SecondLanguageRow <> "" Then
            Header.Add(HeaderRow(Cols, Prefs.SecondLanguageRow, Prefs.CellHeight * Prefs.SecondLanguageScale, Prefs.Schriftgrad * Prefs.SecondLanguageScale))
        End If
        If Prefs.ColumnHeaderAtTop Then Rows.InsertRange(0, Header) Else Rows.AddRange(Header)

        Dim Width As Double = Widths.Sum()
        Dim Height As Double = Rows.Sum(Function(r) r.Height)
        Dim Left, Top As Double
        TablePosition(DftSheet, Prefs, Width, Height, Left, Top)
        RemoveTable(DftSheet, Prefs)

        Dim Members As New List(Of SheetObject)
        ' Linien über und unter jeder Zeile, links und rechts jeder Spalte
        Dim y As Double = Top
        Members.Add(DrawLine(DftSheet, Prefs, Left, y, Left + Width, y))
        For Each Row As TableRow In Rows
            y -= Row.Height
            Members.Add(DrawLine(DftSheet, Prefs, Left, y, Left + Width, y))
        Next
        Dim x As Double = Left
        Members.Add(DrawLine(DftSheet, Prefs, x, Top, x, Top - Height))
        For Each ColWidth As Double In Widths
            x += ColWidth
            Members.Add(DrawLine(DftSheet, Prefs, x, Top, x, Top - Height))
        Next
        ' Texte der Zellen
        y = Top
        For Each Row As TableRow In Rows
            x = Left
            For i As Integer = 0 To Cols.Length - 1
                If Row.Texts(i) <> "" Then Members.Add(DrawText(DftSheet, Prefs, Row, i, ColumnAlignment(Prefs, Cols(i)), x, y, Widths(i)))
                x += Widths(i)
            Next
            y -= Row.Height
        Next

        Dim LayerName As String = Names(Prefs.TableLayerNames).FirstOrDefault()
        If LayerName IsNot Nothing AndAlso DftSheet.Layers.Item(LayerName) Is Nothing Then DftSheet.Layers.Add(LayerName)
        For Each Member As SheetObject In Members
            Member.Layer = LayerName
        Next
        DftSheet.Groups.Add(Members.ToArray()).Name = Names(Prefs.TableGroupNames).FirstOrDefault()
    End Sub

    ''' <summary>
    ''' The table's top left point: its SelectPos corner at that corner of the existing table (when
    ''' PositionOption keeps it), else at that corner of the sheet with the corner's two distances.
    ''' </summary>
    Private Sub TablePosition(ByVal DftSheet As Sheet, ByVal Prefs As TolTablePreferences, ByVal Width As Double, ByVal Height As Double,
                              ByRef Left As Double, ByRef Top As Double)
        Dim Existing As Boolean = PositionOption = TolTableProperties.TablePositionOption.FindExistingTablePosition AndAlso
                                  SETable.GetExistingTableArea(DftSheet, Prefs.TableGroupNames)
        Dim SheetWidth As Double = DftSheet.SheetSetup.SheetWidth
        Dim SheetHeight As Double = DftSheet.SheetSetup.SheetHeight
        With Prefs
            Select Case .SelectPos
                Case TolTablePreferences.TablePosition.TopRight
                    Left = If(Existing, SETable.X2, SheetWidth - .RightT) - Width
                    Top = If(Existing, SETable.Y2, SheetHeight - .TopR)
                Case TolTablePreferences.TablePosition.BottomRight
                    Left = If(Existing, SETable.X2, SheetWidth - .RightB) - Width
                    Top = If(Existing, SETable.Y1, .BottomR) + Height
                Case TolTablePreferences.TablePosition.BottomLeft
                    Left = If(Existing, SETable.X1, .LeftB)
                    Top = If(Existing, SETable.Y1, .BottomL) + Height
                Case Else
                    Left = If(Existing, SETable.X1, .LeftT)
                    Top = If(Existing, SETable.Y2, SheetHeight - .TopL)
            End Select
        End With
    End Sub

    Private Function DrawLine(ByVal DftSheet As Sheet, ByVal Prefs As TolTablePreferences, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Line2d
        Dim Line As Line2d = DftSheet.Lines2d.AddBy2Points(x1, y1, x2, y2)
        Line.Width = Prefs.LineWidth
        Line.Color = Prefs.LineColor
        Return Line
    End Function

    ''' <summary>The text of a cell, aligned in it with the text padding, in the middle of its height.</summary>
    Private Function DrawText(ByVal DftSheet As Sheet, ByVal Prefs As TolTablePreferences, ByVal Row As TableRow, ByVal ColIndex As Integer,
                              ByVal Align As Alignment, ByVal CellLeft As Double, ByVal CellTop As Double, ByVal CellWidth As Double) As TextBox
        Dim x As Double
        Select Case Align
            Case Alignment.TextHzAlignCenter : x = CellLeft + CellWidth / 2
            Case Alignment.TextHzAlignRight : x = CellLeft + CellWidth - Prefs.RandOffset
            Case Else
                Align = Alignment.TextHzAlignLeft
                x = CellLeft + Prefs.RandOffset
        End Select
        Dim Box As TextBox = DftSheet.TextBoxes.Add(x, CellTop - Row.Height / 2, Row.Texts(ColIndex))
        Box.HorizontalAlignment = Align
        Box.Font = Prefs.Schriftart
        Box.TextSize = Row.TextSize
        Box.Color = Prefs.Schriftfarbe
        Return Box
    End Function

    ''' <summary>Deletes the table's groups (under each of its group names) and the old table layers.</summary>
    Private Sub RemoveTable(ByVal DftSheet As Sheet, ByVal Prefs As TolTablePreferences)
        For Each Name As String In Names(Prefs.TableGroupNames)
            Dim Grp As Group = DftSheet.Groups.Item(Name)
            Do While Grp IsNot Nothing
                Grp.Delete()
                Grp = DftSheet.Groups.Item(Name)
            Loop
        Next
        For Each Name As String In Names(Prefs.TableLayerNames).Skip(1)
            Dim OldLayer As Layer = DftSheet.Layers.Item(Name)
            If OldLayer IsNot Nothing Then OldLayer.Delete()
        Next
    End Sub

    ''' <summary>Deletes the table from the active sheet.</summary>
    Friend Sub Delete_PasTab(ByVal TCInfo As CommandHandler)
        RemoveTable(_ActSheet, TablePreferences(_ActSheet))
    End Sub

    ''' <summary>Draws the table of the active sheet again where it stands, when it has one.</summary>
    Friend Sub RefreshTable()
        If VALRETIATool.SEApplication.ActiveDocumentType <> SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then Exit Sub
        InitObjects()
        If IsSheetAllowedForPMTable() Then
            Dim Prefs As TolTablePreferences = TablePreferences(_ActSheet)
            If SETable.GetExistingTableArea(_ActSheet, Prefs.TableGroupNames) Then
                PositionOption = TolTableProperties.TablePositionOption.FindExistingTablePosition
                PasTab_Zeichnen(New TolTableProperties(Prefs), Nothing)
            End If
        End If
        ReleaseObjects()
    End Sub

    ''' <summary>The table as it stands on a sheet, and its header texts.</summary>
    Friend Class SETable
        ''' <summary>The area of the table found last: left, bottom, right, top.</summary>
        Friend Shared X1, Y1, X2, Y2 As Double
        Friend Shared Found As Boolean

        ''' <summary>The column header texts in every language (ClsTab_HEADERS).</summary>
        Friend Shared ReadOnly Property HeaderTexts As LangTranslations
            Get
                Return VALRETIATool.MyTranslations
            End Get
        End Property

        ''' <summary>Finds the table on the sheet by the group names of its settings.</summary>
        Friend Shared Function GetExistingTableArea(ByVal DftSheet As Sheet) As Boolean
            Return GetExistingTableArea(DftSheet, TablePreferences(DftSheet).TableGroupNames)
        End Function

        Friend Shared Function GetExistingTableArea(ByVal DftSheet As Sheet, ByVal GroupNames As String) As Boolean
            Found = False
            For Each Name As String In Names(GroupNames)
                Dim Grp As Group = DftSheet.Groups.Item(Name)
                If Grp IsNot Nothing Then
                    Grp.Range(X1, Y1, X2, Y2)
                    Found = True
                    Exit For
                End If
            Next
            Return Found
        End Function
    End Class

End Module
