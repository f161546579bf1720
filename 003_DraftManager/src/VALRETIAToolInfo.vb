Imports PBUTool.PBUToolInterfaces1

''' <summary>
''' Reports the tool's name, description, key and language to the hosting framework; name and
''' description come from the language file.
''' </summary>
Public Class VALRETIAToolInfo
    Implements IPBUToolInfo

    Private _Nls As VALRETIA.Framework.Text.NLS
    Private _culture As String = ""

    ''' <summary>
    ''' The language texts of the tool: the culture's file, en-US when that one is missing. LastError
    ''' tells when neither loaded.
    ''' </summary>
    Friend Shared Function LoadNls(ByVal Culture As String) As VALRETIA.Framework.Text.NLS
        Dim Nls As New VALRETIA.Framework.Text.NLS
        Nls.AppName = "DraftMgr"
        Nls.LangFilePath = ToolBase.GetLanguageSource(My.Application.Info.DirectoryPath)
        Nls.Language = Culture
        If Nls.LastError <> "" AndAlso Culture <> "en-US" Then
            Nls.Language = "en-US"
        End If
        Return Nls
    End Function

    Public Function GetLanguage() As String Implements IPBUToolInfo.GetLanguage
        If _Nls Is Nothing Then SetLanguage("en-US")
        Return _culture
    End Function

    Public Sub SetLanguage(ByVal Language As String) Implements IPBUToolInfo.SetLanguage
        _Nls = LoadNls(Language)
        _culture = _Nls.Language
    End Sub

    Public Function GetToolShortName() As String Implements IPBUToolInfo.GetToolShortName
        Return "DraftMgr"
    End Function

    Public Function GetToolName() As String Implements IPBUToolInfo.GetToolName
        GetLanguage()
        Return _Nls.GetNLString("VALRETIATool.ToolName")
    End Function

    Public Function GetToolDescription() As String Implements IPBUToolInfo.GetToolDescription
        GetLanguage()
        Return _Nls.GetNLString("VALRETIATool.ToolDesc")
    End Function

    Public Function GetToolIndex() As Integer Implements IPBUToolInfo.GetToolIndex
        'order for listing tools
        Return 8
    End Function

    Public Function GetToolKey() As String Implements IPBUToolInfo.GetToolKey
        'unique key for program version and file version
        Return "{974C2D99-80FB-4764-AD72-79893DC222A9}"
    End Function

    Public Function GetToolSEVersion() As Integer Implements IPBUToolInfo.GetToolSEVersion
        Return 110
    End Function

End Class
