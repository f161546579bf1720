''' <summary>
''' Draws the tolerance table on the active draft sheet in a single step, with no dialog. Once the
''' base initialisation lets the command continue, it sets up the table objects, builds the table
''' properties, draws the table and saves the preferences it used. The command continues whenever
''' the base allows it, even on a document that is not a draft or on a sheet that may not carry the
''' table. Terminating clears the status bar and deactivates, then releases the table objects before
''' the base terminates.
''' </summary>
Friend Class Command0Steps
    Inherits CommandSteps

    Public Sub New()
    End Sub

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandSteps.CommandStepsResult
        Dim SaveLocation As TolTabelle.EPasTabSaveLocation
        ' Everything below depends on the base result; any result other than ContinueCommand is
        ' returned unchanged at the end.
        Dim Result As CommandSteps.CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)
        If Result = CommandSteps.CommandStepsResult.ContinueCommand Then
            If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
                TolTabelle.InitObjects()
                If TolTabelle.IsSheetAllowedForPMTable() Then
                    Dim SavedPrefs As TolTablePreferences
                    Dim TabProps As TolTableProperties
                    SavedPrefs = TolTabelle.GetSavedPassTabAttributes(SaveLocation)
                    ' Example: with nothing saved and global preferences present, the properties
                    ' come from the global configuration; with nothing saved and none present,
                    ' they come from default preferences. Saved attributes are used as they are,
                    ' without the width and height corrections below.
                    If SaveLocation = TolTabelle.EPasTabSaveLocation.NotFound Then
                        If VALRETIATool.ToolOptions.HasGlobalPrefs Then
                            TabProps = New TolTableProperties(VALRETIATool.ToolOptions.GlobalConfig)
                        Else
                            TabProps = New TolTableProperties(New TolTablePreferences())
                        End If
                        TolTabelle.CorrectColWiths(TabProps, TolTabelle.SETable.HeaderTexts)
                        TolTabelle.CorrectRowHeight(TabProps)
                    Else
                        TabProps = New TolTableProperties(SavedPrefs)
                    End If
                    ' The option is set before drawing so that the draw call sees it.
                    TolTabelle.PositionOption = TolTableProperties.TablePositionOption.FindExistingTablePosition
                    TolTabelle.PasTab_Zeichnen(TabProps, Nothing)
                    ' Because the preferences just drawn are saved, the next run finds saved
                    ' attributes and skips the defaults path.
                    TolTabelle.SavePassTabAttributes(TabProps.TablePreferences, False)
                End If
                _StatusText = ""
                ToolBase.SetStatusBar(VALRETIATool.SEApplication, _StatusText)
            End If
            Return CommandSteps.CommandStepsResult.ContinueCommand
        End If
        Return Result
    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        ToolBase.SetStatusBar(VALRETIATool.SEApplication, _StatusText)
        MyBase.DeactivateFunction()
        TolTabelle.ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub

End Class
