''' <summary>
''' Prepares the tolerance table for interactive editing. When the command definition asks for a
''' dialog, a new frmMain is created first, and a failure there is ignored. On an allowed draft
''' sheet it fills two property objects: StoredTabAttributes, loaded from the saved attributes, the
''' global configuration or defaults, and DisplayedTabAttributes, which alone is passed to the width
''' and height corrections. On a sheet that may not carry the table, a message is shown and the
''' command is aborted. Terminating drops both objects, then closes and disposes the dialog before
''' the table objects are released.
''' </summary>
Friend Class Command1Steps
    Inherits CommandSteps

    ''' <summary>
    ''' Both fields stay Nothing until InitFunctionSteps reaches an allowed draft sheet, and
    ''' TerminateFunction sets them back to Nothing.
    ''' </summary>
    Private _StoredTabAttributes As TolTableProperties
    Private _DisplayedTabAttributes As TolTableProperties

    Public Sub New()
    End Sub

    Friend Property StoredTabAttributes() As TolTableProperties
        Get
            Return _StoredTabAttributes
        End Get
        Set(ByVal value As TolTableProperties)
            _StoredTabAttributes = value
        End Set
    End Property

    Friend Property DisplayedTabAttributes() As TolTableProperties
        Get
            Return _DisplayedTabAttributes
        End Get
        Set(ByVal value As TolTableProperties)
            _DisplayedTabAttributes = value
        End Set
    End Property

    Friend Overrides Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandSteps.CommandStepsResult
        Dim SaveLocation As TolTabelle.EPasTabSaveLocation
        Dim Result As CommandSteps.CommandStepsResult = MyBase.InitFunctionSteps(TCInfo)
        Dim SavedPrefs As TolTablePreferences
        ' The dialog is created before the base result and the sheet are checked, so it exists
        ' even when the command stops; TerminateFunction disposes it whenever DoDialog is set.
        If TCInfo.CmdDefinition.DoDialog Then
            Try
                TCInfo.Dialog = New frmMain()
            Catch ex As Exception
            End Try
        End If
        If Result = CommandSteps.CommandStepsResult.ContinueCommand Then
            If VALRETIATool.SEApplication.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
                TolTabelle.InitObjects()
                If TolTabelle.IsSheetAllowedForPMTable() Then
                    SavedPrefs = TolTabelle.GetSavedPassTabAttributes(SaveLocation)
                    ' Only new properties are corrected: the displayed object is built from the
                    ' stored object's preferences and then fitted to the header texts and the row
                    ' height.
                    If SaveLocation = TolTabelle.EPasTabSaveLocation.NotFound Then
                        If VALRETIATool.ToolOptions.HasGlobalPrefs Then
                            StoredTabAttributes = New TolTableProperties(VALRETIATool.ToolOptions.GlobalConfig)
                        Else
                            StoredTabAttributes = New TolTableProperties(New TolTablePreferences())
                        End If
                        DisplayedTabAttributes = New TolTableProperties(StoredTabAttributes.TablePreferences)
                        TolTabelle.CorrectColWiths(DisplayedTabAttributes, TolTabelle.SETable.HeaderTexts)
                        TolTabelle.CorrectRowHeight(DisplayedTabAttributes)
                    Else
                        ' With saved attributes, both objects come from the same saved
                        ' preferences, and instead of corrections the area of the table already on
                        ' the active sheet is read.
                        StoredTabAttributes = New TolTableProperties(SavedPrefs)
                        DisplayedTabAttributes = New TolTableProperties(SavedPrefs)
                        Dim DraftDoc As SolidEdgeDraft_VALRETIA.DraftDocument = Nothing
                        Dim ActSheet As SolidEdgeDraft_VALRETIA.Sheet = Nothing
                        Try
                            DraftDoc = CType(VALRETIATool.SEApplication.ActiveDocument, SolidEdgeDraft_VALRETIA.DraftDocument)
                            ActSheet = DraftDoc.ActiveSheet
                            ' Reads the area of the table already on the sheet. A failure is
                            ' ignored, and the sheet and document references are released in any
                            ' case.
                            TolTabelle.SETable.GetExistingTableArea(ActSheet)
                        Catch ex As Exception
                        Finally
                            ToolBase.ReleaseCOM(ActSheet)
                            ToolBase.ReleaseCOM(DraftDoc)
                        End Try
                    End If
                Else
                    ' Unlike the draw and delete commands, this command ends with AbortCommand on
                    ' a disallowed sheet.
                    MsgBox("BG Sheet not allowed")
                    Return CommandSteps.CommandStepsResult.AbortCommand
                End If
            End If
            ' This is also reached when the active document is not a draft, and both property
            ' objects are then left Nothing.
            Return CommandSteps.CommandStepsResult.ContinueCommand
        End If
        Return Result
    End Function

    Friend Overrides Sub TerminateFunction()
        _StatusText = ""
        ToolBase.SetStatusBar(VALRETIATool.SEApplication, _StatusText)
        StoredTabAttributes = Nothing
        DisplayedTabAttributes = Nothing
        MyBase.DeactivateFunction()
        ' The form is detached from its parent, and the host gets two idle passes before the form
        ' is closed and disposed; clearing the reference lets the next start create a new form.
        If CurrentCommand.CmdDefinition.DoDialog Then
            DialogPosition.RemoveFormFromParent(CurrentCommand.Dialog)
            VALRETIATool.SEApplication.DoIdle()
            VALRETIATool.SEApplication.DoIdle()
            CurrentCommand.Dialog.Close()
            CurrentCommand.Dialog.Dispose()
            CurrentCommand.Dialog = Nothing
        End If
        TolTabelle.ReleaseObjects()
        MyBase.TerminateFunction()
    End Sub

End Class
