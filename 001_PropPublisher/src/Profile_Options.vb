Imports VALRETIA.Framework.Profile.PAPFileEntry
Imports System.IO
Imports VALRETIA.SolidEdge

Module ToolBase
    ' SE release this tool was done in
    Public Const MY_SE_VERSION As Integer = 110
    ''' <summary>
    ''' Text form of MY_SE_VERSION, used where the version must be part of a constant string path.
    ''' Change both together.
    ''' </summary>
    Public Const MY_SE_VERSION_STR As String = "110"
    ' index of the tool in the tool INI file 
    Public Const MY_TOOL_INDEX As Integer = 7
    ' the short name og the Tool - should be 8 chars or less (PBUCommon X86 version!)
    Public Const MY_SHORT_NAME As String = "AdvProp" 'Max 8 Buchstaben
    ' full name of the tool
    Public Const MY_NAME As String = "Property Publisher"
    ' short description
    Public Const MY_DESC As String = "Fill file properties and variables with values (Part, SheetMetal, Assembly, drawing, variables, combinations, dialog)"
    ' the total count of commands for this tool
    Public Const MY_TOOL_COMMAND_COUNT As Integer = 0
    'Tool UID for VB Tool Development ProdID
    Public Const MY_TOOL_UID As String = "{F7E6D44C-5109-4c97-A531-D690E1DCC603}"
    ' the tool category for global configuraton file:
    Friend Const GLOBAL_PREF_CLASS_CAT As String = "PBUToolGlobalPreferences"

    ' the version independent language identifier readed from Registry   => SHOUDL BE ALWAYS ENGLISH of ALWAYS TRANSLATED ! (because of error if incorrect lang)
    Public Const MY_TOOL_DEFAULT_LANGUAGE As String = "en-US"

    Private Const PRIVATE_REG_SUB_PATH As String = "Software\PBU\SE Tools\Version " & MY_SE_VERSION_STR & "\Tools"
    Friend Const PRIVATE_CONFIG_FILE_SUB_PATH As String = "PBU\PBU_Tools"

    Public Const LOG_FILE_NAME As String = "AdvPropPublish.log"
    Public Const VARIABLE_COMMENT As String = "PBU AdvPropPublisher, published this variable"
    Public Const VARIABLE_OLD_COMMENT As String = "PBU AdvPropPublisher, old variable, do not use"
    Public Const VARIABLE_ERROR_VAR_COMMENT As String = "PBU AdvPropPublisher, variable not defined: "
    Public Const VARIABLE_ERROR_COMMENT As String = "PBU AdvPropPublisher, value not valid"
    Public Const PHYS_VERSION_NUMBER As String = "__PAP_Phys_Version"

    ''' <summary>
    ''' These match the OLE VARTYPE codes VT_I4, VT_R8, VT_BOOL, VT_LPSTR and VT_FILETIME.
    ''' </summary>
    Public Const SE_Proptype_Long As Integer = 3
    Public Const SE_Proptype_Double As Integer = 5
    Public Const SE_Proptype_Boolean As Integer = 11
    Public Const SE_Proptype_String As Integer = 30
    Public Const SE_Proptype_Date As Integer = 64

    Public Const TYPE_NAME_Long As String = "Long"
    Public Const TYPE_NAME_Short As String = "Short"
    Public Const TYPE_NAME_Integer As String = "Integer"
    Public Const TYPE_NAME_Double As String = "Double"
    Public Const TYPE_NAME_Single As String = "Single"
    Public Const TYPE_NAME_Boolean As String = "Boolean"
    Public Const TYPE_NAME_String As String = "String"
    Public Const TYPE_NAME_Date As String = "Date"

    Public Declare Auto Function SetParent Lib "user32.dll" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    'Getting Language
    Friend Function GetLanguageSource(Startpath As String) As String
        Dim Path As String = ""
        ' The Languages folder is a sibling when started from a folder named Tools (in any case),
        ' otherwise a subfolder. For example, ...\Tools gives ...\Languages and ...\Bin gives
        ' ...\Bin\Languages.
        Dim Dir As DirectoryInfo = New DirectoryInfo(Startpath)
        If Dir.Name.ToLower = "tools" Then
            Path = Dir.Parent.FullName & "\Languages"
        Else
            Path = Dir.FullName & "\Languages"
        End If
        Return Path
    End Function

    Friend Function RegistryPath() As String
        ' Relative key without the Software root. MY_SE_VERSION 110 gives "PBU\SE Tools\Version
        ' 110\Tools\AdvProp".
        Return "PBU\SE Tools\Version " & MY_SE_VERSION & "\Tools\" & MY_SHORT_NAME
    End Function

    ' Release reference to COM object
    Friend Sub ReleaseCOM(ByVal ComObject As Object)
        ' Nothing and objects that are no COM objects are skipped. This drops one reference of the
        ' runtime wrapper; once its count reaches zero, no variable holding the same object may use it.
        If Not ComObject Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(ComObject) Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ComObject)
        End If
    End Sub

    ' Status bar helper: shows the text in the application's status bar, "" clears it.
    Friend Sub SetStatusBar(ByVal oApp As SolidEdgeFramework_VALRETIA.Application, ByVal Text As String)
        oApp.StatusBar = Text
    End Sub

    '----------------------------------------------------------------------------------
    ' get SE COM type of object
    Friend Function GetSEObjectCOMType(ByRef SEObject As Object) As Integer
        Dim iRes As Integer
        Try
            ' Late-bound read of the COM property "Type". Any failure, such as no such property,
            ' Nothing or a non-numeric value, yields 0, so 0 means the type is unknown.
            iRes = CInt(SEObject.GetType().InvokeMember( _
            "Type", _
            System.Reflection.BindingFlags.GetProperty, _
            Nothing, _
            SEObject, _
            Nothing))
        Catch ex As Exception
            iRes = 0
        End Try
        GetSEObjectCOMType = iRes
    End Function

End Module


''' <summary>
''' Reports name, description, index, key, version and language to the host tool framework. Name and
''' description come from the language file once a language is set.
''' </summary>
Public Class PBUToolInfo
    Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo

    Dim m_ToolName As String             ' filled based on parameter TOOLNAME in Language file
    Dim m_ToolDescription As String      ' filled based on parameter DESCRIPTION in Language file
    Dim m_Nls As VALRETIA.Framework.Text.NLS
    Dim m_culture As String
    Public Sub New()
        ' These defaults let the host get English text if it asks for the name before any language
        ' has been loaded.
        m_ToolName = "Property Publisher"   ' will be replaced by value in language file after localisation
        m_ToolDescription = "Fill file properties and variables with values (Part, SheetMetal, Assembly, drawing, variables, combinations, dialog)" ' 'will be replaced by value in language file after localisation
    End Sub

    Public Function GetLanguage() As String Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetLanguage

        ' Only the first call loads a language, and that is always en-US. Later calls return the
        ' cached culture, including one set by SetLanguage.
        If m_Nls Is Nothing Then
            m_Nls = New VALRETIA.Framework.Text.NLS
            m_culture = SetMyLanguage("en-US")
        End If

        GetLanguage = m_culture
    End Function
    Public Sub SetLanguage(ByVal Language As String) Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.SetLanguage
        ' Unlike GetLanguage, this reloads the language file on every call.
        If m_Nls Is Nothing Then m_Nls = New VALRETIA.Framework.Text.NLS
        m_culture = SetMyLanguage(Language)
    End Sub

    Public Function GetToolShortName() As String Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolShortName
        GetToolShortName = MY_SHORT_NAME
    End Function
    Public Function GetToolName() As String Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolName
        GetToolName = m_ToolName
    End Function

    Public Function GetToolDescription() As String Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolDescription
        GetToolDescription = m_ToolDescription
    End Function
    Public Function GetToolIndex() As Integer Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolIndex
        GetToolIndex = MY_TOOL_INDEX
    End Function
    Public Function GetToolKey() As String Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolKey
        GetToolKey = MY_TOOL_UID
    End Function
    Public Function GetToolSEVersion() As Integer Implements Global.PBUTool.PBUToolInterfaces1.IPBUToolInfo.GetToolSEVersion
        GetToolSEVersion = MY_SE_VERSION
    End Function

    ' Language file is in current Language subdir "APPNAME.lng" . If it cant be loaded using other TRYLANG, the message is shown. 
    ' As an example in a standalone tool this change is directly done in the ribbon. But with new system we can only trigger if something was changed and then ribbon UI should be refreshed => trigger event => Connect has atached as handler.
    ' we must avoid FIRING the Event loop would be endless ! (even if it is not used in VB (no MACRO!))
    ' =>  returning the langauge
    Private Function SetMyLanguage(ByVal Culture As String) As String
        Dim nRC As Integer
        ' Path and AppName must be set before Language, because assigning Language is what loads
        ' the file.
        m_Nls.LangFilePath = ""
        m_Nls.AppName = MY_SHORT_NAME
        m_Nls.LangFilePath = GetLanguageSource(My.Application.Info.DirectoryPath)
        'need to trigger before name from LANG is readed to avoid frozen message Box... 
        Try
            m_Nls.Language = Culture
            SetMyLanguage = m_Nls.Language
            ' On a load error the result is en-US after a working fallback, or "" if the fallback
            ' also fails. A failing en-US request returns whatever the NLS object reports. An
            ' exception is swallowed and leaves the result as assigned so far.
            If m_Nls.LastError <> "" Then
                MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
                If Culture <> "en-US" Then      'falls local lang file nicht gefunden wurde, try englischen FALLBACK
                    m_Nls.Language = "en-US"
                    If m_Nls.LastError <> "" Then
                        MsgBox("Language file error: " & m_Nls.LastError, MsgBoxStyle.Exclamation, MY_NAME)
                        SetMyLanguage = ""
                    Else
                        SetMyLanguage = "en-US"
                    End If
                End If

            End If
        Catch
        End Try

        m_ToolName = m_Nls.GetNLString("PBUTool.ToolName", nRC, Nothing)
        ' nRC above 0 means the key lookup failed, so the built-in constants are kept. This runs
        ' even when loading failed.
        If nRC > 0 Then
            m_ToolName = MY_NAME    ' 'will be replaced by value in language file after localisation
        End If
        m_ToolDescription = m_Nls.GetNLString("PBUTool.ToolDesc", nRC, Nothing)
        If nRC > 0 Then
            m_ToolDescription = MY_DESC   ' 'will be replaced by value in language file after localisation
        End If

    End Function

    Private Sub ShowLangFileError(RC As Integer, Tip As String, ByRef FoundError As Boolean)
        Dim Message As String = ""
        If RC = 0 Then
            ' key found
        Else
            If RC = 1 Then
                Message = "Key: " & Tip & " not found"
            ElseIf RC = 2 Then
                Message = "Substitute error: " & Tip
            ElseIf RC = 3 Then
                Message = "Value error: " & Tip
            End If
            MsgBox(Message, MsgBoxStyle.Exclamation, MY_NAME)
            FoundError = True
        End If
    End Sub


End Class
