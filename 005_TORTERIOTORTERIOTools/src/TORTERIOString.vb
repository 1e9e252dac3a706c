Public Module TORTERIOString
    Public Const TORTERIO_CHARSET As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    Public Const TORTERIO_CHARSETGER As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZÖÄÜß"
    ''' <summary>
    ''' The default allow list for TORTERIO_DBL2SQL. The minus sign is kept, and the decimal
    ''' separator is not in the list.
    ''' </summary>
    Public Const TORTERIO_NUMBERSET As String = "0123456789-"

    ''' <summary>
    ''' Counts non-overlapping, case-sensitive occurrences as the split part count minus one.
    ''' Example: "a;b;;c" with ";" gives 3. An empty string gives 0.
    ''' </summary>
    Function TORTERIO_CHARCOUNT(t_string As String, ByRef t_char As String) As Integer
        Dim parts
        If Len(t_string) = 0 Then
            TORTERIO_CHARCOUNT = 0
        Else
            parts = Split(t_string, t_char, -1, CompareMethod.Binary)
            TORTERIO_CHARCOUNT = UBound(parts, 1)
        End If
    End Function

    ''' <summary>
    ''' Returns the zero-based part between t_char separators, or the last part for -1. Example:
    ''' "a|b|c" gives "b" for 1 and "c" for -1. Empty input, an empty separator, a part out of range
    ''' or an error gives "".
    ''' </summary>
    Function TORTERIO_STRINGPART(t_string As String, part As Integer, t_char As String) As String
        Dim parts
        On Error GoTo L1
        TORTERIO_STRINGPART = ""
        If Len(t_string) = 0 Then
            Exit Function
        End If
        If Len(t_char) = 0 Then
            Exit Function
        End If
        parts = Split(t_string, t_char, -1, CompareMethod.Binary)
        If part = -1 Then
            TORTERIO_STRINGPART = parts(UBound(parts, 1))
            Exit Function
        End If
        If part < LBound(parts, 1) Or part > UBound(parts, 1) Then
            Exit Function
        End If
        TORTERIO_STRINGPART = parts(part)
        Exit Function
L1:
        Err.Clear()
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns the text after the (part+1)-th lt_char up to the next rt_char. -1 uses the last
    ''' lt_char. Example: "x[a]y[b]z", "[", "]" gives "a" for 0 and "b" for 1. The rt_char count is
    ''' checked over the whole string, not after lt_char.
    ''' </summary>
    Function TORTERIO_STRINGPART2(t_string As String, part As Integer, lt_char As String, rt_char As String, Optional ByRef IgnoreRightCharIfMissing As Boolean = False) As String
        'macht das gleiche wie TORTERIO_STRINGPART, es wird aber zunächst der links Char gesucht und von der 
        'geschnittenen Teilzeichenfolge wird ab dem rechten char nach rechts hin  abgeschnitten.
        'enthält die Zeichenfolge nicht mehr den links char wird leere zeichenfolge von vorne herein zurückgegeben

        Dim parts As Object, s As String, i As Short
        s = ""
        On Error GoTo L1
        TORTERIO_STRINGPART2 = ""
        If part < -1 Then
            Exit Function
        End If
        If part >= 0 Then
            If TORTERIO_CHARCOUNT(t_string, lt_char) < part + 1 Then
                Exit Function
            End If
        End If
        If Not IgnoreRightCharIfMissing Then
            If TORTERIO_CHARCOUNT(t_string, rt_char) < part + 1 Then
                Exit Function
            End If
        End If
        parts = Split(t_string, lt_char, -1, CompareMethod.Binary)
        If part = -1 Then
            s = parts(UBound(parts, 1))
        Else
            ' Split dropped the separators, so they are put back to rebuild everything after the
            ' chosen lt_char. The index is Short, so more than 32767 parts raises an error and the
            ' result is "".
            For i = CShort(part + 1) To CShort(UBound(parts, 1))
                s = s & parts(i) & lt_char
                If UBound(parts, 1) = i Then
                    s = Left(s, Len(s) - Len(lt_char))
                End If
            Next i
        End If
        ' Without rt_char in the rest, the result is "" unless IgnoreRightCharIfMissing returns
        ' the whole rest.
        If InStr(s, rt_char) > 0 Then
            TORTERIO_STRINGPART2 = Left(s, InStr(s, rt_char) - 1)
        Else
            If IgnoreRightCharIfMissing Then
                TORTERIO_STRINGPART2 = s
            End If
        End If
        Exit Function
L1:
        Err.Clear()
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' searchchar must be exactly one character; otherwise the result is 0. Example: "00712" with
    ''' "0" gives 2.
    ''' </summary>
    Function TORTERIO_LEADING_CHARCOUNT(ByVal inputstring_Renamed As String, ByRef searchchar As String) As Integer
        'zählt Anzahl aufeinanderfolgender Searchchar am Anfang von inputstring
        Dim i As Integer
        TORTERIO_LEADING_CHARCOUNT = 0
        If Len(inputstring_Renamed) <= 0 Then
            Exit Function
        End If
        If Len(searchchar) <> 1 Then
            Exit Function
        End If
        For i = 1 To Len(inputstring_Renamed)
            If Mid(inputstring_Renamed, i, 1) <> searchchar Then
                Exit Function
            End If
            TORTERIO_LEADING_CHARCOUNT = TORTERIO_LEADING_CHARCOUNT + 1
        Next
    End Function

    ''' <summary>
    ''' Keeps each character found in leavestring and puts char_new in place of every other one.
    ''' Example: "AB1" with TORTERIO_CHARSET and "_" gives "AB_". An empty char_new drops those
    ''' characters.
    ''' </summary>
    Function TORTERIO_CHAR2CHAR(ByVal inputstring_Renamed As String, leavestring As String, char_new As String) As String
        Dim i As Integer
        TORTERIO_CHAR2CHAR = ""
        If Len(inputstring_Renamed) <= 0 Then
            Exit Function
        End If
        For i = 1 To Len(inputstring_Renamed)
            If InStr(leavestring, Mid(inputstring_Renamed, i, 1)) > 0 Then
                TORTERIO_CHAR2CHAR = TORTERIO_CHAR2CHAR & Mid(inputstring_Renamed, i, 1)
            Else
                TORTERIO_CHAR2CHAR = TORTERIO_CHAR2CHAR & char_new
            End If
        Next i
    End Function

    ''' <summary>
    ''' Replaces every occurrence, case-sensitively. Empty input or an empty search string returns
    ''' the input unchanged.
    ''' </summary>
    Function TORTERIO_REPLACECHAR(ByVal inputstring_Renamed As String, searchstring As String, replacestring As String) As String
        TORTERIO_REPLACECHAR = inputstring_Renamed
        If Len(inputstring_Renamed) = 0 Then Exit Function
        If Not Len(searchstring) > 0 Then Exit Function
        Dim zerlegt As Object = Split(inputstring_Renamed, searchstring, , CompareMethod.Binary)
        TORTERIO_REPLACECHAR = Join(zerlegt, replacestring)
    End Function

    ''' <summary>
    ''' CStr follows the current culture, so the first character not in t_numberset becomes "." and
    ''' a second one ends the scan. Example: "1234,5" gives "1234.5". A number that CStr writes with
    ''' an exponent is written out in full first, so 1E-05 gives "0.00001".
    ''' </summary>
    Public Function TORTERIO_DBL2SQL(Value As Object, Optional ByRef t_numberset As String = TORTERIO_NUMBERSET) As String
        Dim ret As String = ""
        Dim str As String
        Dim i As Integer
        Dim hasdot As Integer = 0
        str = CStr(Value)
        If InStr(str, "E") > 0 AndAlso IsNumeric(Value) Then str = CDbl(Value).ToString("0.############################")
        For i = 1 To Len(str)
            Dim k As String = Mid(str, i, 1)
            If InStr(t_numberset, k) > 0 Then
                ret = ret & k
            Else
                If hasdot = 1 Then Exit For
                hasdot = hasdot + 1
                ret = ret & "."
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns the trailing run of allowed characters. Example: "Part12" with "0123456789" gives
    ''' "12".
    ''' </summary>
    Public Function TORTERIO_GETLAST_CHAR(in_string As String, allowed_chars As String) As String
        Dim ret As String = ""
        While Len(in_string) > 0
            If InStr(allowed_chars, Mid(in_string, Len(in_string), 1)) > 0 Then
                ret = Mid(in_string, Len(in_string), 1) & ret
                in_string = Left(in_string, Len(in_string) - 1)
            Else
                in_string = ""
            End If
        End While
        Return ret
    End Function
    'Wandelt Hex-String wieder in string um
    Function TORTERIO_Hex2Str(ByRef si As String, Optional ByRef korr As Boolean = False) As String
        Dim i As Integer

        TORTERIO_Hex2Str = ""
        For i = 1 To Len(si) Step 2
            If Not korr Then
                TORTERIO_Hex2Str = TORTERIO_Hex2Str & Chr(Val("&H" & Mid(si, i, 2)))
            Else
                ' A text comparison, so pairs below "20", such as "0A" or "1F", become "?".
                If Mid(si, i, 2) >= "20" Then
                    TORTERIO_Hex2Str = TORTERIO_Hex2Str & Chr(Val("&H" & Mid(si, i, 2)))
                Else
                    TORTERIO_Hex2Str = TORTERIO_Hex2Str & "?"
                End If
            End If
        Next i
    End Function


    'ersetzt Suchstring Zu_Suchender_Text gegen Replace_Text , ab Startpunkt, für canacount mal
    'compmodus default=1(case insensitiv)
    Function TORTERIO_Replace(zu_Durchsuchender_Text As String, Zu_Suchender_Text As String, Replace_Text As String, Optional Startpunkt As Integer = 1, Optional count As Integer = -1, Optional compmethod As Short = 1) As String
        Dim s1 As Object, s2 As Object
        If Startpunkt > 1 Then
            s1 = Left(zu_Durchsuchender_Text, Startpunkt - 1)
        Else
            s1 = ""
        End If
        ' Replace returns only the text from Startpunkt on, so the cut-off prefix s1 is put back
        ' in front.
        s2 = Replace(zu_Durchsuchender_Text, Zu_Suchender_Text, Replace_Text, Startpunkt, count, CType(compmethod, CompareMethod))
        TORTERIO_Replace = s1 & s2
    End Function

    ''' <summary>
    ''' Replaces single and double quotes with "_" and also changes the caller's variable. Example:
    ''' "O'Neil" gives "O_Neil".
    ''' </summary>
    Function TORTERIO_SQL_Textkorrektur(ByRef Str_Renamed As String) As String
        Str_Renamed = Replace(Str_Renamed, Chr(39), "_")
        Str_Renamed = Replace(Str_Renamed, Chr(34), "_")
        TORTERIO_SQL_Textkorrektur = Str_Renamed
    End Function
End Module
