' Replacement of the maker's language-text class: reads <LangFilePath>\<culture>\<AppName>.lng,
' plain "[Section]" / "Key=Value" lines, looked up as "Section.Key"; {0}, {1} .. in a value take
' the substitutions.
Imports System.IO

Namespace VALRETIA.Framework.Text

    Public Class NLS
        Private _Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private _Language As String = ""

        Public Property LangFilePath As String = ""
        Public Property AppName As String = ""
        Public Property LastError As String = ""

        ''' <summary>Setting it loads that culture's file; the getter tells the culture loaded.</summary>
        Public Property Language As String
            Get
                Return _Language
            End Get
            Set(value As String)
                Dim fileName As String = Path.Combine(LangFilePath, value, AppName & ".lng")
                If Not File.Exists(fileName) Then
                    LastError = "Language file not found: " & fileName
                    Return
                End If
                Dim texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim section As String = ""
                For Each rawLine As String In File.ReadAllLines(fileName)
                    Dim line As String = rawLine.Trim()
                    If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                        section = line.Substring(1, line.Length - 2).Trim()
                    ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                        Dim pos As Integer = line.IndexOf("="c)
                        texts(section & "." & line.Substring(0, pos).Trim()) = line.Substring(pos + 1).Trim().Replace("\n", vbCrLf)
                    End If
                Next
                _Texts = texts
                _Language = value
                LastError = ""
            End Set
        End Property

        ''' <summary>The text of a key; rc 0 found, 1 key missing (the key is returned), 2 substitution error.</summary>
        Public Function GetNLString(Key As String) As String
            Return GetNLString(Key, 0, Nothing)
        End Function

        Public Function GetNLString(Key As String, ByRef rc As Integer) As String
            Return GetNLString(Key, rc, Nothing)
        End Function

        Public Function GetNLString(Key As String, ByRef rc As Integer, ByVal ParamArray Substitutes() As Object) As String
            Dim text As String = Nothing
            If Not _Texts.TryGetValue(Key, text) Then
                rc = 1
                Return Key
            End If
            rc = 0
            If Substitutes Is Nothing OrElse Substitutes.Length = 0 Then Return text
            Try
                Return String.Format(text, Substitutes)
            Catch ex As FormatException
                rc = 2
                Return text
            End Try
        End Function

        ''' <summary>The number of a key; rc 1 key missing, 3 value not a number.</summary>
        Public Function GetNLInt(Key As String, Optional ByRef rc As Integer = 0) As Integer
            Dim value As Integer
            Dim text As String = GetNLString(Key, rc)
            If rc = 0 AndAlso Not Integer.TryParse(text, value) Then rc = 3
            Return value
        End Function
    End Class

End Namespace
