''' <summary>
''' Removes the tolerance table from the active draft sheet. On an allowed sheet it deletes the
''' table, calls ClearWorkingPassTabAttributes and asks the sheet window to redraw, ignoring a
''' failure such as an active window that is not a sheet window. On any other sheet it only calls
''' ClearSheetPassTabAttributes. It continues whenever the base initialisation allows.
''' </summary>
Friend Class Command2Steps
    Inherits CommandSteps

    Public Sub New()
    End Sub

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandSteps.CommandStepsResult
        Dim Result As CommandSteps.CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)
        If Result = CommandSteps.CommandStepsResult.ContinueCommand Then
            If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
                TolTabelle.InitObjects()
                If TolTabelle.IsSheetAllowedForPMTable() Then
                    TolTabelle.Delete_PasTab(TCInfo)
                    TolTabelle.ClearWorkingPassTabAttributes()
                    Try
                        CType(VALRETIATool.SEApplication.ActiveWindow, SolidEdgeDraft_VALRETIA.SheetWindow).Update()
                    Catch ex As Exception
                    End Try
                Else
                    TolTabelle.ClearSheetPassTabAttributes()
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
