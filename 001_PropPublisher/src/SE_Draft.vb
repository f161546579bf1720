' Reads draft-related property names from the program options and, for each Solid Edge draft
' document passed in, writes sheet and view-scale information into that document's custom
' properties and a document variable. GetConfiguration must run first: it stores the options in
' GConfig and derives the module fields that SetDraftVariables reads to decide which values to
' write. SetDraftVariables works on the active sheet only. GetMainViewScale collects the sheet's
' distinct view scales into _ViewScales and picks the main one. FormatScale and FormatScaleList
' turn these into text, and GetPapersizeName maps the sheet size code to a name.
Imports SolidEdgeDraft_VALRETIA
Imports SolidEdgeFramework_VALRETIA
Imports VALRETIA
Imports VALRETIA.SolidEdge.Basic

Module SE_Draft
    ''' <summary>
    ''' Assigned only by GetConfiguration, and SetDraftVariables reads it before anything else, so
    ''' GetConfiguration must be called first.
    ''' </summary>
    Dim GConfig As MyProgramOptions

    ''' <summary>
    ''' Holds the variable and split-unit property names for the main view scale; GetConfiguration
    ''' sets the names and SetDraftVariables writes the value.
    ''' </summary>
    Dim _MainView As New VarSplitElement

    Dim _MainViewPropertyLongName As String
    Dim _ScaleListPropertyName As String
    Dim _FirstSheetSizePropertyName As String
    Dim _SheetCountPropertyName As String
    Dim _UpdateSheetScales As Boolean
    Dim _ViewScaleEnabled As Boolean
    Dim _SheetSizeEnabled As Boolean
    ''' <summary>
    ''' Replaced by GetMainViewScale on every SetDraftVariables call, with keys that are the
    ''' distinct view scale factors and values that are their formatted text; FormatScaleList then
    ''' reads it.
    ''' </summary>
    Dim _ViewScales As Dictionary(Of Double, String)

    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        Dim GConfModel As ToolGlobalPropertiesModel
        GConfig = MyConfig

        GConfModel = GConfig.GlobalConfigModel
        _MainView.VariableName = GConfModel.DraftMainScaleVariableName
        _MainView.UnitType = UnitTypeConstants.igUnitScalar
        _MainView.PropValName = GConfModel.DraftMainScalePropertyNumName
        _MainViewPropertyLongName = GConfModel.DraftMainScalePropertyName.Trim

        _ScaleListPropertyName = GConfModel.DraftScaleListPropertyName.Trim

        ' View-scale output is on when at least one of the four target names is non-empty; it is
        ' off only when all four are empty.
        _ViewScaleEnabled = Not ((String.IsNullOrEmpty(_MainView.VariableRealName) And
                                  String.IsNullOrEmpty(_MainView.PropValRealName) And
                                  String.IsNullOrEmpty(_MainViewPropertyLongName) And
                                  String.IsNullOrEmpty(_ScaleListPropertyName)))

        _UpdateSheetScales = False

        _FirstSheetSizePropertyName = GConfModel.DraftSheetSizePropertyName.Trim
        ' Sheet size is written only when the trimmed property name is non-empty.
        _SheetSizeEnabled = Not (_FirstSheetSizePropertyName = "")
        _SheetCountPropertyName = GConfModel.DraftSheetCountPropertyName.Trim

        ' This branch only logs; the fields above are set even when draft handling is disabled.
        If (GConfig.GlobalConfigMain.EnableDraft) Then
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "ViewScale : V:<" & _MainView.VariableRealName & "> VP:<" &
                               _MainView.PropValRealName & "> PN:<" & _MainViewPropertyLongName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "Scale List : P:<" & _ScaleListPropertyName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "SheetSize  : P:<" & _FirstSheetSizePropertyName & ">")
            g_Logging.WriteLog("CONF", 0, 0, "SheetCount : P:<" & _SheetCountPropertyName & ">")
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Draft:: OFF")
        End If
        GConfModel = Nothing
    End Sub

    Public Sub SetDraftVariables(ByRef oDoc As DraftDocument)
        ' This Property does have a ByRef and a ByVal Version. If asked for the propName
        ' the name with udScope is returned as the ByVal version
        Dim ActSheet As Sheet = Nothing
        Dim ActSection As Section
        Dim SheetSetup As SheetSetup
        Dim varMainView As variable = Nothing
        Dim MainScale As Double
        SheetSetup = Nothing
        ActSection = Nothing

        ' Returning before IndentLog keeps the indent and unindent calls of the log balanced.
        If Not GConfig.GlobalConfigMain.EnableDraft Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.WriteLog("DFT ", 2, "Berechne Draft: " & oDoc.Name)

        ' Only the working section is handled; in any other section nothing is written and only
        ' the log indent changes.
        If oDoc.ActiveSectionType = SheetSectionTypeConstants.igWorkingSection Then
            ActSheet = oDoc.ActiveSheet

            ' Set FirstSheetSize, sheet count
            If _SheetSizeEnabled Then
                SheetSetup = ActSheet.SheetSetup
                ' Each name covers a pair of size codes, so a SheetSizeOption of 30 or 31 both
                ' store "A3".
                SEProperties.SetDocCustomProperty(oDoc,
                                                  _FirstSheetSizePropertyName,
                                                  GetPapersizeName(SheetSetup.SheetSizeOption))
                ReleaseCOM(SheetSetup)
            End If

            If Not String.IsNullOrEmpty(_SheetCountPropertyName) Then
                ActSection = ActSheet.Section
                ' The stored count is the number of sheets in the active sheet's section.
                SEProperties.SetDocCustomProperty(oDoc, _SheetCountPropertyName, ActSection.Sheets.Count)
                ReleaseCOM(ActSection)
            End If

            If _ViewScaleEnabled Then
                ' Work with View scales
                MainScale = GetMainViewScale(ActSheet, _ViewScales)

                Dim MVSText As String
                Dim MVSList As String

                ' The list is built even when no main view was found, and in that case it starts
                ' with "???" while MVSText becomes "n.a.".
                MVSList = FormatScaleList(_ViewScales, MainScale)
                ' MainScale is 0 when GetMainViewScale found no qualifying view.
                If MainScale > 0 Then
                    MVSText = FormatScale(MainScale)
                Else
                    MVSText = "n.a."
                End If

                ' Set Scalefactor of Main View into Variable
                If Not _MainView.VariableRealName = "" Then
                    varMainView = Tool_Commons.ToolCreateVariable(oDoc, _MainView,
                                                                  "VALRETIA AdvPropPublisher, published this variable", True)
                    ' The value is written only when it differs, so an unchanged scale leaves the
                    ' variable as it is.
                    If varMainView.Value <> MainScale Then
                        varMainView.Value = MainScale
                    End If
                    ReleaseCOM(varMainView)
                End If

                ' Called whether or not a main view was found, so a MainScale of 0 is passed on as
                ' is.
                SplitValueProperties.SetSplitUnitProperties(_MainView, MainScale, oDoc, Nothing, False, SplitBase.None)

                If Not _MainViewPropertyLongName = "" Then
                    SEProperties.SetDocCustomProperty(oDoc, _MainViewPropertyLongName, MVSText)
                End If

                If Not _ScaleListPropertyName = "" Then
                    SEProperties.SetDocCustomProperty(oDoc, _ScaleListPropertyName, MVSList)
                End If

                g_Logging.WriteLog("DFT ", 4, "Act. sheet: " & ActSheet.Name & "-> Scale: " & MVSText)
                g_Logging.WriteLog("DFT ", 4, "Scale List: " & MVSList)
            End If
            ' ActSheet is released inside the working-section branch, the only place it is
            ' fetched.
            ReleaseCOM(ActSheet)
        End If
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Returns the ScaleFactor of the first view whose DrawingViewType is neither 3 nor 5 and whose
    ''' DisplayScale is false, or 0 when the sheet has no views or none qualifies. It also replaces
    ''' ViewScales with a new dictionary of every distinct scale factor seen, each paired with its
    ''' FormatScale text.
    ''' </summary>
    Private Function GetMainViewScale(ByVal oSheet As Sheet, ByRef ViewScales As Dictionary(Of Double, String)) As Double
        Dim ViewScale As Double = 0
        Dim d As Double
        Dim dv As DrawingView = Nothing
        Dim SheetViews As DrawingViews = Nothing
        Dim MVFound As Boolean = False

        ViewScales = New Dictionary(Of Double, String)


        SheetViews = oSheet.DrawingViews
        If SheetViews.Count > 0 Then
            ' Any exception ends the loop silently. The scale found so far, or 0, is returned, and
            ' ViewScales keeps the entries added before the exception.
            Try
                For Each dv In SheetViews
                    ' DrawingViewTypeConstants.igSectionViewAuxClipped and igDetailViewAuxClipped
                    ' haben ein falsches DisplayScale
                    d = dv.ScaleFactor
                    ' Keys compare doubles exactly, so 0.5 and 0.50001 become two separate
                    ' entries.
                    If Not ViewScales.ContainsKey(d) Then
                        ViewScales.Add(d, FormatScale(d))
                    End If
                    ' Only the first qualifying view sets ViewScale; later views still add their
                    ' scales but do not change it.
                    If Not MVFound AndAlso (Not (dv.DrawingViewType = 5 Or dv.DrawingViewType = 3) And Not dv.DisplayScale) Then
                        MVFound = True
                        ViewScale = d
                    End If
                    ReleaseCOM(dv)
                    dv = Nothing
                Next
            Catch ex As Exception

            End Try

        End If
        ' Releases a view left over when an exception interrupted the loop before its own release.
        ReleaseCOM(dv)
        ReleaseCOM(SheetViews)
        Return ViewScale
    End Function

    ''' <summary>
    ''' Factors above 1 become "n:1" and the others "1:n", with n rounded to two decimals. For
    ''' example, 2.5 gives "2.5:1", 0.3 gives 1/0.3 = 3.333, which is "1:3.33", and exactly 1 gives
    ''' "1:1". Zero or negative gives "???". The number becomes text by implicit conversion, so its
    ''' decimal separator follows the current culture.
    ''' </summary>
    Private Function FormatScale(ByVal ScaleFactor As Double) As String
        Dim ret As String
        Dim RoundNumeric As String


        If ScaleFactor > 1 Then
            RoundNumeric = Math.Round(ScaleFactor, 2)
            ret = RoundNumeric & ":1"
        ElseIf ScaleFactor <= 0 Then
            ret = "???"
        Else
            RoundNumeric = Math.Round(1 / ScaleFactor, 2)
            ret = "1:" & RoundNumeric
        End If
        Return ret
    End Function

    ''' <summary>
    ''' The main scale comes first. If the sheet had more than one distinct scale, the others follow
    ''' in parentheses in ascending factor order. For example, scales 0.5, 0.2 and 1 with main 0.5
    ''' give "1:2 ( 1:5 ; 1:1 )". With a single scale, only the main text is returned. A MainScale
    ''' of 0 matches no key, so every scale is listed after "???".
    ''' </summary>
    Private Function FormatScaleList(ByVal ViewScales As Dictionary(Of Double, String), ByVal MainScale As Double) As String
        Dim ret As String
        Dim VS As List(Of Double)
        Dim IsFirst As Boolean
        Dim i As Integer

        ret = ""

        VS = ViewScales.Keys.ToList()
        ' MainScale=ScaleFactor
        ret = FormatScale(MainScale)


        If (VS.Count > 1) Then
            ' IsFirst stays True until the first entry is written, so no " ; " comes before it.
            IsFirst = True
            VS.Sort()
            ret &= " ( "
            For i = 0 To VS.Count - 1
                ' The main scale is skipped here because it already heads the string.
                If (VS.Item(i) <> MainScale) Then
                    If (Not IsFirst) Then ret &= " ; "
                    ret &= ViewScales.Item(VS.Item(i))
                    IsFirst = False
                End If
            Next
            ret &= " )"
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Maps a sheet size option code to a paper size name, with each name covering two consecutive
    ''' codes as the pair comments show. -2 gives "Custom" and any unlisted code gives "?".
    ''' </summary>
    Private Function GetPapersizeName(ByVal SizeNumber As Integer) As String
        ' war Language independent
        Dim ret As String

        'SEConst.igSheetFormatSaveCustom, igSheetFormatSaveUnplotted = -2    ' Unknown, or don't save information     

        Select Case SizeNumber
            Case -2          ' Unknown, or don't save information    
                ret = "Custom"
            Case 22, 23      '  igSheetFormatSaveArchD, igSheetFormatSaveArchDo = 22, 23   
                ret = "Arch. D"
            Case 24, 25      '   igSheetFormatSaveArchE, igSheetFormatSaveArchEo = 24, 25   
                ret = "Arch. E"
            Case 12, 13      '        igSheetFormatSaveA, igSheetFormatSaveAo = 12, 13    
                ret = "A"
            Case 14, 15      '       igSheetFormatSaveB, igSheetFormatSaveBo = 14, 15    
                ret = "B"
            Case 16, 17      '       igSheetFormatSaveC, igSheetFormatSaveCo = 16, 17    
                ret = "C"
            Case 18, 19      '       igSheetFormatSaveD, igSheetFormatSaveDo = 18, 19    
                ret = "D"
            Case 20, 21      '       igSheetFormatSaveE, igSheetFormatSaveEo = 20, 21    
                ret = "E"
            Case 8, 9
                ret = "Com-10"
            Case 4, 5       '  igSheetFormatSaveExecutive, igSheetFormatSaveExecutivo = 4, 5
                ret = "Executive"
            Case 0, 1       '  igSheetFormatSaveFolio, igSheetFormatSaveFolioo = 0, 1
                ret = "Folio"
            Case 2, 3       '  igSheetFormatSaveLegal, igSheetFormatSaveLegalo = 2, 3
                ret = "Legal"
            Case 10, 11       '  igSheetFormatSaveMonarch, igSheetFormatSaveMonarcho = 10, 11
                ret = "Monarch"
            Case 6, 7       '  igSheetFormatSaveStatement, igSheetFormatSaveStatemento = 6, 7
                ret = "Statement"
            Case 36, 37      ' igSheetFormatSave_A0, igSheetFormatSave_A0o = 36, 37
                ret = "A0"
            Case 34, 35       ' igSheetFormatSave_A1, igSheetFormatSave_A1o = 34, 35
                ret = "A1"
            Case 32, 33       ' igSheetFormatSave_A2, igSheetFormatSave_A2o = 32, 33
                ret = "A2"
            Case 30, 31       ' igSheetFormatSave_A3, igSheetFormatSave_A3o = 30, 31
                ret = "A3"
            Case 28, 29       ' igSheetFormatSave_A4, igSheetFormatSave_A4o = 28, 29
                ret = "A4"
            Case 26, 27       ' igSheetFormatSave_A5 =  26, igSheetFormatSave_A5o = 27
                ret = "A5"
            Case 40, 41      '  igSheetFormatSave_B4, igSheetFormatSave_B4o = 40, 41
                ret = "B4"
            Case 38, 39      '  igSheetFormatSave_B5, igSheetFormatSave_B5o = 38, 39
                ret = "B5"
            Case 42, 43       ' igSheetFormatSave_C5, igSheetFormatSave_C5o = 42, 43
                ret = "C5"
            Case 44, 45      '  igSheetFormatSaveDL, igSheetFormatSaveDLo = 44, 45
                ret = "DL"
            Case 46, 47      '  igSheetFormatSaveQuatro, igSheetFormatSaveQuatroo = 46, 47
                ret = "Quatro"
            Case Else
                ret = "?"
        End Select
        Return ret
    End Function

End Module
