' Exposes the tolerance-table tool to a host tool framework through IPBUTool, and holds the shared
' state that the command classes read: the host application, the options, the language texts and
' the commands. One of the three Initialize entry points must run first. It wraps the add-in or
' application, checks the host version, loads the texts, options and header translations, fills
' three command slots and one environment entry, and builds ToolCommands when the commands are
' unlocked. After that, the getters serve the slot texts by index 0 to 2, StartCommand hands a
' command to ToolCommands, and an application event refreshes the table after two host commands.
' TerminateTool drops most of this state.
Imports log4net
Imports System.Reflection
Imports System.Collections.ObjectModel
Imports PBUTool.PBUToolInterfaces1
Imports LanreBex.TC_CommandSteps

Public Class VALRETIATool
    Implements IPBUTool

#Region "Private Variables"
    ''' <summary>
    ''' Set only in Initialize; CheckSEVersion and the event handler write through it.
    ''' </summary>
    Private logger As log4net.ILog = Nothing

    ''' <summary>
    ''' True only after an Initialize with no language-text errors and with the commands unlocked;
    ''' SetHelpFile relies on it to know that _MyCommands exists.
    ''' </summary>
    Private _IsInitialized As Boolean = False
    ''' <summary>
    ''' The commands are unlocked when there is no application, or when the application passes the
    ''' exact version check; global options without preferences lock them again. While they are
    ''' locked, StartCommand does nothing and GetUpdatedUICommand returns 0.
    ''' </summary>
    Private _CommandsUnlocked As Boolean = False

    Private _HelpFile As String = ""

    ''' <summary>
    ''' Each array has three slots, index 0 to 2, filled from the Cmd1, Cmd2 and Cmd3 keys in that
    ''' order.
    ''' </summary>
    Private _CommandTexts(2) As String
    Private _CommandToolTips(2) As String
    Private _CommandStatusTexts(2) As String
    Private _CommandGroups(2) As String
    Private _CommandIcons(2) As String
    Private _CommandStyles(2) As Integer

    ''' <summary>
    ''' Pairs an environment category id, stored in lower case, with the command indexes offered in
    ''' that environment.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String ' VALRETIAStart.VALRETIAStartInterfaces1.SE_EnvCategories
        Friend CommandIdxs As Collection(Of Integer)
    End Structure
    ''' <summary>
    ''' Initialize shrinks this array to a single entry that lists all three commands.
    ''' </summary>
    Private _Environments(2) As strucEnvCommands

    ''' <summary>
    ''' The command step classes reach these shared fields through the read-only properties below;
    ''' they are shared, so every instance sees the same values.
    ''' </summary>
    Private Shared _SEApplication As SolidEdgeFramework_VALRETIA.Application
    Private Shared _SolidAddin As SolidEdgeAddin
    Private Shared _SolidEdgeVersion As Integer
    Private Shared _SolidEdgeMPack As Integer

    ''' <summary>
    ''' Declared WithEvents, so EdgeAppEvents_AfterCommandRun is hooked as soon as the field is
    ''' assigned, which Initialize does only after a passed version check.
    ''' </summary>
    Private WithEvents _EdgeAppEvents As SolidEdgeFramework_VALRETIA.ISEApplicationEvents_Event

    Private Shared _MyCommands As ToolCommands

    Friend Shared ReadOnly Property SEApplication() As SolidEdgeFramework_VALRETIA.Application
        Get
            Return _SEApplication
        End Get
    End Property

    Friend Shared ReadOnly Property SolidEdgeMPack() As Integer
        Get
            Return _SolidEdgeMPack
        End Get
    End Property

    Private Shared _Nls As VALRETIA.Framework.Text.NLS
    Friend Shared ReadOnly Property ToolNls() As VALRETIA.Framework.Text.NLS
        Get
            Return _Nls
        End Get
    End Property

    Private Shared _ToolOptions As MyProgramOptions
    Friend Shared ReadOnly Property ToolOptions() As MyProgramOptions
        Get
            Return _ToolOptions
        End Get
    End Property

    Friend Shared ReadOnly Property MyCommands() As ToolCommands
        Get
            Return _MyCommands
        End Get
    End Property

    Private Shared _Translations As LangTranslations
    Friend Shared ReadOnly Property MyTranslations() As LangTranslations
        Get
            Return _Translations
        End Get
    End Property


#End Region

    Private SE_Teamcenter As Object

#Region "IPBUTool Interface"

    Private _culture As String
    ''' <summary>
    ''' A null application and an object of the wrong type both reach Initialize as Nothing,
    ''' together with an empty global path.
    ''' </summary>
    Public Function InitializeTool(ByVal Language As String, ByRef SEApplication As Object) As Boolean Implements IPBUTool.InitializeTool
        If SEApplication Is Nothing Then
            Return Initialize(Language, Nothing, Nothing, "")
        Else
            Return Initialize(Language, Nothing, TryCast(SEApplication, SolidEdgeFramework_VALRETIA.Application), "")
        End If
    End Function

    ''' <summary>
    ''' When the application is Nothing, the given GlobalPath is not passed on, so loading then goes
    ''' on only if options remain from an earlier start.
    ''' </summary>
    Public Function InitializeToolEx(ByVal Language As String, ByRef SEApplication As Object, ByVal GlobalPath As String) As Boolean Implements IPBUTool.InitializeToolEx
        If SEApplication Is Nothing Then
            Return Initialize(Language, Nothing, Nothing, "")
        Else
            Return Initialize(Language, Nothing, TryCast(SEApplication, SolidEdgeFramework_VALRETIA.Application), GlobalPath)
        End If
    End Function

    ''' <summary>
    ''' No application is passed, so the commands are unlocked and the add-in alone supplies the
    ''' version; with an empty global path, the start returns False unless options exist from an
    ''' earlier start.
    ''' </summary>
    Public Function InitializeToolBySEAddin(ByVal Language As String, ByVal SEAddIn As SolidEdgeFramework_VALRETIA.AddIn, ByVal dummy As Object) As Boolean
        Return Initialize(Language, SEAddIn, Nothing, "")
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: add-in wrapper and version, version check, language,
    ''' options, translations, command texts, environments, commands. A text error does not stop the
    ''' run; it only makes the final result False.
    ''' </summary>
    Private Function Initialize(ByVal Language As String, ByVal SEAddin As SolidEdgeFramework_VALRETIA.AddIn, ByVal SEAppl As Object, ByVal GlobalPath As String) As Boolean

        Dim RC As Integer
        Dim FoundError As Boolean = False

        logger = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        _SEApplication = TryCast(SEAppl, SolidEdgeFramework_VALRETIA.Application)
        ' The wrapper is built from the add-in when one is given, otherwise from the application,
        ' which may be Nothing; the version numbers are then read from the wrapper.
        If Not SEAddin Is Nothing Then
            _SolidAddin = New MyAddin(SEAddin)
        Else
            _SolidAddin = New SolidEdgeAddin(_SEApplication)
        End If
        Call GetAppVersion(_SolidAddin)
        Try
            _SEApplication = CType(SEAppl, SolidEdgeFramework_VALRETIA.Application)
        Catch ex As Exception
        End Try

        If _SEApplication Is Nothing Then
            _CommandsUnlocked = True
        Else
            _CommandsUnlocked = CheckSEVersion(_SEApplication, 110, 110)
            If _CommandsUnlocked Then
                _EdgeAppEvents = _SEApplication.ApplicationEvents
            End If
        End If

        ' The language object is created only once and kept across starts.
        If _Nls Is Nothing Then
            _Nls = New VALRETIA.Framework.Text.NLS
        End If
        If Language = "" Then
            _culture = "en-US"
        Else
            _culture = Language
        End If
        ' SetMyLanguage returns the language the text object ended up with; an empty result counts
        ' as an error but does not stop loading.
        If SetMyLanguage(_culture) = "" Then
            FoundError = True
        End If


        If GlobalPath <> "" Then
            ' With a global path the options are reloaded on every start; missing global
            ' preferences lock the commands and show a message, but the texts are still loaded.
            _ToolOptions = New MyProgramOptions(GlobalPath)
            If Not _ToolOptions.HasGlobalPrefs Then
                _CommandsUnlocked = False
                MsgBox(_Nls.GetNLString("MessageText.ErrorPreferenceFile", RC, _ToolOptions.GlobalPrefsError), MsgBoxStyle.Exclamation, "ClsTab")
            End If
        Else

            ' With an application and no GlobalPath, loading stops here before any command text is
            ' read. Without one it stops as well unless an earlier start made the options.
            If Not _SEApplication Is Nothing Or _ToolOptions Is Nothing Then
                Return False
            End If
        End If

        ' _ToolOptions is set at this point, either by the GlobalPath branch or by an earlier
        ' start.
        _Translations = ToolTranslations.InitTranslationFile(_ToolOptions.GlobalPath, "ClsTab_HEADERS")

        ' Each key is read and then checked through the same RC; a failure shows a message and
        ' sets FoundError, but reading goes on, so every bad key is reported in a single start.
        _CommandTexts(0) = _Nls.GetNLString("Cmd1.CmdText", RC)
        ShowLangFileError(RC, "Cmd1.CmdText", FoundError)
        _CommandToolTips(0) = _Nls.GetNLString("Cmd1.CmdToolTip", RC)
        ShowLangFileError(RC, "Cmd1.CmdToolTip", FoundError)
        _CommandStatusTexts(0) = _Nls.GetNLString("Cmd1.CmdStatusText", RC)
        ShowLangFileError(RC, "Cmd1.CmdStatusText", FoundError)
        _CommandGroups(0) = _Nls.GetNLString("Cmd1.CmdGroup", RC)
        ShowLangFileError(RC, "Cmd1.CmdGroup", FoundError)
        _CommandIcons(0) = _Nls.GetNLString("Cmd1.CmdIcon", RC)
        ShowLangFileError(RC, "Cmd1.CmdIcon", FoundError)
        _CommandStyles(0) = _Nls.GetNLInt("Cmd1.CmdStyle", RC)
        ShowLangFileError(RC, "Cmd1.CmdStyle", FoundError)

        _CommandTexts(1) = _Nls.GetNLString("Cmd2.CmdText", RC)
        ShowLangFileError(RC, "Cmd2.CmdText", FoundError)
        _CommandToolTips(1) = _Nls.GetNLString("Cmd2.CmdToolTip", RC)
        ShowLangFileError(RC, "Cmd2.CmdToolTip", FoundError)
        _CommandStatusTexts(1) = _Nls.GetNLString("Cmd2.CmdStatusText", RC)
        ShowLangFileError(RC, "Cmd2.CmdStatusText", FoundError)
        _CommandGroups(1) = _Nls.GetNLString("Cmd2.CmdGroup", RC)
        ShowLangFileError(RC, "Cmd2.CmdGroup", FoundError)
        _CommandIcons(1) = _Nls.GetNLString("Cmd2.CmdIcon", RC)
        ShowLangFileError(RC, "Cmd2.CmdIcon", FoundError)
        _CommandStyles(1) = _Nls.GetNLInt("Cmd2.CmdStyle", RC)
        ShowLangFileError(RC, "Cmd2.CmdStyle", FoundError)

        _CommandTexts(2) = _Nls.GetNLString("Cmd3.CmdText", RC)
        ShowLangFileError(RC, "Cmd3.CmdText", FoundError)
        _CommandToolTips(2) = _Nls.GetNLString("Cmd3.CmdToolTip", RC)
        ShowLangFileError(RC, "Cmd3.CmdToolTip", FoundError)
        _CommandStatusTexts(2) = _Nls.GetNLString("Cmd3.CmdStatusText", RC)
        ShowLangFileError(RC, "Cmd3.CmdStatusText", FoundError)
        _CommandGroups(2) = _Nls.GetNLString("Cmd3.CmdGroup", RC)
        ShowLangFileError(RC, "Cmd3.CmdGroup", FoundError)
        _CommandIcons(2) = _Nls.GetNLString("Cmd3.CmdIcon", RC)
        ShowLangFileError(RC, "Cmd3.CmdIcon", FoundError)
        _CommandStyles(2) = _Nls.GetNLInt("Cmd3.CmdStyle", RC)
        ShowLangFileError(RC, "Cmd3.CmdStyle", FoundError)

        ' ReDim without Preserve replaces the array with one empty entry, which is filled next.
        ReDim _Environments(0)

        ' The id is lower-cased because GetEnvironmentCommands compares it with the lower-cased
        ' argument.
        _Environments(0).EnvCatid = "{08244193-B78D-11D2-9216-00C04F79BE98}".ToLower
        _Environments(0).CommandIdxs = New Collection(Of Integer)
        _Environments(0).CommandIdxs.Add(0)
        _Environments(0).CommandIdxs.Add(1)
        _Environments(0).CommandIdxs.Add(2)

        ' The commands object is built only when the commands are unlocked; StartCommand creates
        ' it if a start returned before this point.
        If _CommandsUnlocked Then
            _MyCommands = New ToolCommands
            MyCommands.HelpFile = _HelpFile
        End If

        'For Debug
        VALRETIA.Framework.IO.VALRETIAIndentConverter.Indent = 2
        logger.Debug("Start VALRETIA Tool")
        logger.Debug("global options : " & _ToolOptions.GlobalConfigFilename)
        logger.Debug("private options: " & _ToolOptions.PrivatePrefsFilename)
        'end

        VALRETIA.Framework.IO.VALRETIAIndentConverter.Indent = 0

        ' Example: all texts found but a failed version check gives False, and so does an unlocked
        ' start with one missing key.
        _IsInitialized = (Not FoundError) And _CommandsUnlocked

        Return _IsInitialized
    End Function

    ''' <summary>
    ''' Clear Resources
    ''' </summary>
    Public Function TerminateTool() As Boolean Implements IPBUTool.TerminateTool
        ' User changes are saved before any reference is dropped; a start without a global path
        ' made no options object. Afterwards GetCommandCount returns 0.
        If _ToolOptions IsNot Nothing Then _ToolOptions.SaveMyUserChanges()
        _CommandTexts = Nothing
        _CommandToolTips = Nothing
        _CommandStatusTexts = Nothing
        _CommandGroups = Nothing
        _CommandIcons = Nothing
        _CommandStyles = Nothing
        Dim i As Integer
        For i = 0 To _Environments.Length - 1
            _Environments(i).CommandIdxs = Nothing
        Next
        _Environments = Nothing
        _Nls = Nothing
        ' Only the event source is released as a COM object; the options, translations and add-in
        ' wrapper stay set, which lets a later start without a global path continue.
        ToolBase.ReleaseCOM(_EdgeAppEvents)
        _SEApplication = Nothing
        _MyCommands = Nothing
        _IsInitialized = False

        Return True
    End Function

    ''' <summary>
    ''' Returns three both before and after Initialize, because the arrays are created with the
    ''' fields; it returns 0 only after TerminateTool.
    ''' </summary>
    Public Function GetCommandCount() As Integer Implements IPBUTool.GetCommandCount
        If _CommandTexts Is Nothing Then
            GetCommandCount = 0
        Else
            GetCommandCount = _CommandTexts.Length
        End If
    End Function

    ''' <summary>
    ''' Indexes 0 to 2 select Cmd1 to Cmd3; each getter reads its slot directly, so other indexes
    ''' fall outside the arrays.
    ''' </summary>
    Public Function GetCommandText(ByVal i As Short) As String Implements IPBUTool.GetCommandText
        GetCommandText = _CommandTexts(i)
    End Function
    Public Function GetCommandDescription(ByVal i As Short) As String Implements IPBUTool.GetCommandDescription
        GetCommandDescription = _CommandToolTips(i)
    End Function
    Public Function GetCommandStatusBar(ByVal i As Short) As String Implements IPBUTool.GetCommandStatusBar
        GetCommandStatusBar = _CommandStatusTexts(i)
    End Function
    Public Function GetCommandGroup(ByVal i As Short) As String Implements IPBUTool.GetCommandGroup
        GetCommandGroup = _CommandGroups(i)
    End Function
    Public Function GetCommandIconFile(ByVal i As Short) As String Implements IPBUTool.GetCommandIconFile
        GetCommandIconFile = _CommandIcons(i)
    End Function
    Public Function GetCommandStyle(ByVal i As Short) As Integer Implements IPBUTool.GetCommandStyle
        GetCommandStyle = _CommandStyles(i)
    End Function

    Public Function GetHelpContext(ByVal i As Short) As Integer Implements IPBUTool.GetHelpContext
        ' Example: command index 0 has help context 1, and index 2 has context 3.
        GetHelpContext = i + 1
    End Function

    Public Function GetHelpFile(ByVal i As Short) As String Implements IPBUTool.GetHelpFile
        Return _HelpFile
    End Function

    ''' <summary>
    ''' Before initialisation the file name is only stored; Initialize and StartCommand copy
    ''' _HelpFile into the commands object when they run.
    ''' </summary>
    Public Sub SetHelpFile(ByVal HelpFile As String) Implements IPBUTool.SetHelpFile
        _HelpFile = HelpFile
        If _IsInitialized Then
            _MyCommands.HelpFile = _HelpFile
        End If
    End Sub

    Public Sub StartCommand(ByVal CmdIndex As Short, ByRef SEDocument As Object) Implements IPBUTool.StartCommand
        If Not _CommandsUnlocked Then Exit Sub
        ' Only indexes 0 to 2 exist, matching the three command slots.
        If CmdIndex >= 3 Then Exit Sub

        If SEDocument Is Nothing Then
            ' Eigentlich wäre hier ein Error
            MsgBox("Keine Referenz auf SE Dokument")

        Else
            ' The commands object is created here if Initialize did not create it, and the help
            ' file is passed on with every start.
            If _MyCommands Is Nothing Then _MyCommands = New ToolCommands
            _MyCommands.HelpFile = _HelpFile
            _MyCommands.StartCommand(CmdIndex)
        End If
    End Sub

    ''' <summary>
    ''' While unlocked, returns 1 for every command unless ToolCommands asks for activation testing,
    ''' in which case ToolCommands decides per index against the current application; while locked,
    ''' returns 0.
    ''' </summary>
    Public Function GetUpdatedUICommand(ByVal i As Short) As Integer Implements IPBUTool.GetUpdatedUICommand
        If _CommandsUnlocked Then
            GetUpdatedUICommand = 1
            If MyCommands.TestActivation Then
                GetUpdatedUICommand = _MyCommands.GetActivation(i, _SEApplication)
            End If
        Else
            GetUpdatedUICommand = 0
        End If
    End Function

    ''' <summary>
    ''' The match ignores case because the stored id is lower-cased; an unknown category returns
    ''' Nothing.
    ''' </summary>
    Public Function GetEnvironmentCommands(ByVal EnvCatid As String) As Collection(Of Integer) Implements IPBUTool.GetEnvironmentCommands
        Dim ret As Collection(Of Integer) = Nothing

        Dim i As Integer
        For i = 0 To _Environments.Length - 1
            If EnvCatid.ToLower() = _Environments(i).EnvCatid Then
                ret = _Environments(i).CommandIdxs
                Exit For
            End If
        Next

        Return ret
    End Function

#End Region

    ''' <summary>
    ''' A failure while reading leaves the previous version numbers in place.
    ''' </summary>
    Private Sub GetAppVersion(ByVal SEAddin As SolidEdgeAddin)
        Try
            _SolidEdgeVersion = SEAddin.SolidEdgeMainVersion
            _SolidEdgeMPack = SEAddin.SolidEdgeMaintenancePack
        Catch ex As Exception
        End Try
    End Sub

    Private Sub GetAppVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application)
        Dim VersionParts() As String

        _SolidEdgeVersion = -1
        _SolidEdgeMPack = -1

        If Application Is Nothing Then Exit Sub

        VersionParts = Application.Version.Split("."c)

        If VersionParts.Length >= 0 Then
            _SolidEdgeVersion = CType(VersionParts(0), Integer)
        End If
        If VersionParts.Length >= 3 Then
            _SolidEdgeMPack = CType(VersionParts(2), Integer)
        End If
    End Sub

    ''' <summary>
    ''' Only the first dot-separated part is compared, as an integer; a first part that is not a
    ''' number throws out of this method. An Integer compared with Nothing is compared with 0, so a
    ''' TestVersion of 0 switches to the upper-limit test against MaxVersion.
    ''' </summary>
    Private Function CheckSEVersion(ByVal Application As SolidEdgeFramework_VALRETIA.Application, ByVal TestVersion As Integer, ByVal MaxVersion As Integer) As Boolean
        Dim VersionParts() As String
        Dim AppVersion As Integer = 0
        CheckSEVersion = False
        If Application Is Nothing Then Exit Function

        VersionParts = Application.Version.Split("."c)
        AppVersion = CType(VersionParts(0), Integer)

        If TestVersion <> Nothing Then
            ' Muss genau einer Version entsprechen. z.B. 100 für Ver 10
            CheckSEVersion = (AppVersion = TestVersion)
            If Not CheckSEVersion Then
                logger.FatalFormat("Version of Solid Edge must be {0}", TestVersion)
            End If
        Else
            ' Muss kleiner gleich der aufgeführten Version sein
            If AppVersion <= MaxVersion Then
                CheckSEVersion = True
            Else
                logger.FatalFormat("Highest supported version of Solid Edge is {0}", MaxVersion)
            End If
        End If

    End Function

    ''' <summary>
    ''' The language source is derived from the application's directory; if setting the culture
    ''' leaves an error, en-US is set, and whatever language the object then holds is returned.
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String
        _Nls.LangFilePath = ""
        _Nls.AppName = "ClsTab"
        _Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        _Nls.Language = Culture
        If _Nls.LastError <> "" Then
            _Nls.Language = "en-US"
        End If

        Return _Nls.Language

    End Function
    ''' <summary>
    ''' Maps RC 1, 2 and 3 to a message, and any other nonzero RC shows an empty message. Example:
    ''' RC 1 for "Cmd2.CmdIcon" shows "Key: Cmd2.CmdIcon not found". This method only ever sets
    ''' FoundError, never clears it.
    ''' </summary>
    Private Sub ShowLangFileError(ByVal RC As Integer, ByVal Tip As String, ByRef FoundError As Boolean)
        Dim Message As String = ""

        If RC <> 0 Then
            If RC = 1 Then
                Message = "Key: " & Tip & " not found"
            ElseIf RC = 2 Then
                Message = "Substitute error: " & Tip
            ElseIf RC = 3 Then
                Message = "Value error: " & Tip
            End If
            MsgBox(Message, MsgBoxStyle.Exclamation, "ClsTab")
            FoundError = True
        End If

    End Sub

    ''' <summary>
    ''' nur zum reinen Durchreichen
    ''' </summary>
    ''' <param name="theCommandID"></param>
    Private Sub EdgeAppEvents_AfterCommandRun(ByVal theCommandID As Integer) Handles _EdgeAppEvents.AfterCommandRun
        ' Any other command ID leaves DoRefresh False, so the ID is only logged.
        Dim DoRefresh As Boolean
        logger.Info("AfterCommandRun  " + theCommandID.ToString())

        If theCommandID = 57083 Then ' custom drawing table > create custom drawing table (creates new rows in table)
            DoRefresh = True
        End If
        If theCommandID = 10260 Then ' custom drawing table > resume custom drawing  Table (adds columns to table)
            DoRefresh = True
        End If
        If DoRefresh Then
            TolTabelle.RefreshTable()
        End If
    End Sub

End Class
