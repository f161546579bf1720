Module StringFunctions
    Public Function sGetNamedSubString(ByRef nStart As Integer, ByVal sSource As String, ByVal sMarkerChar1 As String, Optional ByVal sMarkerChar2 As String = "") As String
        '*********************************************************
        'Diese Funktion liefert den Inhalt eines Teilstrings zwischen zwei Markierungszeichen.
        'Ausgehend von nStart wird der Teilstring von der ersten Markierung bis zur
        'zweiten Markierung gesucht.
        'Der Index nStart wird bei erfolgter Suche nach der Anfangsmarkierung des
        'gefundenen Teilstrings gesetzt, im Fehlerfall (keine Anfangsmarkierung oder kein Teilstring mehr
        'vorhanden - der nicht die leerer Name ist) wird nStart auf -1 gesetzt
        'der Rückgabewert von sGetNamedSubString() ist der Teilstring zwischen sMarkerChar1 und sMarkerChar2
        Dim nPos1 As Integer
        Dim nPos2 As Integer
        Dim sMarkerChar As String
        Dim sNamedSubString As String = ""

        ' With no second marker, the first marker also closes the substring.
        If sMarkerChar2 = "" Then
            sMarkerChar = sMarkerChar1
        Else
            sMarkerChar = sMarkerChar2
        End If

        On Error GoTo sGetNamedSubString_Err

        ' nStart is 0-based. On a match the text between the markers is returned without them, and
        ' nStart moves one past the closing marker so repeated calls walk the string. Example:
        ' "a'P1'b" from 0 with "'" gives "P1" and nStart 5. Without a closing marker the rest of
        ' the string is returned. With no opening marker the result is "" and nStart is -1.
        nPos1 = sSource.IndexOf(sMarkerChar1, nStart)
        If nPos1 = -1 Then
            nPos2 = -1
            nStart = -1
        Else
            nPos2 = sSource.IndexOf(sMarkerChar, nPos1 + 1)
            If nPos2 = -1 Then
                nPos2 = Len(sSource)
            End If
            nStart = nPos2 + 1
        End If

        If nPos1 >= 0 And nPos2 >= 0 Then
            sNamedSubString = sSource.Substring(nPos1 + 1, nPos2 - nPos1 - 1)
        End If

sGetNamedSubString_Exit:
        sGetNamedSubString = sNamedSubString
        Exit Function
' Any exception returns "" and ends the scan: nStart is -1.
sGetNamedSubString_Err:
        sNamedSubString = ""
        nStart = -1
        GoTo sGetNamedSubString_Exit
    End Function
    Public Function sReplaceNamedSubString(ByVal sSource As String, ByVal sReplName As String, ByVal sNewString As String, ByVal sMarkerChar1 As String, Optional ByVal sMarkerChar2 As String = "") As String
        '*********************************************************
        'Diese Funktion ersetzt den Inhalt eines Teilstrings zwischen zwei Markierungszeichen.
        'Ausgehend vom Anfang des Strings wird der zu ersetzende Teilstring von der ersten Markierung bis zur
        'zweiten Markierung gesucht.
        'Stimmt der Teilstring mit dem als Argument übergebenen zu ersetzenden Teilstring (sReplaceName)
        'überein, wird der Teilstring durch den als Argument übergebenen neuen String (sNewString) ersetzt.
        'sReplName definiert den Teilstring der durch den nachfolgend definierten Inhalt sNewString ersetzt werden soll
        'Es kann auch nur ein 1 Zeichen als Markierungszeichen verwendet werden
        'der Rückgabewert von sReplaceNamedSubString() ist der ABSOLUTE(!) Teilstring zwischen sMarkerChar1 und sMarkerChar2
        '[inkl. der Trennzeichen, die sich NICHT NUR auf den inneren REF-String beziehen(!)]
        'zB:
        '   " ' ", "&IDENT", "=W4"
        'ersetzt: 'P1' = "&IDENT" umgebende Hochkommata müssen bereits in der Anweisung sein
        Dim nPos1 As Integer
        Dim nPos2 As Integer
        Dim sMarkerChar As String
        Dim sNamedSubString As String
        Dim sWork As String

        sWork = sSource
        If sMarkerChar2 = "" Then
            sMarkerChar = sMarkerChar1
        Else
            sMarkerChar = sMarkerChar2
        End If

        ' Replaces the whole marked span, markers included, at every match. Example: "'P1' = 5"
        ' with "P1" and "X" gives "X = 5".
        nPos1 = sWork.IndexOf(sMarkerChar1)
        nPos2 = sWork.IndexOf(sMarkerChar, nPos1 + 1)
        Do While nPos1 >= 0 And nPos2 >= 0
            sNamedSubString = sWork.Substring(nPos1 + 1, nPos2 - nPos1 - 1)
            If sNamedSubString = sReplName Then
                sWork = sWork.Substring(0, nPos1) & sNewString & sWork.Substring(nPos2 + 1)
                ' A replacement shifts all later positions, so the scan restarts at index 0.
                nPos1 = 0
                nPos2 = -1
            End If
            ' The closing marker of a pair that does not match is never reused as the next opening
            ' marker.
            nPos1 = sWork.IndexOf(sMarkerChar1, nPos2 + 1)
            nPos2 = sWork.IndexOf(sMarkerChar, nPos1 + 1)
        Loop

        sReplaceNamedSubString = sWork

    End Function


End Module
