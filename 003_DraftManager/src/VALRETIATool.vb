Imports System.Collections.ObjectModel
Imports PBUTool.PBUToolInterfaces1

''' <summary>
''' Entry point for the hosting framework. Its one command lists the models of the active assembly
''' with item id, revision, status, checkout and the drawings that use them, in the application's
''' data-management mode.
''' </summary>
Public Class VALRETIATool
    Implements IPBUTool

    ''' <summary>
    ''' InitializeToolEx sets this and TerminateTool clears it. It is Nothing when the host passes
    ''' an object that is not this application type, and SE_Teamcenter.CachePath depends on it.
    ''' </summary>
    Private Shared _SEApplication As SolidEdgeFramework_VALRETIA.Application
    Friend Shared ReadOnly Property SEApplication() As SolidEdgeFramework_VALRETIA.Application
        Get
            Return _SEApplication
        End Get
    End Property

    ''' <summary>
    ''' TerminateTool doesn't clear this, so texts stay readable after termination.
    ''' </summary>
    Private Shared _Nls As VALRETIA.Framework.Text.NLS
    Friend Shared ReadOnly Property ToolNls() As VALRETIA.Framework.Text.NLS
        Get
            Return _Nls
        End Get
    End Property

    ''' <summary>
    ''' This holds text, tooltip, status text and group of the single command, in that order. It is
    ''' Nothing before initialization and after termination, and GetCommandCount then reports no
    ''' commands.
    ''' </summary>
    Private _CommandTexts As String() = Nothing
    Private _HelpFile As String = ""

    Public Function InitializeTool(ByVal Language As String, ByRef SEApplication As Object) As Boolean Implements IPBUTool.InitializeTool
        Return InitializeToolEx(Language, SEApplication, "")
    End Function

    ''' <summary>
    ''' The tool needs no global preferences. False when no language file loaded.
    ''' </summary>
    Public Function InitializeToolEx(ByVal Language As String, ByRef SEApplication As Object, ByVal GlobalPath As String) As Boolean Implements IPBUTool.InitializeToolEx
        _SEApplication = TryCast(SEApplication, SolidEdgeFramework_VALRETIA.Application)
        ' An empty language becomes en-US. LoadNls itself falls back to en-US when the culture's
        ' file fails.
        _Nls = VALRETIAToolInfo.LoadNls(If(Language = "", "en-US", Language))
        _CommandTexts = {_Nls.GetNLString("Cmd1.CmdText"), _Nls.GetNLString("Cmd1.CmdToolTip"), _Nls.GetNLString("Cmd1.CmdStatusText"), _Nls.GetNLString("Cmd1.CmdGroup")}
        ' The command texts are already set when this returns False.
        Return _Nls.LastError = ""
    End Function

    Public Function TerminateTool() As Boolean Implements IPBUTool.TerminateTool
        _CommandTexts = Nothing
        _SEApplication = Nothing
        Return True
    End Function

    Public Function GetCommandCount() As Integer Implements IPBUTool.GetCommandCount
        Return If(_CommandTexts Is Nothing, 0, 1)
    End Function

    ''' <summary>
    ''' The index is ignored because there is only one command. These getters read _CommandTexts, so
    ''' they are only valid while GetCommandCount returns 1.
    ''' </summary>
    Public Function GetCommandText(ByVal i As Short) As String Implements IPBUTool.GetCommandText
        Return _CommandTexts(0)
    End Function
    Public Function GetCommandDescription(ByVal i As Short) As String Implements IPBUTool.GetCommandDescription
        Return _CommandTexts(1)
    End Function
    Public Function GetCommandStatusBar(ByVal i As Short) As String Implements IPBUTool.GetCommandStatusBar
        Return _CommandTexts(2)
    End Function
    Public Function GetCommandGroup(ByVal i As Short) As String Implements IPBUTool.GetCommandGroup
        Return _CommandTexts(3)
    End Function
    Public Function GetCommandIconFile(ByVal i As Short) As String Implements IPBUTool.GetCommandIconFile
        Return ""
    End Function
    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements IPBUTool.GetCommandStyle
        Return 0
    End Function
    Public Function GetHelpContext(ByVal i As Short) As Integer Implements IPBUTool.GetHelpContext
        ' Help contexts are one-based: command 0 maps to context 1.
        Return i + 1
    End Function
    Public Function GetHelpFile(ByVal i As Short) As String Implements IPBUTool.GetHelpFile
        Return _HelpFile
    End Function
    Public Sub SetHelpFile(ByVal HelpFile As String) Implements IPBUTool.SetHelpFile
        _HelpFile = HelpFile
    End Sub

    ''' <summary>
    ''' Command 0 on an assembly shows its models and their drawings; anything else does nothing.
    ''' </summary>
    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements IPBUTool.StartCommand
        Dim TopDoc = TryCast(SEDocument, SolidEdgeAssembly_VALRETIA.AssemblyDocument)
        ' Any other index, or a document that is not an assembly, returns without doing anything.
        If CmdIndex <> 0 OrElse TopDoc Is Nothing Then Exit Sub
        ' This uses the document's own application, not the stored _SEApplication.
        Dim Elements = DraftList.BuildElementData(TopDoc.Application, TopDoc)
        ' The title is built from the document name and a mode text keyed "Mode." plus the integer
        ' of the managed mode. Using disposes the dialog once the modal run ends.
        Using Dlg As New DraftManagerDialog(Elements, _Nls.GetNLString("Dialog.Title", 0, TopDoc.Name, _Nls.GetNLString("Mode." & CInt(DraftList.GetManagedMode(TopDoc.Application)))))
            Dlg.ShowDialog()
        End Using
    End Sub

    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements IPBUTool.GetUpdatedUICommand
        ' Every index gets 1.
        Return 1
    End Function

    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer) Implements IPBUTool.GetEnvironmentCommands
        ' Command 0 is offered in every environment whatever EnvCatid is, and StartCommand then
        ' ignores documents that are not assemblies.
        Return New Collection(Of Integer) From {0}
    End Function

End Class
