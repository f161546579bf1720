' Holds the add-in's shared state and the routine that writes calculated values into Solid Edge
' documents. GetToolConfiguration must run first: it stores the program options, sets the logging
' limit and lets each SE_ module read its settings, and SetPropertiesAndVariablesDoc later reads
' those options without checking them. SetPropertiesAndVariablesDoc branches on document type to
' the physical, sheet metal, assembly and draft calculators and records the geometric version it
' calculated for. It then sets user properties and either shows the property dialog or applies
' property mapping. An active draft locks calculation of parts that are not active and of all
' assemblies, keyed by the draft's full name.
Imports VALRETIA.SolidEdge.Basic
Imports VALRETIA.SolidEdge.Part
Imports VALRETIA.SolidEdge.Assembly
Imports VALRETIA.SolidEdge.Draft
Imports VALRETIA.SolidEdge.Model
Imports VALRETIA.SolidEdge.MKMDL50
Imports VALRETIA.GlobalTool.Profile
Imports VALRETIA.Math3D
Imports VALRETIA.Framework.IO


Module Tool_Commons
    Public Const MASS_VAR_NAME As String = "Mass"
    Public Const VOLUME_VAR_NAME As String = "Volume"
    Public Const SURFACE_VAR_NAME As String = "Surface_Area"
    Public Const CONF_THICKNESS_SYS_NAME As String = "MaterialThickness"
    Public Const CONF_BENDRADIUS_SYS_NAME As String = "BendRadius"
    Public Const CONF_FLAT_X_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeX"
    Public Const CONF_FLAT_Y_VAR_SYS_NAME As String = "Flat_Pattern_Model_CutSizeY"
    ''' <summary>
    ''' GetCurrentMethod().DeclaringType resolves to this module's own type, so the logger is named
    ''' after Tool_Commons.
    ''' </summary>
    Private logger As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Dereferenced without a null check by the routines here, so it must be assigned before any of
    ''' them runs.
    ''' </summary>
    Public g_Logging As Log_Helper
    Public g_SEApp As SolidEdgeFramework_VALRETIA.Application

    ''' <summary>
    ''' Set only by GetToolConfiguration. SetPropertiesAndVariablesDoc reads its switches, so
    ''' calling that before configuration fails.
    ''' </summary>
    Private _ProgOptions As MyProgramOptions

    Public g_UseSolidEdgeUnits As Boolean
    Public g_SplitValues As Boolean

    ''' <summary>
    ''' While True, parts and sheet metal documents are calculated only if they are the active
    ''' document, and assemblies are not calculated at all.
    ''' </summary>
    Private m_LockSubstructureCalculation As Boolean
    ''' <summary>
    ''' Holds a single filename, so a second lock replaces the first and only that document can lift
    ''' it.
    ''' </summary>
    Private m_LockedFilename As String

    ''' <summary>
    ''' Each must be True for its feature to run, in addition to the configured Enable switch. The
    ''' dialog takes precedence over mapping when both qualify.
    ''' </summary>
    Public DoDialog As Boolean
    Public DoPropMapping As Boolean

    ''' <summary>
    ''' These flags let the dialog show for a document that is not active. ShowDialogBeforeDocSave
    ''' is cleared once the dialog is shown, while ShowDialogAfterDocOpen is not cleared here.
    ''' </summary>
    Public ShowDialogAfterDocOpen As Boolean
    Public ShowDialogBeforeDocSave As Boolean
    ''' <summary>
    ''' IsFirstSave forces the author to be rewritten during property mapping even when one is
    ''' already set.
    ''' </summary>
    Public IsFirstSave As Boolean
    Public LastFilename As String


    ''' <summary>
    ''' Setzt die Variablen und Properties
    ''' </summary>
    ''' <param name="oApp"></param>
    ''' <param name="ForceRecalculation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPropertiesAndVariables(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ByVal ForceRecalculation As Boolean) As Boolean
        Dim _Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument
        ' TryCast yields Nothing when there is no active document or it is not a
        ' SolidEdgeDocument. The function then ends without a Return and gives the Boolean default
        ' False.
        _Doc = TryCast(oApp.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        If _Doc IsNot Nothing Then
            Return SetPropertiesAndVariablesDoc(_Doc, ForceRecalculation)
        End If

    End Function


    ''' <summary>
    ''' A negative nDecPlaces returns Value untouched. Otherwise Math.Round applies its default
    ''' round-to-even rule at midpoints: 1.23456 with 2 places gives 1.23, 2.5 with 0 places gives
    ''' 2, and 3.5 gives 4.
    ''' </summary>
    Public Function CalcRound(ByVal Value As Double, ByRef nDecPlaces As Integer) As Double

        If nDecPlaces < 0 Then
            CalcRound = Value
        Else
            CalcRound = Math.Round(Value, nDecPlaces)
        End If
    End Function


    ''' <summary>
    ''' Konfigration aus ini Datei einlesen
    ''' </summary>
    ''' <param name="MyOptions">Lese Konfig</param>
    ''' <param name="LicenseErr">Message von Lizensierung</param>
    ''' <remarks></remarks>
    Public Sub GetToolConfiguration(ByVal MyOptions As MyProgramOptions, ByVal LicenseErr As String)
        _ProgOptions = MyOptions
        ' The logging limit is applied before the license check, so it takes effect even when the
        ' rest of the configuration is skipped.
        g_Logging.LoggingLevelMax = _ProgOptions.GlobalConfigMain.LoggingLevel


        ' These dialog flags are reset on every configuration load, licensed or not.
        IsFirstSave = False
        ShowDialogAfterDocOpen = False
        ShowDialogBeforeDocSave = False

        With g_Logging

            ' An empty LicenseErr is the success case. With any message only the error is logged,
            ' the SE_ modules receive no configuration, and g_SplitValues and g_UseSolidEdgeUnits
            ' keep their previous values.
            If LicenseErr = "" Then
                .WriteLog("CONF", 0, 0, "Config file " & _ProgOptions.GlobalFilename)
                If _ProgOptions.HasGlobalPrefs Then
                    .WriteLog("CONF", 0, 0, "File found")
                Else
                    .WriteLog("CONF", 0, 0, "File not found")
                End If


                ' A reload clears any lock, but m_LockedFilename keeps its old value until the
                ' next lock overwrites it.
                m_LockSubstructureCalculation = False


                g_SplitValues = _ProgOptions.GlobalConfigMain.SplitNumberAndUnit
                g_UseSolidEdgeUnits = _ProgOptions.GlobalConfigMain.UseSolidEdgeUnits
                .WriteLog("CONF", 0, 0, "SE units: " & g_UseSolidEdgeUnits & ", Split values: " & g_SplitValues)


                ' Each calculator module takes its own settings from the same options object, and
                ' SplitValueProperties is initialised after them.
                SE_Physikalisch.GetConfiguration(_ProgOptions)
                SE_SheetMetal.GetConfiguration(_ProgOptions)
                SE_Asm.GetConfiguration(_ProgOptions)
                SE_Draft.GetConfiguration(_ProgOptions)
                SE_Additional_Vars.GetConfiguration(_ProgOptions)
                SE_AskProperties.GetConfiguration(_ProgOptions)
                SE_PropMapping.GetConfiguration(_ProgOptions)

                SplitValueProperties.InitConfiguration(_ProgOptions)

            Else
                .WriteLog("AdvPropPubl", 0, 0, "Error: " & LicenseErr)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Erzeuge Variable , Wrapper
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="Vsplit"></param>
    ''' <param name="Comment"></param>
    ''' <param name="DoCreate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgePart_VALRETIA.PartDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        ' The typed overloads only widen the document to SolidEdgeDocument and forward to the
        ' general overload, so all checks live in one place.
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgePart_VALRETIA.SheetMetalDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeDraft_VALRETIA.DraftDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        Return ToolCreateVariable(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), Vsplit, Comment, DoCreate)
    End Function
    Public Function ToolCreateVariable(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal Vsplit As VarSplitElement, ByVal Comment As String, ByVal DoCreate As Boolean) As SolidEdgeFramework_VALRETIA.variable
        ' Nothing is returned without creating anything when the document or split element is
        ' missing or VariableRealName is empty. The variable itself is created under VariableName,
        ' so VariableRealName only acts as the gate.
        If oDoc Is Nothing Then Return Nothing
        If Vsplit Is Nothing Then Return Nothing
        If Vsplit.VariableRealName = "" Then Return Nothing

        Dim VarName As String = Vsplit.VariableName
        Dim VarPublish As String = Vsplit.VariablePublishName
        ' An empty publish name is passed when publishing is disabled for this element.
        If Not Vsplit.VariablePublishEnabled Then VarPublish = ""

        Return SEVariables.CreateVariable(oDoc, VarName, Vsplit.UnitType, VarPublish, Comment, DoCreate)
    End Function


    ''' <summary>
    ''' Verhindere, dass untergeordnete Dateien berechnet werden
    ''' weil zb. im ASM sonst mehrfach
    ''' </summary>
    ''' <param name="oDoc">Lock File</param>
    ''' <remarks></remarks>
    Public Sub LockSubstructureCalculation(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        ' The indent wraps only this routine's own log line, and the two calls are balanced.
        g_Logging.IndentLog()

        m_LockSubstructureCalculation = True
        ' The full name is stored so UnlockSubstructureCalculation can match it exactly.
        m_LockedFilename = oDoc.FullName
        g_Logging.WriteLog("APP ", 2, "Lock calculation of sub parts: " & oDoc.FullName)

        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Erlaube die Berechnung von untergeordneten Dateien
    ''' weil zb. im ASM sonst mehrfach
    ''' </summary>
    ''' <param name="oDoc">Unlock File</param>
    ''' <remarks></remarks>
    Public Sub UnlockSubstructureCalculation(ByRef oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        ' A Nothing document leaves the lock unchanged.
        If oDoc Is Nothing Then Exit Sub

        g_Logging.IndentLog()

        ' Only the document that set the lock can clear it. This name comparison is
        ' case-sensitive, unlike IsCurrentDocument, which lowercases both names.
        If m_LockSubstructureCalculation And m_LockedFilename = oDoc.FullName Then
            m_LockSubstructureCalculation = False
            m_LockedFilename = ""
            g_Logging.WriteLog("APP ", 2, "Unlock calculation of sub parts: " & oDoc.FullName)
        End If

        g_Logging.UnindentLog()
    End Sub
    ''' <summary>
    ''' Setzt die Eigenschaten
    ''' </summary>
    ''' <param name="oDoc">Dokument</param>
    ''' <param name="ForceRecalculation">Force einlesen der physiskalischen Eigenschaften</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetPropertiesAndVariablesDoc(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal ForceRecalculation As Boolean) As Boolean

        ' PhysValuesChanged is passed to SetSheetMetalAttributes and, together with
        ' HasSheetMetalExports, decides whether the geometric version is stored. Both stay False
        ' when their calculation is disabled or skipped.
        Dim PhysValuesChanged As Boolean = False
        Dim HasSheetMetalExports As Boolean = False
        Dim ProcessOK As Boolean = True

        ' The function has no early Return, so unless a call throws, every path reaches the
        ' matching UnindentLog at the end.
        g_Logging.IndentLog()

        g_Logging.WriteLog("APP ", 0, "Begin Set Properties for " & oDoc.FullName)

        Dim eSEApp As SolidEdgeFramework_VALRETIA.Application = oDoc.Application

        Select Case oDoc.Type
            Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument

                ' A part is calculated when it is the active document or no lock is set; otherwise
                ' it is skipped while the locking draft is processed.
                If IsCurrentDocument(oDoc) Or Not m_LockSubstructureCalculation Then

                    Dim PartDoc As SolidEdgePart_VALRETIA.PartDocument
                    PartDoc = oDoc

                    If _ProgOptions.GlobalConfigMain.EnablePhysical Then
                        g_Logging.WriteLog("APP ", 2, "Calculate Part Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)
                        SetStatusBar(eSEApp, 1, oDoc.Name)
                        PhysValuesChanged = SE_Physikalisch.SetPartPhysicalAttributes(PartDoc, ForceRecalculation)
                    End If

                    If _ProgOptions.GlobalConfigMain.EnableSheetMetal Then
                        g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Properties in Part: " & oDoc.Name)
                        SetStatusBar(eSEApp, 3, oDoc.Name)
                        ' The sheet metal step runs on parts too and receives whether the physical
                        ' step reported a change. With physical calculation disabled it receives
                        ' False.
                        HasSheetMetalExports = SE_SheetMetal.SetSheetMetalAttributes(oDoc, PhysValuesChanged)
                    End If

                    If PhysValuesChanged Or HasSheetMetalExports Then
                        g_Logging.WriteLog(3, "New Geo.Version: " & PartDoc.GeometricVersion)
                        ' The stored geometric version is what IsDocumentGeoChanged compares
                        ' against, so it is written only when something was recalculated or
                        ' exported.
                        SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(PartDoc.GeometricVersion))
                    End If
                Else
                    g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)
                End If


            Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument
                ' Sheet metal documents follow the same lock rule and steps as parts, using status
                ' bar code 2 instead of 1 for the physical step.
                If IsCurrentDocument(oDoc) Or Not m_LockSubstructureCalculation Then
                    Dim WorkDoc As SolidEdgePart_VALRETIA.SheetMetalDocument
                    WorkDoc = oDoc

                    If _ProgOptions.GlobalConfigMain.EnablePhysical Then
                        g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Physical: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)

                        SetStatusBar(eSEApp, 2, oDoc.Name)
                        PhysValuesChanged = SE_Physikalisch.SetPartPhysicalAttributes(WorkDoc, ForceRecalculation)
                    End If

                    If _ProgOptions.GlobalConfigMain.EnableSheetMetal Then
                        g_Logging.WriteLog("APP ", 2, "Calculate SheetMetal Properties: " & oDoc.Name)
                        SetStatusBar(eSEApp, 3, oDoc.Name)
                        HasSheetMetalExports = SE_SheetMetal.SetSheetMetalAttributes(oDoc, PhysValuesChanged)
                    End If

                    If PhysValuesChanged Or HasSheetMetalExports Then
                        g_Logging.WriteLog(3, "New Geo.Version: " & WorkDoc.GeometricVersion)
                        SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(WorkDoc.GeometricVersion))
                    End If

                Else
                    g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)
                End If

            Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igAssemblyDocument, SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncAssemblyDocument
                ' Unlike parts, an assembly is skipped whenever the lock is set, even if it is the
                ' active document.
                If Not m_LockSubstructureCalculation Then
                    Dim WorkDoc As SolidEdgeAssembly_VALRETIA.AssemblyDocument

                    WorkDoc = oDoc
                    If _ProgOptions.GlobalConfigMain.EnableAssembly Then
                        g_Logging.WriteLog("APP ", 2, "Calculate Asm Properties: " & oDoc.Name & IIf(oDoc.ReadOnly, ", is read only", ", is writable").ToString)
                        SetStatusBar(eSEApp, 4, oDoc.Name)
                        PhysValuesChanged = SE_Asm.SetAsmPhysicalAttributes(WorkDoc, ForceRecalculation)
                        ' Assemblies store the version only when physical values changed, because
                        ' they have no sheet metal step.
                        If PhysValuesChanged Then
                            g_Logging.WriteLog(3, "New Geo.Version: " & WorkDoc.GeometricVersion)
                            SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", CStr(WorkDoc.GeometricVersion))
                        End If

                    End If
                Else
                    g_Logging.WriteLog("APP ", 2, "No Calculation in ASM: " & oDoc.Name)
                End If


            Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igDraftDocument
                ' An active draft sets the lock before its own calculation. A draft that is not
                ' active still gets its variables set but does not lock, and drafts are never
                ' blocked by the lock themselves.
                If IsCurrentDocument(oDoc) Then LockSubstructureCalculation(oDoc)

                If _ProgOptions.GlobalConfigMain.EnableDraft Then
                    Dim WorkDoc As SolidEdgeDraft_VALRETIA.DraftDocument
                    WorkDoc = oDoc
                    g_Logging.WriteLog("APP ", 2, "Calculate Draft Properties: " & oDoc.Name)
                    SE_Draft.SetDraftVariables(WorkDoc)
                End If
        End Select

        g_Logging.WriteLog("APP ", 2, "Set User Properties: " & oDoc.Name)
        ' User properties are set for every document type, including documents whose calculation
        ' the lock skipped and types the Select does not handle.
        SE_Additional_Vars.SetUserProperties(oDoc)

        ' Dialog and mapping exclude each other: when the dialog is enabled and DoDialog is True,
        ' mapping is skipped even if the dialog's own document condition fails.
        If _ProgOptions.GlobalConfigMain.EnableDialog And DoDialog Then

            If IsCurrentDocument(oDoc) Or ShowDialogAfterDocOpen Or ShowDialogBeforeDocSave Then
                g_Logging.WriteLog("APP ", 2, "ShowDialog: " & oDoc.Name)
                ' Cleared before the dialog opens, so a save request shows the dialog at most
                ' once.
                ShowDialogBeforeDocSave = False
                SE_AskProperties.ShowPropertyDialog(oDoc)
            End If
        ElseIf _ProgOptions.GlobalConfigMain.EnablePropertyMapping And DoPropMapping Then
            g_Logging.WriteLog("APP ", 2, "PropertyMapping: " & oDoc.Name)

            'Autor abfragen und mit Mapping Namen ersetzen
            Dim CurrentAuthor As String
            Dim AutorName As String
            Dim AutorMap As String = ""
            CurrentAuthor = SEProperties.GetDocPropertyByID(oDoc, SEProperties.eFileProperties.igFilePropAuthor, AutorMap)
            ' The author is replaced on the first save or when it is empty. The Windows user name
            ' is looked up in the extended configuration to get the name written as author;
            ' otherwise the existing author is kept.
            If IsFirstSave Or CurrentAuthor = "" Then
                AutorName = GetUserName()
                AutorMap = _ProgOptions.GlobalConfigExtended.GetUserByName(AutorName)
                g_Logging.WriteLog("MAP ", 2, String.Format("Change Autor: {0} ({1}) ", AutorMap, AutorName))
                SEProperties.SetDocPropertyByID(oDoc, SEProperties.eFileProperties.igFilePropAuthor, AutorMap)
            End If

            ' Drag out properties
            SE_PropMapping.SetMappedProperties(oDoc)

        End If

        g_Logging.WriteLog("APP ", 2, "End Set User Properties: " & oDoc.Name)


        ' Code 0 clears the text that the calculation steps wrote.
        SetStatusBar(eSEApp, 0, "")

        g_Logging.WriteLog("APP ", 0, "End Set Properties")
        eSEApp = Nothing

        g_Logging.UnindentLog()
        Return ProcessOK

    End Function


    ''' <summary>
    ''' Get Computer Username
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserName() As String
        Dim UserName As String = "??"


        Dim MyIdent As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()

        Dim s() As String = MyIdent.Name.Split("\"c)
        If s.Length = 2 Then
            UserName = s(1)

        Else
            UserName = s(0)
        End If

        Return UserName
    End Function


    ''' <summary>
    ''' Prüft ob geöffnetes Dokument auch das aktive Fenster ist
    ''' </summary>
    ''' <param name="thisDocument">Zu prüfendes Dokumente</param>
    ''' <returns>Fenster gefunden</returns>
    ''' <remarks></remarks>
    Public Function IsCurrentDocument(ByVal thisDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As Boolean
        ' Both names are lowercased, so paths differing only in case match. With no active
        ' document the CType yields Nothing and the FullName access throws.
        Dim ThisDocumentFullname As String = thisDocument.FullName.ToLower
        Dim ActiveDocumentFullname As String = CType(thisDocument.Application.ActiveDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument).FullName.ToLower

        Return (ThisDocumentFullname = ActiveDocumentFullname)

    End Function

    ''' <summary>
    ''' Prüfen, ob Geometry version sich geändert hat
    ''' </summary>
    ''' <param name="thisDocument">Zu prüfendes Dokumente</param>
    ''' <returns>Geometry geändert</returns>
    ''' <remarks></remarks>
    Public Function IsDocumentGeoChanged(ByVal thisDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As Boolean
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "APP "

        ' An exception anywhere in the block is swallowed. If it comes before the assignment, the
        ' function returns the Boolean default False, and the indent is still undone.
        Try
            ' Reads the version that SetPropertiesAndVariablesDoc stored after its last
            ' calculation or export.
            Dim PrevGeoVersion As String = SEProperties.GetDocCustomProperty(thisDocument, "__PAP_Phys_Version")
            Dim NowVersion As Integer = 0
            ' Only the non-synchronous part, sheet metal and assembly types are read. Any other
            ' type, including the synchronous ones, is compared using 0.
            Select Case thisDocument.Type
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument
                    NowVersion = TryCast(thisDocument, SolidEdgePart_VALRETIA.PartDocument).GeometricVersion
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument
                    NowVersion = TryCast(thisDocument, SolidEdgePart_VALRETIA.SheetMetalDocument).GeometricVersion
                Case SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igAssemblyDocument
                    NowVersion = TryCast(thisDocument, SolidEdgeAssembly_VALRETIA.AssemblyDocument).GeometricVersion
            End Select

            ' The comparison is between strings: a stored "12" against current version 12 gives
            ' False, and against 13 gives True.
            IsDocumentGeoChanged = (PrevGeoVersion <> CStr(NowVersion))

            If IsDocumentGeoChanged Then
                g_Logging.WriteLog("APP ", 2, thisDocument.Name & " Geometry changed, " & PrevGeoVersion & "-->" & NowVersion.ToString)
            Else
                g_Logging.WriteLog("APP ", 2, thisDocument.Name & " Geometry not changed")

            End If

        Catch ex As Exception

        End Try


        g_Logging.UnindentLog()
    End Function

    'Status Bar helper
    Public Sub SetStatusBar(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ByVal ThisFunction As Integer, ByVal Filename As String)
        Dim NowPartbar As Integer = 0

        ' The current status bar part is remembered and the text is written to part 1. The old
        ' part is restored afterwards only if it was greater than 0.
        NowPartbar = oApp.ActiveStatusBarPart
        If NowPartbar <> 1 Then oApp.ActiveStatusBarPart = 1

        ' The codes match the callers above: 0 clears, 1 part physical, 2 sheet metal physical, 3
        ' sheet metal properties, 4 assembly. Any other code leaves the text unchanged.
        Select Case ThisFunction
            Case 0 : oApp.StatusBar = ""
            Case 1 : oApp.StatusBar = "Berechne Physikalische Eigenschaften PAR: " & Filename
            Case 2 : oApp.StatusBar = "Berechne Physikalische Eigenschaften PSM: " & Filename
            Case 3 : oApp.StatusBar = "Berechne SheetMetal Eigenschaften: " & Filename
            Case 4 : oApp.StatusBar = "Berechne Physikalische Eigenschaften ASM: " & Filename
        End Select

        If NowPartbar > 0 Then oApp.ActiveStatusBarPart = NowPartbar
    End Sub

End Module

    ''' <summary>
    ''' Main Log, kann unter Setup Konfiguriert werden
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class Log_Helper

        ''' <summary>
        ''' Level of debug details, logged at Debug.
        ''' </summary>
        Public Const MSG_DEBUG_INFO As Integer = 1

        ''' <summary>
        ''' _Level and _LoggingModule persist between calls: the shorter WriteLog overloads reuse
        ''' whatever the last call set.
        ''' </summary>
        Private _logger As log4net.ILog
        ''' <summary>
        ''' Tracks the value that IndentLog and UnindentLog push to VALRETIAIndentConverter.Indent.
        ''' </summary>
        Private _Indent As Integer = 0
        Private _Level As Integer = 0
        Private _LoggingModule As String
        ''' <summary>
        ''' Messages with a level above this limit are dropped; level 0 is always written.
        ''' </summary>
        Private _LoggingLevelMax As Integer = 10      'Debug an und high
        Private _LoggingFilename As String


        Public Sub New(ByVal logger As log4net.ILog)
            _logger = logger
        End Sub

        Public Property LoggingModule() As String
            Get
                Return _LoggingModule
            End Get
            Set(ByVal value As String)
                _LoggingModule = value
            End Set
        End Property
        Public Property LoggingLevelMax() As Integer
            Get
                Return _LoggingLevelMax
            End Get
            Set(ByVal value As Integer)
                _LoggingLevelMax = value
            End Set
        End Property

        Public Property LoggingFilename() As String
            Get
                Return _LoggingFilename
            End Get
            Set(ByVal value As String)
                _LoggingFilename = value
            End Set
        End Property


        ''' <summary>
        ''' Resets module, level and indent so the separator and first message go out at level 0 as
        ''' Info. VALRETIAIndentConverter.Indent is left as it was.
        ''' </summary>
        Public Sub StartLog(ByVal message As String)
            _LoggingModule = ""
            _Indent = 0
            _Level = 0
            _logger.Info("===================================")
            WriteLog(message)
        End Sub

        Public Sub KillLog()
        End Sub


        Public Sub WriteLog(ByVal ModName As String, ByVal Level As Integer, ByVal Indent As Integer, ByVal Message As String)
            _LoggingModule = ModName
            _Level = Level
            ' Sets the counter directly without updating VALRETIAIndentConverter.Indent. The next
            ' IndentLog or UnindentLog counts on from this value.
            _Indent = Indent
            WriteLog(Message)
        End Sub

        ''' <summary>
        ''' Keeps the current indent and changes module and level, which stay set for later shorter
        ''' calls.
        ''' </summary>
        Public Sub WriteLog(ByVal ModName As String, ByVal Level As Integer, ByVal Message As String)
            _LoggingModule = ModName
            _Level = Level
            WriteLog(Message)
        End Sub

        ''' <summary>
        ''' Keeps the module from the previous call; only the level changes.
        ''' </summary>
        Public Sub WriteLog(ByVal Level As Integer, ByVal Message As String)
            _Level = Level
            WriteLog(Message)
        End Sub


        ''' <summary>
        ''' Write Log Entry to Logfile
        ''' </summary>
        ''' <param name="Message"></param>
        Public Sub WriteLog(ByVal Message As String)
            ' Level 0 always goes out as Info. Levels up to LoggingLevelMax go out as Trace when
            ' above 1 and as Debug otherwise, which also covers negative levels. With the default
            ' limit of 10, level 2 is Trace, level 1 is Debug and level 11 is dropped.
            If _Level = 0 Then
                _logger.InfoFormat("({0}[{1}]) {2}", _LoggingModule, _Level, Message)

            ElseIf _Level <= _LoggingLevelMax Then
                If _Level > 1 Then
                    ' log4net's ILog has no Trace shortcut, so the call goes through the
                    ' underlying ILogger, with this class given as the calling type.
                    _logger.Logger.Log(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType,
                                       log4net.Core.Level.Trace,
                                       String.Format("({0}[{1}]) {2}", _LoggingModule, _Level, Message), Nothing)
                Else
                    _logger.DebugFormat("({0}[{1}]) {2}", _LoggingModule, _Level, Message)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Erhöhe Einrückung für nachfolgende Logeinträge
        ''' </summary>
        Public Sub IndentLog()
            _Indent += 1
            ' The counter is pushed to the shared converter after each change, so the log layout
            ' follows it.
            VALRETIAIndentConverter.Indent = CUInt(_Indent)
        End Sub


        ''' <summary>
        ''' Vermindere Einrückung für nachfolgende Logeinträge
        ''' </summary>
        Public Sub UnindentLog()
            ' At 0 the counter stays at 0 and the converter is not touched, so extra UnindentLog
            ' calls have no effect.
            If _Indent > 0 Then
                _Indent -= 1
                VALRETIAIndentConverter.Indent = CUInt(_Indent)
            Else
                _Indent = 0
            End If
        End Sub

    End Class
