' Supplies the host framework, through IPBUToolInfo, with the tool's name, description, short
' name, listing index, key and required host version. The name and description start as English
' defaults and are replaced from the language file whenever SetMyLanguage runs; a key that fails
' restores its default. GetLanguage loads en-US only on the first call, while the shared text
' object is still missing, whereas SetLanguage reloads for the given culture on every call.
Imports PBUTool.PBUToolInterfaces1

Public Class VALRETIAToolInfo
    Implements IPBUToolInfo
    Private _ToolName As String = "Tolerance Table"
    Private _ToolDescription As String = "Generate table of dimension tolerances on the drawing"

    Private Shared _Nls As VALRETIA.Framework.Text.NLS
    ''' <summary>
    ''' Returns Nothing until GetLanguage or SetLanguage has created the text object.
    ''' </summary>
    Friend Shared Function GetNLS() As VALRETIA.Framework.Text.NLS
        Return _Nls
    End Function

    Private _culture As String
    Public Function GetLanguage() As String Implements IPBUToolInfo.GetLanguage
        If _Nls Is Nothing Then
            _Nls = New VALRETIA.Framework.Text.NLS
            _culture = SetMyLanguage("en-US")
        End If
        Return _culture
    End Function

    Public Sub SetLanguage(ByVal Language As String) Implements IPBUToolInfo.SetLanguage
        If _Nls Is Nothing Then
            _Nls = New VALRETIA.Framework.Text.NLS
        End If
        _culture = SetMyLanguage(Language)
    End Sub

    Public Function GetToolShortName() As String Implements IPBUToolInfo.GetToolShortName
        Return "ClsTab"
    End Function

    Public Function GetToolName() As String Implements IPBUToolInfo.GetToolName
        Return _ToolName
    End Function

    Public Function GetToolDescription() As String Implements IPBUToolInfo.GetToolDescription
        Return _ToolDescription
    End Function

    Public Function GetToolIndex() As Integer Implements IPBUToolInfo.GetToolIndex
        'order for listing tools
        Return 4
    End Function

    Public Function GetToolKey() As String Implements IPBUToolInfo.GetToolKey
        'unique key for program version and file version
        Return "{E09F1CA6-8902-413e-A2F4-EEC3C46D4392}"
    End Function

    Public Function GetToolSEVersion() As Integer Implements IPBUToolInfo.GetToolSEVersion
        ' This is the same version that VALRETIATool.Initialize requires from the running
        ' application.
        Return 110
    End Function

    ''' <summary>
    ''' If the requested culture fails, the error is shown and en-US is tried; a second failure
    ''' returns an empty culture. When en-US itself was requested and fails, the returned value is
    ''' whatever language the object reports.
    ''' </summary>
    Private Function SetMyLanguage(ByVal Culture As String) As String
        Dim RC As Integer

        _Nls.LangFilePath = ""
        _Nls.AppName = "ClsTab"
        _Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        _Nls.Language = Culture
        Dim LoadedCulture As String = _Nls.Language
        If _Nls.LastError <> "" Then
            MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, "Tolerance Table")
            If Culture <> "en-US" Then
                _Nls.Language = "en-US"
                If _Nls.LastError <> "" Then
                    MsgBox("Language file error: " & _Nls.LastError, MsgBoxStyle.Exclamation, "Tolerance Table")
                    LoadedCulture = ""
                Else
                    LoadedCulture = "en-US"
                End If
            End If
        End If

        ' An RC above 0 restores the default, so a missing key keeps the built-in English text.
        _ToolName = _Nls.GetNLString("VALRETIATool.ToolName", RC)
        If RC > 0 Then
            _ToolName = "Tolerance Table"
        End If
        _ToolDescription = _Nls.GetNLString("VALRETIATool.ToolDesc", RC)
        If RC > 0 Then
            _ToolDescription = "Generate table of dimension tolerances on the drawing"
        End If


        Return LoadedCulture
    End Function

    ''' <summary>
    ''' Uses the same code-to-message mapping as VALRETIATool, titled "Tolerance Table"; an RC
    ''' outside 1 to 3 shows an empty message but still sets FoundError.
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
            MsgBox(Message, MsgBoxStyle.Exclamation, "Tolerance Table")
            FoundError = True
        End If

    End Sub

End Class
