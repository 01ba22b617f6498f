' Builds one shared command string from the process command line, a preset sCommand, sCommandPlus,
' a clipboard-queued chunk or an ifile text. It rewrites escape tokens in that string and passes
' each name=value pair to sysDecodeAssign. The getters then read values back out of sCommand
' through getCmdItem, which takes the last occurrence of a name and honours quote, brace, bracket
' and pipe delimiters. getDecodeCmd must run before the getters, and it runs only while
' sCommandMark is not positive. Option Compare Text makes the default-compare InStr searches and
' string comparisons here ignore case.
Option Compare Text

Partial Public Class common

#Region " Public Function Declaration "

    ''' <summary>
    ''' sCommandMark guards getDecodeCmd: at 0 it builds sCommand and then sets the mark to 1. A
    ''' negative value skips the build but still re-parses the existing sCommand.
    ''' </summary>
    Public Shared sFldVld, sFldVldPrv, sCommandMark, sDateYY As Integer
    Public Shared sCommand, sCommandPlus, sFontName(6) As String

    Shared Sub getDecodeCmd()
        If sCommandMark > 0 Then
            Exit Sub
        End If
        On Error Resume Next
        Dim i, j As Integer
        Dim sCloseMk, m, s As String
        Dim s2 As String
        Dim xlen As Integer
        If sCommandMark = 0 Then
            s2 = " " + Command()
            ' The preset sCommand is added only when the real command line carries none of the
            ' three source switches.
            If InStr(1, s2, "dbmode=") = 0 And InStr(1, s2, "ifile=") = 0 And InStr(1, s2, "CLP=") = 0 Then
                s2 = s2 + " " + sCommand
            End If
            ' sCommandPlus goes last. getCmdItem returns the last match, so its items override
            ' earlier ones with the same name.
            sCommand = " " + s2 + " " + sCommandPlus
            sCommandMark = 1
            ' With CLP set, the clipboard works as a queue. For example, "00012" followed by 12
            ' payload characters and then "XYZ" gives xlen 12. Those 12 characters are appended to
            ' the command, and "XYZ" is written back for the next reader. An exact fit clears the
            ' clipboard.
            If Val(getCmdItem("CLP", sCommand)) > 0 Then
                s = Clipboard.GetText()
                xlen = Val(Mid(s, 1, 5))
                sCommand = " " + s2
                If xlen > 0 Then
                    If Len(s) > 6 Then
                        sCommand = sCommand + Mid(s, 6, xlen)
                    End If
                End If
                If Len(s) > xlen + 5 Then
                    s = Mid(s, xlen + 6)
                    Clipboard.SetText(s, TextDataFormat.Text)
                Else
                    Clipboard.Clear()
                End If
            End If
            If Len(getCmdItem("ifile", sCommand)) > 0 Then
                ' An ifile item replaces the whole command with ifiler=1 plus the file text, after
                ' that text passes through getQxeEncode mode 2.
                sCommand = " ifiler=1 " + getQxeEncode(2, comIO.readFileText(getCmdItem("ifile", sCommand)))
            End If
        End If
        ' Order matters. The full "#eq#" is replaced before the bare "#eq", so only trailing flags
        ' such as "X#eq" become "X=1". "##" first becomes "%", and the next four rules turn "%"
        ' beside "#" or a comma back into "#" runs.
        sCommand = getReplace(sCommand, "#eq#", "=")
        sCommand = getReplace(sCommand, "#plus#", "+")
        sCommand = getReplace(sCommand, "#and#", "&")
        sCommand = getReplace(sCommand, "#gt#", "<")
        sCommand = getReplace(sCommand, "#lt#", ">")
        sCommand = getReplace(sCommand, "#dq#", """")
        sCommand = getReplace(sCommand, "#sq#", "'")
        sCommand = getReplace(sCommand, "##", "%")
        sCommand = getReplace(sCommand, "@0", "#40")
        sCommand = getReplace(sCommand, "%#", "###")
        sCommand = getReplace(sCommand, "%,%", "##,##")
        sCommand = getReplace(sCommand, "%,", "##,")
        sCommand = getReplace(sCommand, ",%", ",##")
        sCommand = getReplace(sCommand, "#eq", "=1")
        sCommand = getReplace(sCommand, "&quot;", """") '轉換特殊符號
        sCommand = getReplace(sCommand, "$25$", "%")
        sCommand = getReplace(sCommand, "&amp;", "&")
        sCommand = getReplace(sCommand, "&lt;", "<")
        sCommand = getReplace(sCommand, "&gt;", ">")
        sCommand = getReplace(sCommand, "&quot;", """")


        If getCmdAssignInt("SMSG") > 0 Then
            sshowMsg = getCmdAssignInt("SMSG")
        End If
        sFldVld = getCmdAssignInt("VLD")
        ' A VLD of 1 to 30 counts back from sDateYY. For example, sDateYY 113 and VLD 5 give 108.
        ' Any other value is kept as given.
        Select Case sFldVld
            Case 1 To 30
                If sDateYY = 0 Then
                    sDateYY = Format(Now, "yyyy") - 1911
                End If
                sFldVld = sDateYY - sFldVld
        End Select
        sFldVldPrv = sFldVld
        j = 0
        m = ""
        s = ""
        sCloseMk = ""
        ' Splits on spaces. Text after "=" becomes the value, and the text before it becomes the
        ' name. A quoted, braced, bracketed or piped span is copied without its marks, so its
        ' spaces and "=" do not split it. A word with no "=" is passed with an empty name.
        For i = 1 To Len(sCommand)
            Select Case Mid(sCommand, i, 1)
                Case " "
                    If Len(s) > 0 Then
                        sysDecodeAssign(m, s)
                        s = ""
                        m = ""
                    End If
                Case """", "'", "{", "[", "|"
                    Select Case Mid(sCommand, i, 1)
                        Case """", "'", "|"
                            sCloseMk = Mid(sCommand, i, 1)
                        Case "{"
                            sCloseMk = "}"
                        Case "["
                            sCloseMk = "]"
                    End Select
                    For j = i + 1 To Len(sCommand)
                        If Mid(sCommand, j, 1) = sCloseMk Then
                            ' Moving the loop counter past the closing mark makes the next pass
                            ' resume after the span.
                            i = j
                            Exit For
                        Else
                            s = s + Mid(sCommand, j, 1)
                        End If
                    Next
                Case "="
                    m = s
                    s = ""
                Case Else
                    s = s + Mid(sCommand, i, 1)

            End Select
        Next
        ' The last pair has no trailing space, so it is flushed here.
        If Len(s) > 0 Then sysDecodeAssign(m, s)

        ' The fixed entries are filled only when slot 0 is still empty, so values already set
        ' elsewhere are kept.
        If Len(comDB.sPassParm(0)) = 0 Then
            comDB.sPassParm(0) = getQxeEncode(2, "~yP9pwi4B98G1OR/bjzmY8Q==")
            comDB.sPassParm(1) = getQxeEncode(2, "~KPupW74zwHVfkEl8A8XIwQ==")
            comDB.sPassParm(2) = getQxeEncode(2, "~uZm4pz60vMR95gu8aSi/AQ==")
            comDB.sPassParm(3) = getQxeEncode(2, "~50FgyTPQBpuaLGu7x1Zzzw==")
            comDB.sPassParm(5) = getQxeEncode(2, "~rZYqqWr3azO6qvHA8m4upLp+V1IKsq3tiMMmJT64Cz0=")
            comDB.sPassParm(6) = getQxeEncode(2, "~85ArZ37Ycuybp4XtVT1KIQ==")
            comDB.sPassParm(10) = getQxeEncode(2, "~MRVrnqbiQxQwgfABr+7R4A==")
            comDB.sPassParm(11) = getQxeEncode(2, "~MVZLuosXXN0yG/35UdnG7A==")
            comDB.sPassParm(12) = getQxeEncode(2, "~MI7fSdRlucD6Qo8i199iNg==")
            comDB.sPassParm(13) = getQxeEncode(2, "~CjlsuDWM/ZXxgV4wnwrqUA==")
            comDB.sPassParm(14) = getQxeEncode(2, "~0sPmwmsLxB3eynS+6vCfvA==")
            comDB.sPassParm(15) = getQxeEncode(2, "~MgszdeH9cu5Koj+Wm6RtXg==")
            comDB.sPassParm(16) = getQxeEncode(2, "~mM+iMVTBsI93/7damra76A==")
        End If

    End Sub

    Public Shared Function getCmdAssignInt(ByVal lCode As String) As Integer

        ' Val gives 0 for a missing or non-numeric item and reads leading digits, so "12ab"
        ' becomes 12.
        getCmdAssignInt = Val(getCmdItem(lCode, sCommand))

    End Function

    Public Shared Function getCmdAssign(ByVal lCode As String) As String

        getCmdAssign = getCmdItem(lCode, sCommand)

    End Function

    Public Shared Function getDecodeCmdAssign(ByVal lCode As String) As String

        getDecodeCmdAssign = getCmdItem(lCode, sCommand)

    End Function

    Public Shared Function getDecodeCmdAssignInt(ByVal lCode As String) As Integer

        getDecodeCmdAssignInt = Val(getCmdItem(lCode, sCommand))

    End Function

    Public Shared Function getDecodeCmdExist(ByVal lCode As String) As Integer

        getDecodeCmdExist = getDecodeCmdExist(lCode, sCommand)

    End Function

    Public Shared Function getDecodeCmdExist(ByVal lCode As String, ByVal lCmd As String) As Integer

        ' The leading space means only a whole name at the start of the string or after a space
        ' counts. The result is -1 when found and 0 when not. Unlike getCmdItem, the name is not
        ' cut at a dot.
        If InStr(1, " " + lCmd, " " + lCode + "=") > 0 Then
            getDecodeCmdExist = -1
        Else
            getDecodeCmdExist = 0
        End If

    End Function

    Public Shared Function getXssItem(ByVal lSou As String) As String
        ' Numeric input such as "12.5" is returned unchanged. Other text has the listed words
        ' removed and then keeps only characters in the digit and letter ranges or in the short
        ' symbol list.
        If IsNumeric(lSou) Then
            getXssItem = lSou
            Exit Function
        End If

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim j, xlen As Integer
        xlen = Len(lSou)
        lSou = getReplace(lSou, "xp_cmdshell", "")
        lSou = getReplace(lSou, "information_schema", "")
        lSou = getReplace(lSou, "script", "")
        lSou = getReplace(lSou, "powershell", "")
        Dim s As String
        ' xlen is taken before the removals, and Mid past the shortened end yields "", so the
        ' extra passes add nothing.
        For j = 1 To xlen
            s = Mid(lSou, j, 1)
            If (s >= "0" And s <= "9") Or (s >= "A" And s <= "Z") Or (s >= "a" And s <= "z") Or (s = "@" Or s = "#" Or s = "$" Or s = "!" Or s = "." Or s = "_" Or s = "-") Then
                sb.Append(Mid(lSou, j, 1))
            End If
        Next
        getXssItem = sb.ToString
    End Function

    Public Shared Function getCmdXssItem(ByVal lCode As String, ByVal lCmd As String) As String

        getCmdXssItem = getXssItem(getCmdItem(lCode, lCmd))

    End Function

    Public Shared Function getDecodeCmdXssItem(ByVal lCode As String, ByVal lCmd As String) As String

        getDecodeCmdXssItem = getXssItem(getCmdItem(lCode, lCmd))

    End Function

    Public Shared Function getDecodeCmdItem(ByVal lCode As String, ByVal lCmd As String) As String

        getDecodeCmdItem = getCmdItem(lCode, lCmd)

    End Function

    Public Shared Function getCmdItemInt(ByVal lCode As String, ByVal lCmd As String) As Integer

        getCmdItemInt = Val(getCmdItem(lCode, lCmd))

    End Function

    Public Shared Function getCmdItem(ByVal lCode As String, ByVal lCmd As String) As String

        getCmdItem = ""

        ' Any runtime error skips to the next statement, so a failure leaves whatever partial
        ' result was already assigned.
        On Error GoTo L4
        Dim xlen, xlen2, j As Integer
        Dim sOpenMk, s1, smk, s As String
        Dim sCloseMk As String

        s1 = " " + lCmd
        ' Line breaks become "$cr$ " markers. A line break then ends a plain value like a space
        ' does, and the break is restored as CrLf at the end.
        If InStr(s1, vbCr) > 0 Or InStr(s1, vbLf) > 0 Then
            s1 = getReplace(s1, vbCrLf, "$cr$ ")
            s1 = getReplace(s1, vbCr, "$cr$ ")
            s1 = getReplace(s1, vbLf, "$cr$ ")
        End If

        s = " " + lCode
        ' A dotted code such as "x.VLD" is looked up by the part after the dot only.
        If InStr(s, ".") > 0 Then
            s = " " + Trim(Mid(s, InStr(s, ".") + 1))
        End If
        sCloseMk = ""
        j = 0
        ' The loop keeps searching past each match, so j ends at the last " name=" and later items
        ' win.
        Do While 1 = 1
            xlen = InStr(j + 1, s1, s + "=")

            If xlen > 0 Then
                j = xlen
            Else
                Exit Do
            End If
        Loop

        If j = 0 And sCloseMk = "" Then
            sCloseMk = "Y"
            s = "#" + lCode
        ElseIf j > 0 Then
            sCloseMk = ""
            ' The character right after "=" picks the closing mark. For a quote, brace, bracket or
            ' pipe, j moves one further so the opening mark is left out. Otherwise the value ends
            ' at the next space.
            smk = Mid(s1, j + Len(s) + 1, 1)
            Select Case smk
                Case """", "'", "|"
                    sCloseMk = smk
                    sOpenMk = smk
                    j = j + 1
                Case "{"
                    sOpenMk = smk
                    sCloseMk = "}"
                    j = j + 1
                Case "["
                    sOpenMk = smk
                    sCloseMk = "]"
                    j = j + 1
                Case Else
                    sOpenMk = " "
                    sCloseMk = " "
            End Select

            ' Worked case: in " a=1 b={x y} c=3" with code "b", the text after "{" is "x y} c=3".
            ' The first "}" is at 4, which gives "x y". With no closing mark found, the rest of
            ' the string is returned.
            getCmdItem = Mid(s1, j + Len(s) + 1)
            xlen = InStr(1, getCmdItem, sCloseMk)
            If xlen > 0 Then
                ' For braces and brackets, an opener before the first closer skips to the next
                ' closer. "{a{b}c}" gives "a{b}c", but only one inner pair is handled.
                If sOpenMk <> sCloseMk Then
                    xlen2 = InStr(1, getCmdItem, sOpenMk)
                    If xlen2 > 0 And xlen2 < xlen Then
                        xlen = InStr(xlen + 1, getCmdItem, sCloseMk)
                    End If
                End If
                If xlen > 0 Then
                    getCmdItem = Mid(getCmdItem, 1, xlen - 1)
                End If
            End If
        Else
            getCmdItem = ""
        End If


        If InStr(getCmdItem, "$cr$") > 0 Then
            getCmdItem = Replace(getCmdItem, "$cr$ ", vbCrLf)
            getCmdItem = Replace(getCmdItem, "$cr$", vbCrLf)
        End If

        Exit Function

L4:
        Resume Next

    End Function

    Public Shared Sub setDefFont()
        ' Entries 1 and 5 are the defaults. CFT, EFT and NFT command items override them after
        ' trimming.
        sFontName(1) = "標楷體"
        sFontName(2) = "@標楷體"
        sFontName(3) = "新細明體"
        sFontName(4) = "@新明體"
        sFontName(5) = "Times New Roman"
        sFontName(6) = "@Times New Roman"

        sDefFontName = sFontName(1)
        sDefEngFont = sFontName(5)
        sDefNumFont = sFontName(5)
        Dim s As String
        s = getCmdAssign("CFT")
        If Len(s) > 0 Then
            sDefFontName = Trim(s)
        End If
        s = getCmdAssign("EFT")
        If Len(s) > 0 Then
            sDefEngFont = Trim(s)
        End If
        s = getCmdAssign("NFT")
        If Len(s) > 0 Then
            sDefNumFont = Trim(s)
        End If
    End Sub

    Public Shared Function getCodeText(ByVal lStr As String) As String
        ' Keeps the part before the first dash, so "A01-Name" becomes "A01". Text with no dash is
        ' just trimmed.
        If InStr(lStr, "-") > 0 Then
            lStr = Mid(lStr, 1, InStr(lStr, "-") - 1)
        End If
        getCodeText = Trim(lStr)
    End Function

    Public Shared Function setDateTimeFormat(ByRef lStr As String, ByRef lTime As String) As String
        ' A date with no positive value gives an empty string, and the time is then ignored.
        If getValue(lStr) > 0 Then
            setDateTimeFormat = setDateFormat(lStr) + " " + setTimeFormat(lTime)
        Else
            setDateTimeFormat = ""
        End If
    End Function

    Public Shared Function setDateFormat(ByRef lStr As String) As String
        If getValue(lStr) > 0 Then
            setDateFormat = setFormat(lStr, "#00/00/00")
        Else
            setDateFormat = ""
        End If
    End Function

    Public Shared Function setDateFormatC(ByRef lStr As String) As String
        If getValue(lStr) > 0 Then
            setDateFormatC = setFormat(lStr, "#00年00月00日")
        Else
            setDateFormatC = ""
        End If
    End Function


    Public Shared Function setTimeFormat(ByRef lTime As String) As String
        Dim xTime As Integer
        xTime = getValue(lTime)
        ' For example, 930 becomes "09:30" and 93015 becomes "09:30:15". Values from 2360 to 9999
        ' and above 999999 use the longer mask.
        Select Case xTime
            Case Is <= 0
                setTimeFormat = ""
            Case 1 To 2359
                setTimeFormat = Format(xTime, "00:00")
            Case 10000 To 999999
                setTimeFormat = Format(xTime, "00:00:00")
            Case Else
                setTimeFormat = Format(xTime, "00:00:00##")
        End Select
    End Function

    Public Shared Function setFormat(ByRef lStr As String, ByRef lPreMk As String, ByRef lPostMk As String, ByRef lFormat As String) As String

        setFormat = setFormat(lStr, lFormat)
        ' The post mark is appended after dropping as many leading characters, so the width stays
        ' the same. For example, "  1,234" with "%" gives " 1,234%".
        If Len(lPostMk) > 0 Then
            setFormat = Mid(setFormat + lPostMk, Len(lPostMk) + 1)
        End If
        ' The pre mark takes the place of the rightmost leading spaces. For example, " 1,234%"
        ' with "$" gives "$1,234%". With too little padding, all spaces go and the string grows.
        If Len(lPreMk) > 0 Then
            Dim s As String
            Dim xlen As Integer
            s = LTrim(setFormat)
            xlen = Len(setFormat) - Len(s) - Len(lPreMk)
            If xlen > 0 Then
                setFormat = Mid(setFormat, 1, xlen)
            Else
                setFormat = ""
            End If
            setFormat = setFormat + lPreMk + s
        End If
    End Function

    Public Shared Function setFormat(ByRef lStr As Integer, ByRef lFormat As String) As String

        Dim s As String
        ' The number is first turned into plain text with an empty format, then masked by the text
        ' overload.
        s = Format(lStr, "")
        setFormat = setFormat(s, lFormat)

    End Function

    Public Shared Function setFormat(ByRef lStr As Double, ByRef lFormat As String) As String

        Dim s As String
        s = Format(lStr, "")
        setFormat = setFormat(s, lFormat)

    End Function

    Public Shared Function setFormat(ByRef lStr As Object, ByRef lFormat As String) As String
        ' Because lStr is ByRef, a DBNull or Nothing argument is also reset to "" in the caller
        ' before formatting.
        If IsDBNull(lStr) Or IsNothing(lStr) Then
            lStr = ""
        End If
        setFormat = setFormat(CStr(lStr), lFormat)
    End Function

    Public Shared Function setFormatTrim(ByRef lStr As String, ByRef lFormat As String) As String
        setFormatTrim = Trim(setFormat(lStr, lFormat))
    End Function

#End Region


End Class
