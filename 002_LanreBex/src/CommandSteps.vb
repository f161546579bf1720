Namespace TC_CommandSteps

    ''' <summary>
    ''' The tool's commands: StartCommand runs one command from its start to its end, GetActivation
    ''' tells the host whether a command can start now (on drawings only).
    ''' </summary>
    Friend Class ToolCommands

        Friend Property HelpFile As String = ""
        ''' <summary>When True, GetUpdatedUICommand asks GetActivation instead of enabling every command.</summary>
        Friend Property TestActivation As Boolean = True
        ''' <summary>The command that is running, Nothing between commands.</summary>
        Friend ReadOnly Property ActiveCommand As CommandHandler

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Runs Command{i}Steps through a CommandHandler; command 1 is the one with a dialog.
        ''' </summary>
        Friend Sub StartCommand(ByVal CmdIndex As Short)
            Dim Steps As CommandSteps
            Select Case CmdIndex
                Case 0 : Steps = New Command0Steps()
                Case 1 : Steps = New Command1Steps()
                Case Else : Steps = New Command2Steps()
            End Select
            _ActiveCommand = New CommandHandler(New CommandDefinition(CmdIndex, CmdIndex = 1), Steps)
            Try
                _ActiveCommand.Run()
            Finally
                _ActiveCommand = Nothing
            End Try
        End Sub

        ''' <summary>1 (enabled) while a drawing is the active document, else 0.</summary>
        Friend Function GetActivation(ByVal i As Short, ByVal Application As SolidEdgeFramework_VALRETIA.Application) As Integer
            If Application IsNot Nothing AndAlso Application.ActiveDocumentType = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument Then
                Return 1
            End If
            Return 0
        End Function

    End Class

    ''' <summary>What a command is: its index and whether it works with a dialog.</summary>
    Friend Class CommandDefinition
        Friend ReadOnly CmdIndex As Short
        Friend ReadOnly DoDialog As Boolean

        Friend Sub New(ByVal CmdIndex As Short, ByVal DoDialog As Boolean)
            Me.CmdIndex = CmdIndex
            Me.DoDialog = DoDialog
        End Sub
    End Class

    ''' <summary>
    ''' One run of a command: its definition, its steps and the dialog the steps open.
    ''' </summary>
    Friend Class CommandHandler
        Friend ReadOnly CmdDefinition As CommandDefinition
        Friend ReadOnly Steps As CommandSteps
        Friend Dialog As Form

        Friend Sub New(ByVal CmdDefinition As CommandDefinition, ByVal Steps As CommandSteps)
            Me.CmdDefinition = CmdDefinition
            Me.Steps = Steps
        End Sub

        ''' <summary>
        ''' The first steps; a dialog they opened runs until its buttons close it; then the end.
        ''' </summary>
        Friend Sub Run()
            If Steps.InitFunctionSteps(Me) = CommandSteps.CommandStepsResult.ContinueCommand AndAlso Dialog IsNot Nothing Then
                Dialog.ShowDialog()
            End If
            Steps.TerminateFunction()
        End Sub
    End Class

    ''' <summary>
    ''' The steps of a command. The base shows the command's status text and keeps the running
    ''' command; each command does its work in InitFunctionSteps and cleans up in TerminateFunction.
    ''' </summary>
    Friend MustInherit Class CommandSteps

        Friend Enum CommandStepsResult
            ContinueCommand
            AbortCommand
        End Enum

        Protected _StatusText As String = ""

        Friend Property CurrentCommand As CommandHandler

        Friend Overridable Function InitFunctionSteps(ByVal TCInfo As CommandHandler) As CommandStepsResult
            Dim RC As Integer
            CurrentCommand = TCInfo
            _StatusText = VALRETIATool.ToolNls.GetNLString("Cmd" & (TCInfo.CmdDefinition.CmdIndex + 1) & ".CmdStatusText", RC)
            ToolBase.SetStatusBar(VALRETIATool.SEApplication, _StatusText)
            Return CommandStepsResult.ContinueCommand
        End Function

        ''' <summary>The command stops taking input; the base holds nothing to give back.</summary>
        Friend Overridable Sub DeactivateFunction()
        End Sub

        Friend Overridable Sub TerminateFunction()
            CurrentCommand = Nothing
        End Sub

    End Class

End Namespace
