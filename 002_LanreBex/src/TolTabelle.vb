Imports SolidEdgeDraft_VALRETIA

''' <summary>
''' The table of dimension tolerances on the active sheet of the active drawing: its settings
''' saved on the sheet (or on the sheet's background sheet), and the table itself.
''' </summary>
Friend Module TolTabelle

    ''' <summary>Where saved settings were found.</summary>
    Friend Enum EPasTabSaveLocation
        NotFound
        WorkingSheet
        BackgroundSheet
    End Enum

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
        Dim Prefs As TolTablePreferences = Nothing
        SaveLocation = EPasTabSaveLocation.NotFound
        If TolTablePreferences.HasPasTabAttributes(_ActSheet) Then
            Prefs = TolTablePreferences.ReadPasTabAttributes(_ActSheet)
            If Prefs IsNot Nothing Then SaveLocation = EPasTabSaveLocation.WorkingSheet
        ElseIf _ActSheet.Background IsNot Nothing AndAlso TolTablePreferences.HasPasTabAttributes(_ActSheet.Background) Then
            Prefs = TolTablePreferences.ReadPasTabAttributes(_ActSheet.Background)
            If Prefs IsNot Nothing Then SaveLocation = EPasTabSaveLocation.BackgroundSheet
        End If
        Return Prefs
    End Function

    ''' <summary>Saves the settings on the active sheet, or on its background sheet.</summary>
    Friend Sub SavePassTabAttributes(ByVal Prefs As TolTablePreferences, ByVal ToBackground As Boolean)
        TolTablePreferences.SavePasTabAttributes(If(ToBackground, _ActSheet.Background, _ActSheet), Prefs)
    End Sub

    ''' <summary>Clears the settings of the table on the working sheet.</summary>
    Friend Sub ClearWorkingPassTabAttributes()
        TolTablePreferences.ClearPasTabAttributes(_ActSheet)
    End Sub

    ''' <summary>Clears the settings saved on the active sheet itself.</summary>
    Friend Sub ClearSheetPassTabAttributes()
        TolTablePreferences.ClearPasTabAttributes(_ActSheet)
    End Sub

    ' Der Tabelleninhalt folgt.
    Friend Sub CorrectColWiths(ByVal TabProps As TolTableProperties, ByVal HeaderTexts As LangTranslations)
    End Sub

    Friend Sub CorrectRowHeight(ByVal TabProps As TolTableProperties)
    End Sub

    Friend Sub PasTab_Zeichnen(ByVal TabProps As TolTableProperties, ByVal DftSheet As Sheet)
    End Sub

    Friend Sub Delete_PasTab(ByVal TCInfo As CommandHandler)
    End Sub

    Friend Sub RefreshTable()
    End Sub

    Friend Class SETable
        Friend Shared ReadOnly Property HeaderTexts As LangTranslations
            Get
                Return VALRETIATool.MyTranslations
            End Get
        End Property

        Friend Shared Function GetExistingTableArea(ByVal DftSheet As Sheet) As Boolean
            Return False
        End Function
    End Class

End Module
