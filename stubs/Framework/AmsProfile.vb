' Replacement of AMS.Profile (a third-party INI reader that no package registry serves), with the
' members the tools call: an INI file read by section and entry, values typed after the default
' given, written back on SetValue unless read-only.
Imports System.IO

Namespace AMS.Profile

    Public MustInherit Class Profile
        Public Property [ReadOnly] As Boolean

        Public MustOverride Function GetValue(Section As String, Entry As String) As Object
        Public MustOverride Sub SetValue(Section As String, Entry As String, Value As Object)

        Public Function HasEntry(Section As String, Entry As String) As Boolean
            Return GetValue(Section, Entry) IsNot Nothing
        End Function

        ''' <summary>The entry converted to the type of the default; the default when missing or not convertible.</summary>
        Public Function GetValue(Section As String, Entry As String, DefaultValue As Object) As Object
            Dim text As Object = GetValue(Section, Entry)
            If text Is Nothing Then Return DefaultValue
            Try
                If TypeOf DefaultValue Is Integer Then Return CInt(text)
                If TypeOf DefaultValue Is Boolean Then Return CBool(text)
            Catch ex As InvalidCastException
                Return DefaultValue
            End Try
            Return text
        End Function
    End Class

    Public Class Ini
        Inherits Profile

        Private ReadOnly _File As String

        Public Sub New(FileName As String)
            _File = FileName
        End Sub

        Private Function ReadAll() As List(Of String)
            Return If(File.Exists(_File), File.ReadAllLines(_File).ToList(), New List(Of String))
        End Function

        ''' <summary>Index of the entry's line, or of the line after its section's last line (-1 without section) in found = False.</summary>
        Private Shared Function Locate(lines As List(Of String), Section As String, Entry As String, ByRef found As Boolean) As Integer
            Dim inSection As Boolean = False
            Dim sectionEnd As Integer = -1
            found = False
            For i As Integer = 0 To lines.Count - 1
                Dim line As String = lines(i).Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    inSection = String.Equals(line.Substring(1, line.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase)
                    If inSection Then sectionEnd = i + 1
                ElseIf inSection AndAlso line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    If String.Equals(line.Substring(0, line.IndexOf("="c)).Trim(), Entry, StringComparison.OrdinalIgnoreCase) Then
                        found = True
                        Return i
                    End If
                    sectionEnd = i + 1
                End If
            Next
            Return sectionEnd
        End Function

        Public Overrides Function GetValue(Section As String, Entry As String) As Object
            Dim lines As List(Of String) = ReadAll()
            Dim found As Boolean
            Dim i As Integer = Locate(lines, Section, Entry, found)
            If Not found Then Return Nothing
            ' as the Windows profile functions do, one pair of enclosing quotes is dropped
            Dim value As String = lines(i).Substring(lines(i).IndexOf("="c) + 1).Trim()
            If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
            Return value
        End Function

        Public Overrides Sub SetValue(Section As String, Entry As String, Value As Object)
            If [ReadOnly] Then Throw New InvalidOperationException("The profile is read-only: " & _File)
            Dim lines As List(Of String) = ReadAll()
            Dim found As Boolean
            Dim i As Integer = Locate(lines, Section, Entry, found)
            Dim line As String = Entry & "=" & Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
            If found Then
                lines(i) = line
            ElseIf i >= 0 Then
                lines.Insert(i, line)
            Else
                lines.Add("[" & Section & "]")
                lines.Add(line)
            End If
            File.WriteAllLines(_File, lines)
        End Sub
    End Class

End Namespace
