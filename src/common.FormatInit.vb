Option Compare Text
Imports System.Threading
Partial Public Class common
    ''' <summary>
    ''' Unit id attached to the user; the command item "unt" overrides it late in sysInit, and a
    ''' fixed default is filled in when no user id was found.
    ''' </summary>
    Public Shared sUnit_id As String
    ''' <summary>
    ''' Zero on the first call makes sysInit reset the permission slots and decode the command; any
    ''' other value makes it move up one program level instead.
    ''' </summary>
    Public Shared sCalled As Integer
    ''' <summary>
    ''' Raised together with sPgmLvl when sysInit runs for a nested call.
    ''' </summary>
    Public Shared sCurLvl As Integer
    Public Shared sUserMail As String
    ''' <summary>
    ''' Cleared by sysInit right before the login dialog opens; if it is still zero once the dialog
    ''' closes, the program is ended, so a successful login has to set it non-zero.
    ''' </summary>
    Public Shared sLoginMark As Integer
    ''' <summary>
    ''' Copied from the "syssql" command item during sysInit.
    ''' </summary>
    Public Shared gSysSqlMk As Integer
    ''' <summary>
    ''' Table name used by insertLog, updateLog and setLogout for login rows; sysInit assigns it
    ''' before setLogin can write the first row.
    ''' </summary>
    Public Shared sLogFile As String

    ''' <summary>
    ''' Formats lStr by a picture string and chooses the method from the first character of lFormat:
    ''' numeric pictures, "^" centering, "@" suffixes, and text pictures with "&amp;", "@", "&lt;",
    ''' "&gt;" or "X" placeholders. A trailing "F" lets an over-long numeric result be cut from the
    ''' left. Because lStr is ByRef, the caller's variable becomes "" when it was Nothing and loses
    ''' any "$B" tail split off in the numeric branch.
    ''' </summary>
    Public Shared Function setFormat(ByRef lStr As String, lFormat As String) As String
        On Error Resume Next
        Dim i As Integer
        Dim lRtn, lCmd, lTmp As String, pLen, sPos, lPos, iPos, iChiType As Integer
        Dim ToPointLen, oPointLen As Integer
        Dim fVal, fFraction As Double, fPointLen As Integer
        Dim iRightMark As Integer
        '-----------------------------------
        Dim PlusSign As Boolean : PlusSign = True '負號顯示
        '-----------------------------------
        If IsNothing(lStr) Or IsDBNull(lStr) Then lStr = ""
        ' No picture means no formatting, so the input comes back unchanged.
        If Len(lFormat) = 0 Then Return lStr
        '----------------------------
        If UCase(Mid(lFormat, Len(lFormat))) = "F" Then
            lFormat = Mid(lFormat, 1, Len(lFormat) - 1) : iRightMark = 1
        End If
        pLen = getFormatLen(lFormat)
        ' A blank picture with no width, or a width above 254, is not treated as a format and the
        ' input is returned as is.
        If (pLen = 0 And Len(Trim(lFormat)) = 0) Or pLen > 254 Then Return lStr
        '---------Check @@&&-----------------------
        If InStr(lFormat, "&&") > 0 Or InStr(lFormat, "@@") > 0 Then
            If InStr(lFormat, "&&") > 0 Then
                sPos = InStr(lFormat, "&")
            ElseIf InStr(lFormat, "@@") > 0 Then
                sPos = InStr(lFormat, "@")
            End If
            If sPos = 1 Then
                lRtn = lStr & lFormat
            Else
                lRtn = Mid(lFormat, 1, sPos - 1) & lStr & Mid(lFormat, sPos)
            End If
            lRtn = Replace(lRtn, "&", "") : lRtn = Replace(lRtn, "@", "")
            Return lRtn
        End If
        '-------Check "?"-----------------------------------
        If InStr(lFormat, "?") > 0 Then lFormat = getReplace(lFormat, "?", "")
        '-------Check+ -------------------------
        Select Case Mid(lFormat, 1, 1)
            ' A leading blank, "=" or an empty picture left after removing "?" returns the input
            ' untouched.
            Case " ", "", "="
                Return lStr
            Case "#", "$", "0", "+", "-", "s", "(", ";"
                ' Text from "$B" onward is set aside in lTmp and appended again only when the
                ' numeric branch returns at its end, so only the part before it is read as a
                ' number.
                If InStr(lStr, "$B") > 0 Then
                    lTmp = Mid(lStr, InStr(lStr, "$B"))
                    lStr = Mid(lStr, 1, InStr(lStr, "$B") - 1)
                End If
                fVal = getValue(lStr)
                ' "#NC" followed by one digit selects the numeral style passed to getNumTransChi;
                ' e.g. "#NC5" uses style 5. This returns at once, so a "$B" tail is not
                ' re-attached.
                If UCase(Mid(lFormat, 1, 3)) = "#NC" Then
                    iChiType = Val(Mid(lFormat, 4, 1))
                    Return getNumTransChi(iChiType, lStr)
                Else
                    ' A zero value with a "#" picture containing the year, month and day
                    ' characters yields an empty string, so a missing date prints as blank instead
                    ' of zeros.
                    If fVal = 0 Then
                        If Mid(lFormat, 1, 1) = "#" Then
                            If InStr(lFormat, "年") > 0 And InStr(lFormat, "月") > 0 And InStr(lFormat, "日") > 0 Then
                                Return ""
                            End If
                        End If
                    End If
                    ' Values wider than a two-digit-year picture get a leading "#"; e.g. 1000101
                    ' with "00/00/00" is formatted with "#00/00/00", and 10001 with "00/00" with
                    ' "#00/00".
                    If (fVal > 991231 And lFormat = "00/00/00") Or (fVal > 9912 And lFormat = "00/00") Then
                        lFormat = "#" & lFormat
                    End If
                    ' A tiny amount is added away from zero so a fraction lying on a rounding
                    ' boundary rounds outward. fPointLen is the length of Str of the fraction (its
                    ' digits plus two), raised when the picture has more decimals. E.g. 2.125: Str
                    ' gives " .125", length 5, so 0.00001 is added and two decimals show 2.13.
                    fFraction = Math.Abs(fVal - Int(fVal))
                    If fFraction > 0 Then
                        fPointLen = Len(Str(fFraction))
                        ToPointLen = InStr(lFormat, ".")
                        If ToPointLen > 0 Then
                            ToPointLen = pLen - ToPointLen
                            If ToPointLen > (fPointLen - 2) Then fPointLen = ToPointLen + 2
                        End If
                        If fVal > 0 Then
                            fVal += 0.1 ^ fPointLen
                        Else
                            fVal -= 0.1 ^ fPointLen
                        End If
                    End If
                    ' An "s" picture formats the absolute value with the rest of the picture; a
                    ' negative sign is shown later by overwriting the first three characters with
                    ' "(-)".
                    If Mid(lFormat, 1, 1) = "s" Then
                        lRtn = Format(Math.Abs(fVal), Mid(lFormat, 2))
                    ElseIf fVal >= 0 Then
                        lRtn = Format(fVal, lFormat)
                    ElseIf InStr(lFormat, "# #") > 0 Then
                        lRtn = Format(fVal, Replace(lFormat, " ", ","))
                        lRtn = Replace(lRtn, ",", " ")
                    Else
                        lRtn = Format(fVal, lFormat)
                    End If
                    ' When a negative value formats to text with neither "-" nor "(" and that text
                    ' reads as zero, a "-" is put in front so the sign is not lost.
                    If PlusSign And Mid(lFormat, 1, 1) <> "s" Then
                        If fVal < 0 Then
                            If Not InStr(lRtn, "-") > 0 Then
                                If Not InStr(lRtn, "(") > 0 Then
                                    If Val(Format(fVal, lFormat)) = 0 Then
                                        lRtn = "-" & lRtn
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' pLen is the picture width; shorter results are padded, longer ones are cut
                    ' only when the "F" flag was given and are otherwise returned at full length.
                    lPos = Len(lRtn)
                    Select Case pLen
                        Case lPos
                            '----- not change
                        Case Is > lPos
                            ' For pictures ending in "#" with a decimal point, leading spaces
                            ' align the result's point under the picture's point, then trailing
                            ' spaces fill to pLen; e.g. picture "##0.##" (point at 4, width 6) and
                            ' "5.2" give "  5.2 ".
                            If UCase(Mid(lFormat, Len(lFormat))) = "#" Then
                                oPointLen = InStr(lFormat, ".")
                                If oPointLen > 0 Then
                                    ToPointLen = InStr(lRtn, ".")
                                    If ToPointLen < oPointLen Then lRtn = Space(oPointLen - ToPointLen) & lRtn
                                    lPos = Len(lRtn)
                                    If pLen > lPos Then lRtn = lRtn & Space(pLen - lPos)
                                Else
                                    lRtn = Space(pLen - lPos) & lRtn
                                End If
                            Else
                                ' Every other numeric result is right-aligned with leading spaces.
                                lRtn = Space(pLen - lPos) & lRtn
                            End If
                        Case Is < lPos
                            If iRightMark > 0 Then
                                ' The rightmost pLen characters are kept; e.g. "12345" with width
                                ' 3 becomes "345".
                                lRtn = Mid(lRtn, lPos - pLen + 1, pLen)
                            End If
                    End Select
                    If Mid(lFormat, 1, 1) = "s" Then
                        ' Mid from position 4 drops the first three characters, which the padding
                        ' above normally leaves blank; e.g. "   12.50" becomes "(-)12.50".
                        If fVal < 0 Then lRtn = "(-)" & Mid(lRtn, 4)
                    End If
                End If
                Return lRtn & lTmp
            ' Centering puts half the slack in front and nothing behind; the half is converted to
            ' Integer with round-half-to-even, so width 10 with "abc" gives 4 leading spaces while
            ' width 9 with "abcd" gives 2.
            Case "^"
                iPos = (pLen - Len(lStr)) / 2
                If iPos > 0 Then
                    Return Space(iPos) & Mid(lStr, 1)
                Else
                    Return lStr
                End If
            Case "@"
                ' "@#" is turned into "@@" so it vanishes with the other "@" marks; whatever
                ' picture text remains becomes a suffix, e.g. "@kg" with "12" gives "12kg".
                If InStr(lFormat, "@#") > 0 Then
                    lFormat = getReplace(lFormat, "@#", "@@") : PlusSign = True
                End If
                lFormat = getReplace(lFormat, "@", "")
                '----------------------
                lRtn = lStr & lFormat : lPos = Len(lRtn)
                Select Case pLen
                    Case lPos
                        '----- not change
                    Case Is > lPos
                        lRtn = Space(pLen - lPos) & lRtn
                    Case Is < lPos
                        lRtn = Right(lRtn, pLen - i)
                End Select
                If PlusSign Then lRtn = Trim(lRtn)
                Return lRtn
            Case Else
                Select Case Mid(lFormat, 1, 1)
                    ' Pictures led by "&", "<" or ">" keep the input text as it is and only fit it
                    ' to the picture length below.
                    Case "&", "@", "<", ">"
                        lRtn = lStr
                    Case Else
                        Select Case Mid(lFormat, 1, 1)
                            Case "!" : lFormat = Mid(lFormat, 2)
                        End Select
                        ' Here the width is the picture's own character count rather than the
                        ' getFormatLen value, and fPointLen is reused as the position of the first
                        ' placeholder.
                        pLen = Len(lFormat) : fPointLen = 0 : lRtn = ""
                        ' "X" acts as an "@" placeholder only when the picture has neither "&" nor
                        ' "@".
                        If InStr(lFormat, "&") = 0 And InStr(lFormat, "@") = 0 Then
                            lFormat = getReplace(lFormat, "X", "@")
                        End If
                        ' Placeholder priority is "&", then "@", then ">", then "<"; the first
                        ' occurrence of the first kind present is used.
                        If InStr(lFormat, "&") > 0 Then fPointLen = InStr(lFormat, "&")
                        If fPointLen = 0 Then
                            If InStr(lFormat, "@") > 0 Then fPointLen = InStr(lFormat, "@")
                            If fPointLen = 0 Then
                                If InStr(lFormat, ">") > 0 Then fPointLen = InStr(lFormat, ">")
                                If fPointLen = 0 Then
                                    If InStr(lFormat, "<") > 0 Then fPointLen = InStr(lFormat, "<")
                                End If
                            End If
                        End If

                        ' Without a placeholder the picture goes to Format, numerically when it
                        ' has "#" or "0" or the input is numeric, otherwise applied to the text.
                        If fPointLen = 0 Then
                            If InStr(lFormat, "#") > 0 Or InStr(lFormat, "0") > 0 Then
                                lRtn = Format(Val(lStr), lFormat)
                            ElseIf IsNumeric(lStr) Then
                                lRtn = Format(Val(lStr), lFormat)
                            Else
                                lRtn = Format(lStr, lFormat)
                            End If
                        Else
                            ' oPointLen ends at the last character of the unbroken placeholder
                            ' run, and the whole run is replaced by the full input whatever its
                            ' length. E.g. "No.&&&/A" with "12": first "&" at 4, run ends at 6,
                            ' result "No.12/A". If the run reaches the end, oPointLen stays at the
                            ' picture length and no suffix is added.
                            oPointLen = Len(lFormat)
                            For i = fPointLen + 1 To Len(lFormat)
                                lCmd = Mid(lFormat, i, 1)
                                Select Case lCmd
                                    Case "&", "@", ">", "<"
                                        '-- not change
                                    Case Else : oPointLen = i - 1 : Exit For
                                End Select
                            Next
                            lRtn = Mid(lFormat, 1, fPointLen - 1) & lStr
                            If Len(lFormat) > oPointLen Then
                                lRtn = lRtn & Mid(lFormat, oPointLen + 1)
                            End If
                        End If
                End Select
                ' Text results are left-aligned: padded on the right or cut to the first pLen
                ' characters; e.g. "No.12/A" against width 8 becomes "No.12/A ".
                lPos = Len(lRtn)
                Select Case pLen
                    Case lPos
                        setFormat = lRtn
                    Case Is > lPos
                        setFormat = lRtn & Space(pLen - lPos)
                    Case Is < lPos
                        setFormat = Mid(lRtn, 1, pLen)
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Counts the decimal places of a numeric picture, the characters after the first "." up to any
    ''' ";" section separator; e.g. "#,##0.00;(#,##0.00)" gives 2, and a picture without "." gives
    ''' 0.
    ''' </summary>
    Public Shared Function getPointLen(ByRef lFmt As String) As Integer
        Dim lTmp As String
        If InStr(lFmt, ".") > 0 Then
            lTmp = Mid(lFmt, InStr(lFmt, ".") + 1)
            If InStr(lTmp, ";") > 0 Then lTmp = Mid(lTmp, 1, InStr(lTmp, ";") - 1)
            Return Len(lTmp)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Prepares shared process state: permissions of the current program level, user identity, the
    ''' main database connection, command-line options, the login row and background watchers.
    ''' Errors are ignored throughout, so a failing step leaves its fields at their previous values.
    ''' </summary>
    Public Shared Sub sysInit()
        On Error Resume Next
        Dim lTemp As String
        Randomize()
        sHMSCounter = Date.Now.Ticks Mod 800
        ' On the first call the five permission slots of the current level are zeroed, which makes
        ' sysRightChk grant all five by default; a nested call moves to a new level instead.
        If sCalled = 0 Then
            sASTExe(sPgmLvl) = 0
            sASTIns(sPgmLvl) = 0
            sASTDsp(sPgmLvl) = 0
            sASTUpd(sPgmLvl) = 0
            sASTDel(sPgmLvl) = 0
            getDecodeCmd()
        Else
            sPgmLvl = sPgmLvl + 1 : sCurLvl = sCurLvl + 1
        End If
        sysRightChk()
        ' A missing user id falls back to the Windows account name.
        If Len(sUserid) = 0 Then sUserid = Environment.UserName
        sLogFile = "stl06"
        sLostFocus = 0 '-- 0:可顯示MessageBox
        comDB.DBshowMsg = 1 '顯示DB連結問題
        sClsNull = -1
        comDB.dataBaseOpen(1)
        comDB.getServerDateTime()
        gInitMk = " " : sDoMark = 0
        ' The leading space lets setLogin strip items such as " uid=..." even when they come
        ' first; sOrgCommand keeps this prepared form.
        sCommand = " " & getChangeCommand(sCommand) : sOrgCommand = sCommand
        ' The login dialog appears only when "nsys" is not positive, there is no "UID" item, the
        ' user id does not start with "$" and the current directory path does not contain
        ' "\vbnet\".
        If Val(getCmdAssign("nsys")) > 0 Then sGetUser = -1
        If sGetUser <> -1 Then
            If Len(getCmdAssign("UID")) = 0 Then
                If Not Mid(sUserid, 1, 1) = "$" Then
                    If Not InStr(1, CurDir(), "\vbnet\", vbTextCompare) > 0 Then
                        With syslogin
                            sLoginMark = 0
                            .userid.Text = sUserid : .fpgmid.Text = gPgmId & " " & sCommand
                            .ShowDialog()
                            If sLoginMark = 0 Then Call sysPgmEnd()
                        End With
                    End If
                End If
            End If
        End If
        ' A fixed default identity is filled in when no user id was obtained by any route above.
        If IsNothing(sUserid) Or Len(sUserid) = 0 Then
            sUserid = "fenrobex"
            sUnit_id = "2210"
            sUserName = "使用者"
            sUserMail = "service@mail.example"
        End If
        getComputerName()
        setCommInit() '-- 為了結束前程式
        ' For unit modes 6, 18 and 25 a downloaded runner is copied to the Startup folder and to
        ' the work path whenever its file time is later than the existing copy. sCalrimexMode is
        ' only recomputed further down, so this check sees its earlier value.
        If sCalrimexMode = 0 Then
            Select Case sUnitMode
                Case 6, 18, 25
                    Dim ws As Object
                    Dim copy1 As String, copy2 As String
                    '-- 自動下載statisRun
                    ws = CreateObject("WScript.Shell")
                    copy1 = downLoadFile("garvavan", "garvavanRunM.exe")
                    copy2 = ws.SpecialFolders("startup") & "\garvavanRun.exe"
                    If comIO.getFileTime(copy1) > comIO.getFileTime(copy2) Then
                        Call comIO.fileCopy2(copy1, copy2)
                    End If
                    copy2 = getWorkPath() & "\garvavan\garvavanRun.exe"
                    If comIO.getFileTime(copy1) > comIO.getFileTime(copy2) Then
                        Call comIO.fileCopy2(copy1, copy2)
                    End If
            End Select
        End If
        If getCmdAssignInt("LOGOUT") <> 0 Then sLogOutMk = getCmdAssignInt("LOGOUT")
        comDB.gCheckNet = getCmdAssignInt("NETCHK")
        gXmlMaxSession = getCmdAssignInt("xmlmax")
        gSysSqlMk = getCmdAssignInt("syssql")
        gSysSqlUpdMk = getCmdAssignInt("sysupd")
        setDefFont()
        If getCmdAssignInt("auto") > 0 Then sshowMsg = 1
        ' With no "xmlmax" item, a main connection matching one of the listed host patterns sets
        ' sCalrimexMode; otherwise the session limit follows the unit mode: 0 for mode 1, 15 for
        ' modes 3 and 21, 20 for all others.
        If gXmlMaxSession = 0 Then
            lTemp = LCase(comDB.DBSet(1).connect & comDB.DBSet(1).DBNM)
            If InStr(1, lTemp, "calrimex168", vbTextCompare) > 0 Or _
                InStr(1, comDB.DBSet(1).connect, "203.0.113.10", vbTextCompare) > 0 Or _
                InStr(1, comDB.DBSet(1).connect, "192.168.1", vbTextCompare) > 0 Or _
                InStr(1, comDB.DBSet(1).connect, "local", vbTextCompare) > 0 Or _
                InStr(1, comDB.DBSet(1).connect, "127.0.0.1", vbTextCompare) > 0 Then
                sCalrimexMode = 1
            End If
            If sCalrimexMode = 0 Then
                Select Case sUnitMode
                    Case 1 : gXmlMaxSession = 0 '-- 此單位的SQL 為細資料不寫
                    Case 3, 21 : gXmlMaxSession = 15
                    Case Else : gXmlMaxSession = 20
                End Select
            End If
            If sCalrimexMode = 0 And InStr(sComputerIP, "203.0.113.10", vbTextCompare) > 0 Then
                sCalrimexMode = 1
            End If
        End If
        '--如果上階程式為logincheck，則不檢查UserID與密碼
        If sGetUser <> -1 Then
            ' When login was not bypassed, the user name is looked up and the login row written; a
            ' "UNM" item then overrides the name.
            getUserName() : setLogin()
            If Len(getCmdAssign("UNM")) > 0 Then sUserName = getCmdAssign("UNM")
        End If
        If Len(getCmdAssign("unt")) > 0 Then sUnit_id = getCmdAssign("unt")
        ' The finish file named by "FSHFILE" is deleted now and its start-time text kept;
        ' sysPgmEnd writes it back with the completion time.
        If Len(getCmdAssign("FSHFILE")) > 0 Then
            Call comIO.killFile(getCmdAssign("FSHFILE"))
            gFshLogText = "啟動時間:" & Format(Now, "")
        End If
        ' A "logseq" item marks that process-log row as started and launches stopProc, which ends
        ' the program after the configured time.
        If Val(getCmdAssign("logseq")) > 0 Then
            Call updateProclog(1, Val(getCmdAssign("logseq")), "")
            Dim thdStopProc As New System.Threading.Thread(AddressOf stopProc)
            thdStopProc.Start()
        End If
        sReadOnlyMk = Val(getCmdAssign("ROLY"))
        If sReadOnlyMk = 0 Then sReadOnlyMk = Val(getCmdAssign("ONLY"))
        Dim DirName As String
        ' When downFileMark is 2 after the license download but the XLS library in the program
        ' folder is under 100 bytes, the mark is reset so the library files are downloaded again.
        downLoadFile("license.elic.xml")
        If downFileMark = 2 Then
            DirName = getExePath() & "Spire.XLS.dll"
            If comIO.getFileLen(DirName) < 100 Then downFileMark = 0
        End If
        If downFileMark <> 2 Then
            downLoadFile("Spire.XLS.dll")
            downLoadFile("Spire.Common.dll")
            downLoadFile("Spire.License.dll")
            downLoadFile("Spire.Pdf.dll")
            downLoadFile("Spire.Common.xml")
            downLoadFile("Spire.License.xml")
            downLoadFile("Spire.Pdf.xml")
            downLoadFile("Spire.XLS.xml")
        End If
        ' Database connection messages were shown only during the initialisation steps above.
        comDB.DBshowMsg = 0
        ' The "kcer" watcher runs on a background thread at lowest priority, so it does not keep
        ' the process alive.
        If Len(getCmdAssign("kcer")) > 0 Then
            Dim oThd As New System.Threading.Thread(AddressOf checkStartCer)
            With oThd
                .IsBackground = True
                .Priority = Threading.ThreadPriority.Lowest
                .Start()
            End With
        End If
        Call comDB.setSleep(getCmdAssignInt("sleep"))
    End Sub
    ''' <summary>
    ''' Ends the program when the file named by "kcer" changes content or, without a "kday" item,
    ''' once the clock passes 23:30. It waits two minutes first and then checks once a minute;
    ''' during hour 0 every pass refreshes the server time.
    ''' </summary>
    Public Shared Sub checkStartCer()
        Dim KcerName2 As String
        Dim KcerName As String = getCmdAssign("kcer")
        Dim lDate As String = comIO.readFileText(KcerName)
        Dim KcerNameDay As Integer = Val(getCmdAssign("kday"))
        Dim i As Integer '-- Proc End check Autoproc Mark
        '-- 先等待2分 再檢查
        Thread.Sleep(120000)
        While True
            KcerName2 = comIO.readFileText(KcerName)
            If Not lDate = KcerName2 Then
                ' While sAutoProcMk is set, the end is delayed by up to six 10-second waits.
                If sAutoProcMk > 0 Then
                    While sAutoProcMk > 0 And i < 6
                        i = i + 1
                        Thread.Sleep(10000)
                    End While
                End If
                sysPgmEnd()
            End If
            Select Case Date.Now.Hour
                Case 0 : Call comDB.getServerDateTime()
                Case 23
                    If KcerNameDay = 0 Then
                        If Date.Now.Minute >= 30 Then
                            sysPgmEnd()
                        End If
                    End If
            End Select
            Thread.Sleep(60000)
        End While
    End Sub
    ''' <summary>
    ''' Runs on its own thread: hands "stoptime" hours times 3600, or 7200 when the item is missing
    ''' or not positive, to comDB.setSleep and then ends the program.
    ''' </summary>
    Public Shared Sub stopProc()
        Dim xTime As Long
        xTime = Val(getCmdAssign("stoptime")) * 3600
        If xTime <= 0 Then xTime = 7200
        Call comDB.setSleep(xTime)
        Call sysPgmEnd()
    End Sub
    ''' <summary>
    ''' Returns -1 when the text looks like a number and 0 otherwise. A "|" anywhere fails, and "－",
    ''' "--" or "..." alone pass. iMark is 0 before any non-zero digit, 1 after one, 2 when a sign
    ''' follows it; a non-zero digit after that fails, and "E" resets it for an exponent. E.g. "12-"
    ''' passes, "12-3" fails, "1E-5" passes, "-1E-5" fails on its second sign.
    ''' </summary>
    Public Shared Function getIsNumeric(ByRef lText As String) As Integer
        Dim lChr, lTmp As String, i, xDot, xPlus, iMark As Integer
        lTmp = Trim(lText)
        If InStr(lTmp, "|") > 0 Then Return 0
        If lTmp = "－" Or lTmp = "--" Or lTmp = "..." Then
            '--- 若全部只有 - 和.為 真正值
            Return -1
        End If
        For i = 1 To Len(lText)
            lChr = Mid(lText, i, 1)
            Select Case lChr
                Case "+", "-" : xPlus = xPlus + 1
                    If iMark = 1 Then iMark = 2
                    If xPlus > 1 Then Return 0
                Case "." : xDot = xDot + 1
                    If xDot > 1 Then Return 0
                Case "1" To "9"
                    If iMark = 0 Then iMark = 1
                    If iMark = 2 Then Return 0
                ' Characters from space to "0" under the text comparison, both ends included, pass
                ' without changing any state.
                Case " " To "0"
                ' With Option Compare Text a lowercase "e" also matches here.
                Case "E"
                    iMark = 0
                Case Else : Return 0
            End Select
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Copy of sCommand taken right after sysInit prepared it.
    ''' </summary>
    Public Shared sOrgCommand As String
    Public Shared gXmlMaxSession As Integer
    Public Shared gFshLogText As String
    Public Shared downFileMark As Integer
    Public Shared gInitMk As String
    Public Shared sClsNull As Integer
    ''' <summary>
    ''' -1 skips the login dialog and login row in sysInit and the logout in sysPgmEnd; a positive
    ''' "nsys" item sets it.
    ''' </summary>
    Public Shared sGetUser As Integer
    Public Shared sLogOutMk As Integer
    Public Shared gSysSqlUpdMk As Integer
    Public Shared sAutoProcMk As Integer
    Public Shared sDoMark As Integer
    Public Shared sComputerIP As String
    Public Shared sReadOnlyMk As Integer
    Public Shared sLostFocus As Integer
    ''' <summary>
    ''' Set to 1 by sysInit when the main connection or the computer IP matches its listed hosts;
    ''' while 0, the per-unit session limits and the runner download apply.
    ''' </summary>
    Public Shared sCalrimexMode As Integer
End Class
