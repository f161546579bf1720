' Connects a property-publishing add-in to the host CAD application through the IPBUTool interface
' and does its work in response to application events rather than through its own commands.
' InitializeToolEx wires logging, the application reference, a major-version check, the shared
' language table and the shared options, then subscribes to application events only when the
' version check passes. The event handlers raise shared flags such as DoDialog, DoPropMapping and
' the ShowDialog pair around calls to the property and variable update routines, and reset them
' afterwards. SplitElement parses one configured property entry with its unit, and VarSplitElement
' adds a variable name and a publish name parsed from one separator-delimited string.
Imports System.Runtime.InteropServices

Imports System.Collections.ObjectModel

Imports VALRETIA.Framework
Imports VALRETIA.Framework.Text
Imports VALRETIA.Framework.ProgramOptions

Imports SolidEdgeFramework_VALRETIA

Imports PBUTool
Imports PBUTool.PBUToolInterfaces1


''' <summary>
''' Per-instance fields hold the application connection and the unlock and init flags, while the
''' language table and the options are Shared, so every instance and every later initialization sees
''' the same ones.
''' </summary>
Public Class VALRETIATool
    Implements IPBUTool

    ''' <summary>
    ''' Pairs an environment id with a list of command indexes, the same collection type
    ''' GetEnvironmentCommands returns.
    ''' </summary>
    Private Structure strucEnvCommands
        Friend EnvCatid As String
        Friend CommandIdxs As Collection(Of Integer)

    End Structure


    ''' <summary>
    ''' GetCommandCount returns this while _CommandTexts is Nothing, so in that case the host is
    ''' told the tool has zero commands.
    ''' </summary>
    Private Const MY_TOOL_COMMAND_COUNT As Integer = 0
    Private logger As log4net.ILog = Nothing
    Private _IsInitialized As Boolean = False
    ''' <summary>
    ''' True when no application object was passed or when the version check matched; it gates event
    ''' subscription, StartCommand and the final result of InitializeToolEx.
    ''' </summary>
    Private _CommandsUnlocked As Boolean = False
    Private _HelpFile As String = ""

    ''' <summary>
    ''' Assigning this field attaches every Handles method below; it stays Nothing when the version
    ''' check fails, so none of the event handlers run then.
    ''' </summary>
    Private WithEvents m_EdgeAppEvents As SolidEdgeFramework_VALRETIA.ISEApplicationEvents_Event
    Private _CommandTexts As String = Nothing
    Private _culture As String = ""

    ''' <summary>
    ''' Created on the first initialization only and never cleared by TerminateTool, so a later
    ''' start reuses the loaded language table.
    ''' </summary>
    Private Shared _Nls As NLS = Nothing
    ''' <summary>
    ''' Replaced whenever InitializeToolEx gets a global path and set to Nothing by TerminateTool; a
    ''' start without a path reuses whatever an earlier start left here.
    ''' </summary>
    Private Shared _ToolOptions As MyProgramOptions


    Friend LanguagesPath As String = ""

    Friend Shared ReadOnly Property MyNls As NLS
        Get
            Return (VALRETIATool._Nls)
        End Get
    End Property

    Friend Shared ReadOnly Property ToolOptions As MyProgramOptions
        Get
            Return (VALRETIATool._ToolOptions)
        End Get
    End Property

#Region "Implement IPBUTool Interface"

    Private _SEApplication As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>
    ''' Because the global path is passed as empty, this entry can return True only when no
    ''' application object is given and an earlier InitializeToolEx call already created the
    ''' options.
    ''' </summary>
    Public Function InitializeTool(Language As String, ByRef SEApplication As Object) As Boolean _
                                    Implements PBUToolInterfaces1.IPBUTool.InitializeTool

        ' add the initialize code here
        InitializeTool = InitializeToolEx(Language, SEApplication, "")

    End Function

    ''' <summary>
    ''' The return value is True only when the language was set, the global preferences file loaded,
    ''' and commands were unlocked. Side effects such as logging, g_SEApp and event subscription
    ''' remain in place even when False is returned.
    ''' </summary>
    Public Function InitializeToolEx(Language As String, ByRef SEApplication As Object, GlobalPath As String) As Boolean _
                                    Implements PBUToolInterfaces1.IPBUTool.InitializeToolEx

        Dim FoundError As Boolean
        Dim KonfigFile As String = ""
        Dim nRC As Integer


        FoundError = False

        '===== Start Debug Logging =====
        logger = log4net.LogManager.GetLogger(Reflection.MethodInfo.GetCurrentMethod.DeclaringType)
        '===== End Debug Logging =====

        g_Logging = New Log_Helper(logger)

        ' Connect to Solid Edge.
        _SEApplication = TryCast(SEApplication, SolidEdgeFramework_VALRETIA.Application)
        ' Set even when the cast failed, in which case g_SEApp becomes Nothing as well.
        g_SEApp = _SEApplication

        ' TryCast also gives Nothing when the passed object is not the expected application type,
        ' and that case is treated like a start with no application.
        If _SEApplication Is Nothing Then
            ' Tool started by list of options
            _CommandsUnlocked = True
        Else
            ' Tool started for solid Edge version 110
            _CommandsUnlocked = CheckSEVersion(_SEApplication, 110)

            If _CommandsUnlocked = True Then
                ' Handlers read _SEApplication, which is assigned above, so the subscription has
                ' to come after that assignment.
                m_EdgeAppEvents = _SEApplication.ApplicationEvents
            End If
        End If

        If _Nls Is Nothing Then
            _Nls = New NLS
        End If

        If Language = "" Then
            ' no Language used Default language
            _culture = "en-US"
        Else
            _culture = Language
        End If

        ' SetMyLanguage already falls back to en-US when the requested culture fails, so
        ' FoundError is raised here only when the table ends up reporting an empty language.
        If SetMyLanguage(_culture) = "" Then FoundError = True


        g_Logging.WriteLog("TOOL", 0, "Init Adv. Property Publisher")

        ' The language is set before the options because the missing-preferences message below is
        ' read from the language table.
        If GlobalPath <> "" Then
            _ToolOptions = New MyProgramOptions(GlobalPath)
            If Not _ToolOptions.HasGlobalPrefs Then
                ' A missing global preferences file only shows a warning here; initialization
                ' continues and fails later, when HasGlobalPrefs is checked again.
                MsgBox(_Nls.GetNLString("Messages.ErrorPreferenceFile", nRC, _ToolOptions.GlobalPrefsError), _
                      vbExclamation, "AdvProp")
            End If
        Else
            ' With a Solid Edge application and no global path, initialization stops here, before
            ' language-independent options are loaded. Without one it stops as well unless an
            ' earlier start made the options.
            If SEApplication IsNot Nothing Or _ToolOptions Is Nothing Then Return False
        End If

        ' _ToolOptions cannot be Nothing at this point, because both branches above either create
        ' it or return when it is missing.
        g_Logging.WriteLog("TOOL", 0, _
                           "global options : " + _ToolOptions.GlobalFilename)

        If _ToolOptions.HasGlobalPrefs Then
            GetToolConfiguration(_ToolOptions, KonfigFile)
        Else
            FoundError = True
        End If

        ' Not binds tighter than And, so this is (Not FoundError) And _CommandsUnlocked. For
        ' example, prefs and language loading fine on an application reporting version 109 still
        ' gives False.
        _IsInitialized = Not FoundError And _CommandsUnlocked

        Return _IsInitialized

    End Function


    ''' <summary>
    ''' Always returns True. User changes are written before the options reference is dropped, and
    ''' the event source is released before the application reference.
    ''' </summary>
    Public Function TerminateTool() As Boolean _
                                    Implements PBUToolInterfaces1.IPBUTool.TerminateTool

        ' User changes are saved before the options object is released; a start without a
        ' global path made no options object.
        If _ToolOptions IsNot Nothing Then _ToolOptions.SaveMyUserChanges()
        _ToolOptions = Nothing

        g_SEApp = Nothing

        'remove delegate from events
        ReleaseCOM(m_EdgeAppEvents)

        ' Decrease SE Applicationclass counter
        _SEApplication = Nothing

        Return True
    End Function

    ''' <summary>
    ''' Returns the length of _CommandTexts when it is set, and zero otherwise.
    ''' </summary>
    Public Function GetCommandCount() As Integer _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandCount

        If _CommandTexts Is Nothing Then
            GetCommandCount = MY_TOOL_COMMAND_COUNT
        Else
            GetCommandCount = _CommandTexts.Length
        End If

    End Function

    ''' <summary>
    ''' Like the other per-command getters below, this returns an empty value for every index.
    ''' </summary>
    Public Function GetCommandText(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandText

        GetCommandText = ""

    End Function

    Public Function GetCommandDescription(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandDescription


        GetCommandDescription = ""

    End Function

    Public Function GetCommandStatusBar(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandStatusBar

        ' add command status bar text here
        GetCommandStatusBar = ""

    End Function

    Public Function GetCommandGroup(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandGroup

        ' add command group name here. This defaults to PBU, but can be set
        ' to anything to create submenus in the pulldown menu.
        GetCommandGroup = ""

    End Function

    Public Function GetCommandIconFile(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandIconFile

        ' This should be the full path name of the icon to use in the ribbon
        ' The file should contain the 2 icons, large and small, one after the
        ' other in the Icon file. When returning the name of the file, any
        ' SE environment variables should be preserved in the passed variable.
        GetCommandIconFile = ""

    End Function

    Public Function GetCommandStyle(i As Short) As Integer _
                                    Implements PBUToolInterfaces1.IPBUTool.GetCommandStyle

        ' return the command style. This should come out to be the sum of
        ' values and flags from the CommandStyle enumeration in PBUToolInterfaces.CommandStyle
        GetCommandStyle = 0

    End Function

    ''' <summary>
    ''' Help context ids are one-based: the Short index is widened to Integer before adding, so
    ''' index 0 gives 1 and index 4 gives 5.
    ''' </summary>
    Public Function GetHelpContext(i As Short) As Integer _
                                    Implements PBUToolInterfaces1.IPBUTool.GetHelpContext

        ' add the context id corresponding to the topic in the HeMenu.res file
        ' this method returns the help topic id based on help context.
        GetHelpContext = i + 1

    End Function

    Public Function GetHelpFile(i As Short) As String _
                                    Implements PBUToolInterfaces1.IPBUTool.GetHelpFile

        ' return the complete path for the helpfile as set by the SetHelpFile method.
        GetHelpFile = _HelpFile

    End Function

    ''' <summary>
    ''' Stored as given, and GetHelpFile returns it for every command index.
    ''' </summary>
    Public Sub SetHelpFile(HelpFile As String) _
                                    Implements PBUToolInterfaces1.IPBUTool.SetHelpFile

        _HelpFile = HelpFile

    End Sub


    ''' <summary>
    ''' Does nothing unless commands were unlocked. A non-negative index also does nothing; a
    ''' negative index with no document shows a message.
    ''' </summary>
    Public Sub StartCommand(CmdIndex As Short, ByRef SEDocument As Object) _
                                    Implements PBUToolInterfaces1.IPBUTool.StartCommand

        If _CommandsUnlocked = True Then
            If (CmdIndex >= 0) Then

            Else
                If (SEDocument Is Nothing) Then
                    'no application found
                    MsgBox("Keine Referenz auf SE Dokument")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns 1 for every index, so the tool commands stay in the UI.
    ''' </summary>
    Public Function GetUpdatedUICommand(i As Short) As Integer _
                                    Implements PBUToolInterfaces1.IPBUTool.GetUpdatedUICommand

        'by default, this method should return 1 to include the tool
        'commands themselves in the UI. To remove the tool 
        'commands from the UI, return a value of 0 from this method.
        'UI for the commands specified in GetEnvironmentCommands is
        'unsupported for PBU tools.
        GetUpdatedUICommand = 1

    End Function

    ''' <summary>
    ''' Nothing means no command is overridden in any environment.
    ''' </summary>
    Public Function GetEnvironmentCommands(EnvCatid As String) As Collection(Of Integer) _
                                    Implements PBUToolInterfaces1.IPBUTool.GetEnvironmentCommands

        ' return the command indexes of the commands to override on the specified environment.
        GetEnvironmentCommands = Nothing

    End Function

#End Region

    Private Function CheckSEVersion(Application As SolidEdgeFramework_VALRETIA.Application, TestVersion As Integer) As Boolean
        Dim SEversion() As String

        CheckSEVersion = False

        If TestVersion = 0 Then
            'no version set -> dont check Version
            CheckSEVersion = True

        Else
            If Application Is Nothing Then
                CheckSEVersion = False
            Else

                '--- check version 
                SEversion = Application.Version.Split(CChar("."))
                CheckSEVersion = (CInt(SEversion(0)) = TestVersion)

            End If
        End If

    End Function

    ''' <summary>
    ''' Points the language table at this app name and at the language source found from the
    ''' assembly directory, then applies the culture. If the table reports an error, it retries with
    ''' en-US and returns whatever language the table ends up holding.
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String

        ' Clears the file path first so the new app name is not combined with a path left from an
        ' earlier call.
        _Nls.LangFilePath = ""

        _Nls.AppName = "AdvProp"

        _Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)

        _Nls.Language = Culture
        If _Nls.LastError <> "" Then
            _Nls.Language = "en-US"
        End If

        SetMyLanguage = _Nls.Language

    End Function

    ''' <summary>
    ''' An RC of 0 leaves FoundError untouched. Codes 1 to 3 choose the message text, so RC 2 with
    ''' Tip "X" shows "Substitute error: X". Any other non-zero code shows an empty message and
    ''' still sets FoundError.
    ''' </summary>
    Private Sub ShowLangFileError(RC As Integer, Tip As String, ByRef FoundError As Boolean)
        Dim Message As String = ""

        If RC <> 0 Then
            If RC = 1 Then
                Message = "Key: " + Tip + " not found"
            ElseIf RC = 2 Then
                Message = "Substitute error: " + Tip
            ElseIf RC = 3 Then
                Message = "Value error: " + Tip
            End If
            MsgBox(Message, vbExclamation, "AdvProp")
            FoundError = True
        End If

    End Sub

#Region "AppEvents"

    ''' <summary>
    ''' A save of a different document name than the last one seen starts a first save. DoDialog and
    ''' DoPropMapping are raised only for the duration of the update call and are cleared even when
    ''' the object is not a document.
    ''' </summary>
    Private Sub AppEvents_BeforeDocumentSave(ByVal theDocument As Object) _
        Handles m_EdgeAppEvents.BeforeDocumentSave

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)


        If doc IsNot Nothing Then
            g_Logging.WriteLog("EVNT", 1, 0, _
                               "BeforeDocumentSave  " + doc.Name)
            ' Example: after saving A, a save of B sets IsFirstSave and records B, while a second
            ' save of B keeps whatever IsFirstSave holds then.
            If doc.Name <> LastFilename Then
                IsFirstSave = True
                LastFilename = doc.Name
            End If

            DoDialog = True
            DoPropMapping = True
            SetPropertiesAndVariablesDoc(doc, False)
            g_Logging.WriteLog("EVNT", 1, 0, _
                               "Finished BeforeDocumentSave " + doc.Name)
        End If

        DoDialog = False
        DoPropMapping = False

    End Sub

    ''' <summary>
    ''' IsFirstSave is cleared only after the save completes, so the next save of the same document
    ''' is not treated as a first save.
    ''' </summary>
    Private Sub AppEvents_AfterDocumentSave(ByVal theDocument As Object) _
        Handles m_EdgeAppEvents.AfterDocumentSave

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        If doc Is Nothing Then Exit Sub

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "AfterDocumentSave " + doc.Name)
        UnlockSubstructureCalculation(doc)

        IsFirstSave = False

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "Finished AfterDocumentSave " + doc.Name)

    End Sub

    ''' <summary>
    ''' Only part and sheet-metal documents, in both ordinary and synchronous types, get the update
    ''' with True. Other document types are only logged.
    ''' </summary>
    Private Sub AppEvents_AfterNewDocumentOpen(ByVal theDocument As Object) _
        Handles m_EdgeAppEvents.AfterNewDocumentOpen

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        If theDocument Is Nothing Then Exit Sub

        doc = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "AfterNewDocumentOpen " + doc.Name)
        If doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or _
            doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or _
            doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Or _
            doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then

            SetPropertiesAndVariablesDoc(doc, True)
        End If

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "Finished AfterNewDocumentOpen " + doc.Name)

    End Sub

    ''' <summary>
    ''' DoDialog and DoPropMapping are not raised here, so the update runs with them in the False
    ''' state the other handlers leave on exit.
    ''' </summary>
    Private Sub AppEvents_BeforeDocumentPrint(ByVal theDocument As Object, ByVal DC As Integer, ByRef MtoDC As Double, ByRef Rect As Integer) _
        Handles m_EdgeAppEvents.BeforeDocumentPrint

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        If theDocument Is Nothing Then Exit Sub

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "BeforeDocumentPrint " + doc.Name)

        SetPropertiesAndVariablesDoc(doc, False)
        UnlockSubstructureCalculation(doc)

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "Finished BeforeDocumentPrint " + doc.Name)

    End Sub

    ''' <summary>
    ''' Pairs with BeforeCommandRun: for each id handled in both, Before raises a ShowDialog flag
    ''' and After lowers it, so the flag is True only while that command runs. Nothing is done when
    ''' no document is open.
    ''' </summary>
    Private Sub AppEvents_AfterCommandRun(ByVal theCommandID As Long) _
        Handles m_EdgeAppEvents.AfterCommandRun


        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        If _SEApplication Is Nothing Then Exit Sub
        If _SEApplication.Documents.Count = 0 Then Exit Sub

        doc = TryCast(_SEApplication.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        Select Case theCommandID

            ' After the command the log labels PartToolsPhysicalProperties, the active document is
            ' updated with True and unlocked, then its COM reference is released.
            Case 25038

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: PartToolsPhysicalProperties")
                SetPropertiesAndVariables(_SEApplication, True)
                UnlockSubstructureCalculation(doc)

                ReleaseCOM(doc)

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "Finished AfterCommandRun: PartToolsPhysicalProperties")

            ' Lowering this closes the window BeforeCommandRun opened for the same id, so
            ' documents opened later outside these commands get no dialog in AfterDocOpen.
            Case 10350

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Create In Place: " + doc.Name)

                ShowDialogAfterDocOpen = False

            Case 40256

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Move Parts: " + doc.Name)

                ShowDialogAfterDocOpen = False

            Case 65080

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Save Tube: " + doc.Name)

                ShowDialogAfterDocOpen = False


            ' Lowers ShowDialogBeforeDocSave, which BeforeCommandRun raised for the same id.
            Case 40122

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Publish Frame: " + doc.Name)

                ShowDialogBeforeDocSave = False

            Case 40292

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Publish Virtual Parts: " + doc.Name)

                ShowDialogBeforeDocSave = False


            Case 40140

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "AfterCommandRun: Save Simplification: " + doc.Name)

                ShowDialogBeforeDocSave = False


        End Select

    End Sub

    ''' <summary>
    ''' Runs the update before property and variable commands, and before closing a document that
    ''' was never saved. It also raises the ShowDialog flags that AfterCommandRun lowers again. The
    ''' flags at the end are cleared for every id, matched or not.
    ''' </summary>
    Private Sub AppEvents_BeforeCommandRun(ByVal theCommandID As Long) _
    Handles m_EdgeAppEvents.BeforeCommandRun

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        If _SEApplication Is Nothing Then Exit Sub
        If _SEApplication.Documents.Count = 0 Then Exit Sub

        doc = TryCast(_SEApplication.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        Select Case theCommandID

            ' Property-dialog commands get DoPropMapping raised; the variable commands below run
            ' the same update without it.
            Case 40001, 10146

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: FileProperties - " + CStr(theCommandID))

                DoPropMapping = True
                SetPropertiesAndVariables(_SEApplication, False)
                UnlockSubstructureCalculation(doc)

                ReleaseCOM(doc)

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "Finished BeforeCommandRun: " + CStr(theCommandID))

            Case 25036, 10504

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Variables - " + CStr(theCommandID))

                SetPropertiesAndVariables(_SEApplication, False)
                UnlockSubstructureCalculation(doc)

                ReleaseCOM(doc)

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "Finished BeforeCommandRun: " + CStr(theCommandID))

            Case 57602

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: File Close: " + doc.Name + " - " + doc.Path)

                ' An empty path means the document was never saved, so only such documents are
                ' updated with True before closing.
                If doc.Path = "" Then
                    SetPropertiesAndVariables(_SEApplication, True)
                    UnlockSubstructureCalculation(doc)
                    ReleaseCOM(doc)
                End If

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "Finished BeforeCommandRun: " + CStr(theCommandID))

            Case 10350

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Create In Place: " + doc.Name)

                ShowDialogAfterDocOpen = True

            Case 40256

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Move Parts: " + doc.Name)

                ShowDialogAfterDocOpen = True

            Case 65080

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Save Tube: " + doc.Name)

                ShowDialogAfterDocOpen = True

            Case 40122

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Publish Frame: " + doc.Name)

                ShowDialogBeforeDocSave = True

            Case 40292

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Publish Virtual Parts: " + doc.Name)

                ShowDialogBeforeDocSave = True

            Case 40140

                g_Logging.WriteLog("EVNT", 1, 0, _
                                   "BeforeCommandRun: Save Simplification: " + doc.Name)

                ShowDialogBeforeDocSave = True


        End Select
        ' Reset after every command id, so DoPropMapping raised in the property branch does not
        ' outlast this handler.
        DoDialog = False
        DoPropMapping = False

    End Sub

    ''' <summary>
    ''' Switching to a never-saved document sets IsFirstSave, and the name is recorded so
    ''' BeforeDocumentSave keeps that state. For example, switching to unsaved "Part1" gives
    ''' IsFirstSave True and LastFilename "Part1", and a save of Part1 then leaves both as they are.
    ''' </summary>
    Private Sub AppEvents_AfterDocChange(ByVal theDocument As Object) _
    Handles m_EdgeAppEvents.AfterActiveDocumentChange

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        doc = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        If theDocument Is Nothing Then Exit Sub
        IsFirstSave = (doc.Path = "")
        LastFilename = doc.Name

    End Sub

    Private Sub AppEvents_AfterDocOpen(ByVal theDocument As Object) _
    Handles m_EdgeAppEvents.AfterDocumentOpen

        Dim doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument

        doc = TryCast(theDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        If theDocument Is Nothing Then Exit Sub
        ' Acts only while one of the commands that raise ShowDialogAfterDocOpen is running. The
        ' flag is lowered below, so only the first document opened during that command is handled.
        If ShowDialogAfterDocOpen = False Then Exit Sub

        g_Logging.WriteLog("EVNT", 1, 0, _
                           "After Document Open In Place Created " + doc.Name)

        DoDialog = True
        DoPropMapping = True
        SetPropertiesAndVariablesDoc(doc, False)
        ShowDialogAfterDocOpen = False
        DoDialog = False
        DoPropMapping = False

    End Sub

#End Region

End Class


''' <summary>
''' Class to know how many units a passed string represent
''' </summary>
Public Class SplitElement

    ''' <summary>
    ''' Default number of decimals for property values when no ":" suffix gives one.
    ''' </summary>
    Const DEF_ROUND As Integer = 6

    ''' <summary>
    ''' Changed only through UnitType; none of the parsing in this class reads it.
    ''' </summary>
    Private _SEUnitType As Integer = 1

    Private _PValName As String = ""
    Private _PRawValName As String = ""
    ''' <summary>
    ''' Used when an entry has no "Collection|" prefix or has an empty one before the bar.
    ''' </summary>
    Private _PColName As String = "Custom"
    Private _RoundDecimals As Integer = SplitElement.DEF_ROUND
    Private _PUOMName As String = ""
    Private _PRawUOMName As String = ""
    Private _PValDelete As Boolean = False
    Private _PUOMDelete As Boolean = False

    Private _ElementValid As Boolean = False

    Private _ErrorMsg As String = ""

    ''' <summary>
    ''' Shared fallback used when the text after ":" is not an integer; for example "Mass:x" gives
    ''' 6.
    ''' </summary>
    Private Shared _DefaultRound As Integer = DEF_ROUND

#Region "constructors"
    ''' <summary>
    ''' An element built this way stays invalid until a setter runs Validate.
    ''' </summary>
    Public Sub New()

        'initialize everything to no delete and no ...
    End Sub

    ''' <summary>
    ''' Both names are stored as real names without the "!", "|" and ":" parsing the setters do, and
    ''' the raw names stay empty. As a result, PropValName and PropUOMName return "" for an element
    ''' built this way.
    ''' </summary>
    Public Sub New(PropertyValueName As String, PropertyUnitName As String)
        Me.New()

        _PValName = PropertyValueName
        _PUOMName = PropertyUnitName
        Me.Validate()
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies every field, including the parsed collection, rounding and delete
    ''' flags.
    ''' </summary>
    Public Function ShallowCopy() As SplitElement
        Return CType(Me.MemberwiseClone(), SplitElement)
    End Function

#End Region

    ''' <summary>
    ''' An element is valid only when the real value name is non-empty and the collection name is
    ''' accepted. A rejected collection overwrites the message, so "Foo|Mass" ends with "Wrong
    ''' property Collection: Foo".
    ''' </summary>
    Private Sub Validate()

        _ElementValid = True
        If _PValName = "" Then
            _ElementValid = False
            _ErrorMsg = "No value for property name."
        Else
            _ErrorMsg = ""
        End If
        _ElementValid = _ElementValid And Me.ValidateCollection(_PColName)

    End Sub

    'SummaryInformation, DocumentSummaryInformation, ProjectInformation, MechanicalModeling
    Private Function ValidateCollection(Name As String) As Boolean
        ' Only Custom and the four named built-in property sets are accepted; any other non-empty
        ' name is rejected with a message.
        If String.IsNullOrEmpty(Name) Then
            Return False
        Else
            Select Case Name
                Case "Custom"
                    Return True
                Case "SummaryInformation", "DocumentSummaryInformation", _
                    "ProjectInformation", "MechanicalModeling"
                    Return True
            Case Else
                    _ErrorMsg = String.Concat("Wrong property Collection: ", Name)
                    Return False
            End Select
        End If
    End Function

    <ComponentModel.Browsable(False)> _
    Public Property UnitType() As Integer
        Get
            Return (_SEUnitType)
        End Get
        Set(value As Integer)
            _SEUnitType = value
        End Set
    End Property

    ''' <summary>
    ''' Tell if the element has been initialized with a value for the property
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property PropertyEnabled As Boolean
        Get
            ' Tested after the "!" prefix is stripped, so an entry of just "!" reports False.
            Return (Not String.IsNullOrEmpty(_PValName))
        End Get
    End Property

    ''' <summary>
    ''' Returns property value
    ''' handles truncation of decimals in the form
    ''' Collection|PropertyName:DecimalNumber
    ''' </summary>
    Public Property PropValName As String
        Get
            Return (_PRawValName)
        End Get
        Set(value As String)
            Dim ColParts() As String
            Dim Parms() As String
            Dim roundValue As Integer

            ' Example: " !Custom|Mass:3 " gives raw "!Custom|Mass:3", a delete flag, collection
            ' "Custom", name "Mass" and 3 decimals. Collection and decimals are not reset here, so
            ' an entry without "|" or ":" keeps the values from the previous assignment.
            _PRawValName = value.Trim
            _PValName = _PRawValName
            _PValDelete = False
            If _PRawValName.StartsWith("!") Then
                _PValDelete = True
                _PValName = _PRawValName.Substring(1)
            End If
            If String.IsNullOrEmpty(_PValName) Then
                _PValDelete = False
            Else
                'split and shorten the property number if it contains decimals
                If _PValName.Contains("|") Then
                    ' Only the first two parts are used, so "A|B|C" gives collection A and name B.
                    ' "|Mass" keeps the current collection.
                    ColParts = _PValName.Split(CChar("|"))
                    If Not String.IsNullOrEmpty(ColParts(0).Trim) Then
                        _PColName = ColParts(0)
                    End If
                    _PValName = ColParts(1)
                End If
                If _PValName.Contains(":") Then
                    ' Only the text after the first ":" is parsed for decimals, and anything after
                    ' a second ":" is ignored.
                    Parms = _PValName.Split(CChar(":"))
                    _PValName = Parms(0)
                    If Integer.TryParse(Parms(1), roundValue) Then
                        _RoundDecimals = roundValue
                    Else
                        _RoundDecimals = _DefaultRound
                    End If
                End If
            End If
            Me.Validate()
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property PropValRealName As String
        Get
            Return (_PValName)
        End Get
    End Property

    Public Property PropUOMName As String
        Get
            Return (_PRawUOMName)
        End Get
        Set(value As String)
            ' A leading "!" marks the unit property for deletion. A bare "!" gives an empty name
            ' and no delete flag.
            _PRawUOMName = value.Trim
            _PUOMName = _PRawUOMName
            If _PRawUOMName.StartsWith("!") Then
                _PUOMDelete = True
                _PUOMName = _PRawUOMName.Substring(1)
                If String.IsNullOrEmpty(_PUOMName) Then
                    _PUOMDelete = False
                End If
            End If
            Me.Validate()
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property PropUOMRealName As String
        Get
            Return (_PUOMName)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property ValueRoundDecimals As Integer
        Get
            Return (_RoundDecimals)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the unit flag, this one can also be set directly, overriding what PropValName parsed.
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public Property PropertyValueDelete As Boolean
        Get
            Return (_PValDelete)
        End Get
        Set(value As Boolean)
            _PValDelete = value
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property PropertyUOMDelete As Boolean
        Get
            ' Deleting the value property also deletes its unit, whatever the unit entry says.
            Return (_PUOMDelete Or _PValDelete)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property ErrorMessage As String
        Get
            Return (_ErrorMsg)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property Valid As Boolean
        Get
            Return (_ElementValid)
        End Get
    End Property

    ''' <summary>
    ''' Example: value "!Mass" with unit "kg" gives "Property Number:&lt;!Mass&gt;/delete,
    ''' Unit:&lt;kg&gt;/delete", because the value delete carries over to the unit.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return (String.Format("Property Number:<{0}>{1}, Unit:<{2}>{3}", _
                              PropValName, _
                              IIf(PropertyValueDelete, "/delete", ""), _
                              PropUOMName, _
                              IIf(PropertyUOMDelete, "/delete", "")
                             ))
    End Function

End Class

''' <summary>
''' manages the representation of the variable and the property mapping to the Document
''' </summary>
Public Class VarSplitElement
    Inherits SplitElement

    ''' <summary>
    ''' The class has its own private _ElementValid and _ErrorMsg, separate from the base fields;
    ''' the shadowed Valid and ErrorMessage combine both sets.
    ''' </summary>
    Private _VName As String = ""
    Private _VRawName As String = ""
    Private _VPublName As String = Nothing
    Private _VRawPublName As String = ""
    Private _VDelete As Boolean = False
    Private _ElementValid As Boolean = False

    Private _ErrorMsg As String = ""

#Region "constructors"
    Public Sub New()
        MyBase.New()
        'initialize everything to default or empty
    End Sub

    ''' <summary>
    ''' Parts are variable, property value and unit in that order. Example with ";":
    ''' "!Len;Custom|Length:2;mm" gives variable Len marked for deletion, property Length in Custom
    ''' rounded to 2, and unit mm. More than three parts assigns nothing and reports a syntax error.
    ''' A single part leaves the base property name empty, so Valid is False.
    ''' </summary>
    Public Sub New(NameString As String, Separator As Char)
        MyBase.New()

        Dim Parts() As String

        ' VB Split returns one empty element for an empty string, so empty input reaches the
        ' one-part branch and fails the variable check.
        Parts = Split(NameString, CStr(Separator))
        If Parts.Length >= 1 And Parts.Length <= 3 Then
            Me.VariableName = Parts(0)
            Me.PropUOMName = ""
            If Parts.Length > 1 Then
                Me.PropValName = Parts(1)
                If Parts.Length > 2 Then
                    Me.PropUOMName = Parts(2)
                End If
            End If
            ' Run last, so the variable check reflects the final state after all setters have run.
            Me.Validate(True)
        Else
            _ElementValid = False
            Me._ErrorMsg = "Syntax error: <" + NameString + ">, use " + CStr(Separator) + " as separator"
        End If
    End Sub


    ''' <summary>
    ''' Through a SplitElement reference the base ShallowCopy runs instead; it still clones the
    ''' whole derived object but returns it typed as the base class.
    ''' </summary>
    Public Shadows Function ShallowCopy() As VarSplitElement
        Return CType(Me.MemberwiseClone(), VarSplitElement)
    End Function
#End Region

    ''' <summary>
    ''' Only the variable name is checked here. The publish name never affects validity, and the
    ''' property part is checked by the base Validate.
    ''' </summary>
    Private Sub Validate(ForceVariable As Boolean)

        _ElementValid = True
        If ForceVariable And _VName = "" Then
            _ElementValid = False
            _ErrorMsg = "No value for variable name."
        Else
            _ErrorMsg = ""
        End If
    End Sub

    ''' <summary>
    ''' Tell if the element has been initialized with a value for the Variable
    ''' </summary>
    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property VariableEnabled As Boolean
        Get
            Return (Not String.IsNullOrEmpty(_VName))
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property VariablePublishEnabled As Boolean
        Get
            ' The publish name starts as Nothing, and a "!" prefix resets it to Nothing, so both
            ' an empty entry and "!Name" disable publishing.
            Return (Not String.IsNullOrEmpty(_VPublName))
        End Get
    End Property

    Public Property VariableName As String
        Get
            Return (_VRawName)
        End Get
        Set(value As String)
            ' Same prefix rule as PropValName: "!Len" gives real name "Len" with delete set, and a
            ' bare "!" gives an empty name with no delete.
            _VRawName = value.Trim
            _VName = _VRawName
            _VDelete = False
            If _VRawName.StartsWith("!") Then
                _VDelete = True
                _VName = _VRawName.Substring(1)
            End If
            If String.IsNullOrEmpty(_VName) Then
                _VDelete = False
            End If
            Me.Validate(True)
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property VariableRealName As String
        Get
            Return (_VName)
        End Get
    End Property
    Public Property VariablePublishName As String
        Get
            ' return the publish name of the variable
            Return (_VRawPublName)
        End Get
        Set(value As String)
            ' The raw text keeps the "!", so after "!LenP" VariablePublishName returns "!LenP"
            ' while VariablePublishRealName is Nothing.
            _VRawPublName = value.Trim
            _VPublName = _VRawPublName
            If _VRawPublName.StartsWith("!") Then
                _VPublName = Nothing
            End If
            Me.Validate(True)
        End Set
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property VariablePublishRealName As String
        Get
            Return (_VPublName)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public ReadOnly Property VariableDelete As Boolean
        Get
            Return (_VDelete)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public Shadows ReadOnly Property ErrorMessage As String
        Get
            ' The two messages are always joined with a space, so a fully valid element returns "
            ' ".
            Return (_ErrorMsg & " " & MyBase.ErrorMessage)
        End Get
    End Property

    <ComponentModel.Browsable(False)> _
    Public Shadows ReadOnly Property Valid As Boolean
        Get
            ' Valid only when both the variable check here and the base property check pass.
            Return (_ElementValid And MyBase.Valid)
        End Get
    End Property

    ''' <summary>
    ''' Example: variable "Len", unit type 1, publish "LenP", property "Length", unit "mm" gives
    ''' "Variable:&lt;Len&gt;(1) publish:&lt;LenP&gt; =&gt; Property Number:&lt;Length&gt;,
    ''' Unit:&lt;mm&gt;".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Variable:<{0}>{1}({2}){3} => {4}", VariableName, _
                              IIf(VariableDelete, "/delete", ""), _
                              UnitType, _
                              IIf(VariablePublishEnabled, String.Format(" publish:<{0}>", VariablePublishName), " no publish"), _
                              MyBase.ToString)
    End Function

End Class
