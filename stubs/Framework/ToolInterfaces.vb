' Stand-in for the tool framework's interfaces (the maker's library): the host framework loads a
' tool through IPBUToolInfo (what it is) and IPBUTool (its start, commands and end).
Imports System.Collections.ObjectModel

Namespace PBUTool.PBUToolInterfaces1

    Public Interface IPBUTool
        Function InitializeTool(Language As String, ByRef SEApplication As Object) As Boolean
        Function InitializeToolEx(Language As String, ByRef SEApplication As Object, GlobalPath As String) As Boolean
        Function TerminateTool() As Boolean
        Function GetCommandCount() As Integer
        Function GetCommandText(i As Short) As String
        Function GetCommandDescription(i As Short) As String
        Function GetCommandStatusBar(i As Short) As String
        Function GetCommandGroup(i As Short) As String
        Function GetCommandIconFile(i As Short) As String
        Function GetCommandStyle(i As Short) As Integer
        Function GetHelpContext(i As Short) As Integer
        Function GetHelpFile(i As Short) As String
        Sub SetHelpFile(HelpFile As String)
        Sub StartCommand(CmdIndex As Short, ByRef SEDocument As Object)
        Function GetUpdatedUICommand(i As Short) As Integer
        Function GetEnvironmentCommands(EnvCatid As String) As Collection(Of Integer)
    End Interface

    Public Interface IPBUToolInfo
        Function GetLanguage() As String
        Sub SetLanguage(Language As String)
        Function GetToolShortName() As String
        Function GetToolName() As String
        Function GetToolDescription() As String
        Function GetToolIndex() As Integer
        Function GetToolKey() As String
        Function GetToolSEVersion() As Integer
    End Interface

End Namespace
