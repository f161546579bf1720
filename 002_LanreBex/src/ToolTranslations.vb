Imports System.IO

''' <summary>
''' Reads a translation file of the global folder: a first line "Key;DE;EN;FR" that names the
''' languages, then one line per key with its text in each language ("fitSize;Passmaß;Fit size;Cote").
''' Lines starting with ";" are comments. The file is UTF-8 and named after its name with ".txt".
''' </summary>
Friend Module ToolTranslations

    Friend Function InitTranslationFile(ByVal Path As String, ByVal Name As String) As LangTranslations
        Dim Translations As New LangTranslations
        Dim FileName As String = IO.Path.Combine(Path, Name & ".txt")
        If Not File.Exists(FileName) Then Return Translations

        Dim Languages() As String = Nothing
        For Each Line As String In File.ReadAllLines(FileName)
            If Line.Trim = "" OrElse Line.StartsWith(";") Then Continue For
            Dim Fields() As String = Line.Split(";"c)
            If Languages Is Nothing Then
                Languages = Fields
            Else
                For i As Integer = 1 To Math.Min(Fields.Length, Languages.Length) - 1
                    Translations.SetText(Fields(0).Trim, Languages(i).Trim, Fields(i).Trim)
                Next
            End If
        Next
        Return Translations
    End Function

End Module

''' <summary>
''' Texts by key and language (language codes such as DE, EN, FR, in any case).
''' </summary>
Friend Class LangTranslations
    Private ReadOnly _Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Friend Sub SetText(ByVal Key As String, ByVal Language As String, ByVal Text As String)
        _Texts(Key & "|" & Language) = Text
    End Sub

    ''' <summary>The text of the key in the language; the key itself when the file has none.</summary>
    Friend Function GetText(ByVal Key As String, ByVal Language As String) As String
        Dim Text As String = Nothing
        If _Texts.TryGetValue(Key & "|" & Language, Text) Then Return Text
        Return Key
    End Function

End Class
