' Shared helpers on the common class. writeLogItem stores log text in table stl07, splitting long
' text into 4000-character rows, and queues an alert mail when the text looks like an error; the
' other functions clean or parse user-entered strings. The Shared fields carry state between
' calls: the last logged text and the last alerted curSql suppress repeats, gLogSeq holds a
' sequence base, and gSPLogMark is held at 1 while writeLogItem runs. getDouble, getLong, getInt
' and the one-argument getValue all go through getValuePlus with type 0. Option Compare Text makes
' every InStr, = and Select Case string test in this file ignore letter case.
Option Compare Text

Imports System.Text

Partial Public Class common
    ''' <summary>
    ''' Current SQL text; writeLogItem adds it to alert mails and compares it with gPrvLogSql, so no
    ''' second alert is queued while it is unchanged.
    ''' </summary>
    Public Shared curSql As String
    ''' <summary>
    ''' Base for stl07.seq1, taken once from the fractional seconds of the clock and kept between 0
    ''' and 999.
    ''' </summary>
    Public Shared gLogSeq As Int32 '定義log秒數
    ''' <summary>
    ''' Last text stored by writeLogItem; a next text equal to it, ignoring case, is not stored.
    ''' </summary>
    Public Shared gPrvLogText As String
    Public Shared gPrvLogSql As String
    '1是主機端
    '3是手機端
    Public Shared gchgUserid As String
    ''' <summary>
    ''' writeLogItem sets this to 1 and restores the caller's value on each of its exits, the error
    ''' handler included.
    ''' </summary>
    Public Shared gSPLogMark As Integer
    ''' <summary>
    ''' Prefix placed before every stored log text and in the alert mail subject.
    ''' </summary>
    Public Shared gPreLog As String

    '21/11/02 增加mdbIdx,將資料log到mdb中
    Public Shared Sub writeLogItem(ByVal lDBIdx As Int32, ByVal lText As String, ByVal lUserid As String, ByVal lPgmId As String)
        ' Any runtime error jumps to the handler at the end, which restores gSPLogMark and writes
        ' the message to a local file instead of the database.
        On Error GoTo 99999

        Dim wSql As String
        Dim wSql1 As String
        Dim wStr As String
        Dim wSeqBase As Int32
        Dim wPos As Int32
        Dim wTime As Int32
        Dim wSavedMk As Int32
        wTime = comDB.getServerDateTime()
        ' Database index 0 is treated as database 1.
        If lDBIdx = 0 Then
            lDBIdx = 1
        End If
        ' The flag is set to 1 while this log is written, and the saved value is put back whenever
        ' the Sub ends.
        wSavedMk = gSPLogMark
        gSPLogMark = 1
        If Len(gchgUserid) > 0 Then '分身功能
            lUserid = gchgUserid
        End If

        If sUnitMode = 1 Then

            ' In unit mode 1, a text holding "反應效率:" never raises an alert, whatever else it
            ' contains.
            If InStr(lText, "反應效率:") = 0 Then '增加記錄一般作業內容

                ' These markers match without regard to case, so "ERR:" or "Deadlock " also count.
                If InStr(lText, "BCP沒有正常完成") > 0 _
                OrElse InStr(lText, "無法執行BCP指令") > 0 _
                OrElse InStr(lText, "deadlock ") > 0 _
                OrElse InStr(lText, "死結") > 0 _
                OrElse InStr(lText, "err:") > 0 Then  '若有處裡發生問題
                    ' The same curSql as the last alert sends no second mail, and this text is
                    ' then not written to stl07 either, because the Sub exits here. Before the
                    ' first alert gPrvLogSql is unset and matches nothing.
                    If gPrvLogSql IsNot Nothing AndAlso gPrvLogSql = curSql Then '避免重複內容的報表直接跳出
                        gSPLogMark = wSavedMk
                        Exit Sub
                    End If
                    ' Appending "" stores an empty string rather than Nothing when curSql is
                    ' Nothing.
                    gPrvLogSql = curSql & ""
                    Dim wstmp As String = "alerts@ops.example"
                    ' The alert is only queued through comMail.insertMail; the body joins the log
                    ' text, curSql, gPgmId, the command passed through hideParm and the connect
                    ' string of DBSet(1). The log row is still written below.
                    comMail.insertMail(0, wstmp, $"{gPreLog} 處理有問題 ({lPgmId})", lText & sRtnMark & " : " & curSql & "  :  " & gPgmId & ":" & hideParm(sCommand) & ":" & DBSet(1).connect, "")
                End If
            End If
        End If
        ' The alert above is queued before this check, so a repeated text can still produce a mail
        ' when curSql has changed.
        If gPrvLogText = lText Then '避免存入相同的log內容
            gSPLogMark = wSavedMk
            Exit Sub
        End If
        gPrvLogText = lText
        If gLogSeq = 0 Then '記錄時分秒
            ' Five fractional digits Mod 1000 keep the last three, e.g. 12345 gives 345; a result
            ' of 0 is recomputed on the next call.
            gLogSeq = Format(Now, "fffff") Mod 1000
        End If
        ' Adds the local clock's hundredths as two more digits, e.g. 93015 with hundredths 42
        ' becomes 9301542.
        wTime = wTime * 100 + Format(Now, "ff")
        wSql = "insert into stl07 (userid,pgmid,transdate,transtime,seq1,content1) values ("
        wSql = wSql & " '" & Replace(RTrim(lUserid), "'", "''") & "' " 'userid
        wSql = wSql & ",'" & Replace(RTrim(lPgmId), "'", "''") & "' " '程式
        wSql = wSql & "," & Format(sDate, "0")  '日期
        wSql = wSql & "," & Format(wTime, "0") '時間
        wStr = gPreLog & lText '內容
        ' Double quotes are doubled and "--" becomes "~~" before the single quotes are doubled
        ' inside the N'' literal below.
        wStr = Replace(wStr, """", """""")
        wStr = Replace(wStr, "--", "~~")
        wSeqBase = gLogSeq Mod 1000000
        ' Each 4000-character slice becomes its own row, e.g. 9000 characters give rows for
        ' 1-4000, 4001-8000 and 8001-9000. sHMSCounter rises per row, so the rows of one text get
        ' consecutive seq1 values. An empty text inserts nothing, but the commit still runs.
        For wPos = 1 To Len(wStr) Step 4000 '切割長欄位批次新增
            sHMSCounter = sHMSCounter + 1
            wSql1 = wSql & "," & Format(wSeqBase + sHMSCounter, "")
            wSql1 = wSql1 & ",N'" & Replace(Mid(wStr, wPos, 4000), "'", "''") & "')"
            executeSqlBatch(lDBIdx, wSql1)
        Next
        ' One commit covers all batched slices.
        executeSqlCommit(lDBIdx)
        gSPLogMark = wSavedMk

        Exit Sub
99999:
        gSPLogMark = wSavedMk
        writeFileText(getRandom(7) & ".log", "writelogitem:" & Err.Description)
    End Sub
    ''' <summary>
    ''' Logs the form caption and name, then one tab-indented "#name:text" line for each textBox,
    ''' numBox, ComboBox or checkBox in lForm.Controls. Only direct children of the form are
    ''' visited, not controls inside containers.
    ''' </summary>
    Public Shared Sub writeScreenLog(ByVal lForm As Form)
        Dim i As Int32
        Dim wStr As New System.Text.StringBuilder
        wStr.Append("螢幕相關值 : ").Append(lForm.Text).Append("(").Append(lForm.Name).Append(")")

        For i = 0 To lForm.Controls.Count - 1
            If TypeOf lForm.Controls(i) Is textBox OrElse TypeOf lForm.Controls(i) Is numBox OrElse TypeOf lForm.Controls(i) Is ComboBox Then
                wStr.Append(vbTab).Append("#").Append(lForm.Controls(i).Name).Append(":").Append(lForm.Controls(i).Text).AppendLine()
            ElseIf TypeOf lForm.Controls(i) Is checkBox Then
                wStr.Append(vbTab).Append("#").Append(lForm.Controls(i).Name).Append(":").Append(Format(lForm.Controls(i).Text, "")).AppendLine()
            End If
        Next

        writeLog(wStr.ToString)

    End Sub
    Public Shared Sub transInsertLog(ByVal lKind As Int32, ByVal lTrsMk As Int32, ByVal lType As Int32, ByVal lFunid As Int64, ByVal lOrgSql As String)
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or empty input, otherwise the replaced copy; the ByRef arguments
    ''' themselves are not changed.
    ''' </summary>
    Public Shared Function getReplace(ByRef lSour As String, ByRef lOrg As String, ByRef lRepl As String) As String

        On Error Resume Next
        If IsNothing(lSour) OrElse IsDBNull(lSour) OrElse Len(lSour) = 0 Then
            Return ""
        End If
        Return Replace(lSour, lOrg, lRepl)

    End Function
    ''' <summary>
    ''' In-place form of getReplace: the caller's variable is rewritten, and Nothing or an empty
    ''' string is left as it is.
    ''' </summary>
    Public Shared Sub getReplace2(ByRef lSour As String, ByRef lOrg As String, ByRef lRepl As String)
        If IsNothing(lSour) OrElse IsDBNull(lSour) OrElse Len(lSour) = 0 Then
            Exit Sub
        End If
        lSour = Replace(lSour, lOrg, lRepl)
    End Sub

    ''' <summary>
    ''' Doubles single quotes, then drops "--" and right-trims, e.g. "a'--b " gives "a''b". Because
    ''' lSour is ByRef, the caller's variable receives the same result.
    ''' </summary>
    Public Shared Function getDBReplace(ByRef lSour As String) As String
        On Error Resume Next
        If IsNothing(lSour) OrElse IsDBNull(lSour) OrElse Len(lSour) = 0 Then
            Return ""
        End If
        lSour = Replace(lSour, "'", "''")
        lSour = RTrim(Replace(lSour, "--", ""))
        Return lSour
    End Function

    Public Shared Function getParmReplace(ByRef lSour As String, ByRef lSouParm As String, ByRef lSouRepl As String) As String
        'parm以|符號增加條件, lsouRepl"|"增加內容
        '範例: setParmRepl(lsour,"|20001|1","3")
        ' 不同的條件,使用不同的內容 parm->"|20001:21|1","3"  ,parm->"|20002:22|1","2"
        On Error Resume Next
        ' An empty parameter returns the source unchanged.
        If Len(lSouParm) = 0 Then
            getParmReplace = lSour
            Exit Function
        End If
        Dim split1 As String
        Dim split2 As String
        Dim ws1 As String
        Dim ws1Strt As String
        Dim ws1End As String
        Dim ws2Strt As String
        Dim ww As String
        ' The parameter is split into everything but its last character (the search head) and that
        ' last character (the end mark), e.g. "|20001|1" gives "|20001|" and "1".
        ws1 = Mid(lSouParm, 1, Len(lSouParm) - 1)
        ws1End = Mid(lSouParm, Len(lSouParm))
        ' Each pass cuts the span from the head to the next end mark after it and replaces every
        ' copy of that span with the replacement text. For example, "x|20001|1y" with replacement
        ' "3" gives "x3y". The loop stops when the head is gone or no end mark follows it. Because
        ' lSour is ByRef, the caller's variable is rewritten.
        Do While InStr(lSour, ws1) > 0
            ws1Strt = InStr(lSour, ws1)
            ws2Strt = InStr(CInt(ws1Strt) + Len(ws1), lSour, ws1End)
            If ws2Strt <= 0 Then
                Exit Do
            End If
            split1 = Mid(lSour, ws1Strt, ws2Strt - ws1Strt + 1)
            Dim ww1 As String = lSouRepl
            ' Each "a:b" item between the bars rewrites a to b inside the replacement text. For
            ' example, span "|7:x|1" with replacement "n7" replaces with "nx".
            If InStr(split1, "|") > 0 Then
                ww = Mid(split1, InStr(split1, "|") + 1)
                ww = Mid(ww, 1, Len(ww) - 1) & "|"
                Do While InStr(ww, "|") > 0
                    split2 = Mid(ww, 1, InStr(ww, "|") - 1)
                    ww = Mid(ww, InStr(ww, "|") + 1)
                    If InStr(split2, ":") > 0 Then
                        ws1Strt = Trim(Mid(split2, 1, InStr(split2, ":") - 1))
                        ws2Strt = Trim(Mid(split2, InStr(split2, ":") + 1))
                        ww1 = getReplace(ww1, ws1Strt, ws2Strt)
                    End If
                Loop
            Else
                split1 = lSouParm
            End If
            If InStr(lSour, split1) = 0 Then
                Exit Do
            End If
            lSour = getReplace(lSour, split1, ww1)
        Loop
        Return lSour
    End Function
    Public Shared Function setStrFormat(ByVal lMark As String, ByVal lStr As Object) As String
        Dim slen As Int32
        Dim smarklen As Int32
        Dim clen As Int32
        Dim wStr As String
        Dim s As New System.Text.StringBuilder
        On Error GoTo 99999

        Err.Clear()

        wStr = Mid(lStr, 1)
        If Err.Number <> 0 Then
            wStr = RTrim(lStr)
        End If
        ' Turning CRLF into LF and then every LF into CRLF makes all line breaks CRLF without
        ' doubling existing ones.
        If InStr(wStr, vbLf) > 0 Then
            wStr = getReplace(wStr, vbNewLine, vbLf)
            wStr = getReplace(wStr, vbLf, vbNewLine)

        End If
        ' Trailing spaces are replaced by exactly one space, so the counted length is at least 1.
        wStr = RTrim(wStr) & " "
        clen = Len(wStr)
        lMark = UCase(lMark)  'mark要以大写处理
        smarklen = Len(lMark)
        slen = Len(Format(clen, ""))

        '以下是根据mark值长度、str字符位数长度取值，再处理结果
        'smarklen + 对应的字符长度s1 + str.mark + 对应的str.值
        s.Append("{").Append(Format(smarklen, "0")).Append(Format(slen, "0")).Append(lMark).Append(Format(clen, "")).Append(wStr)

        ' The result is "{", the mark length, the digit count of the text length, the upper-cased
        ' mark, the text length and the text. For example, mark "ab" and "hello" give "{21AB6hello
        ' ".
        setStrFormat = s.ToString
        Exit Function
99999:
        sysStdMsg("E000", Err.Description)
        Resume Next

    End Function

    ''' <summary>
    ''' Keeps the trimmed text before the first "-" and drops single quotes, e.g. "A01-Apple" gives
    ''' "A01".
    ''' </summary>
    Public Shared Function getText2(ByVal lVal As String) As String
        Dim ss As String
        ss = Trim(lVal)
        If InStr(ss, "-") > 0 Then
            ss = Mid(ss, 1, InStr(ss, "-") - 1)
        End If
        ss = getReplace(ss, "'", "")

        Return RTrim(ss)
    End Function
    ''' <summary>
    ''' Like getText2, but a dash is cut only in certain cases, and two equal halves collapse to
    ''' one.
    ''' </summary>
    Public Shared Function getText3(ByVal lVal As String) As String
        Dim ss As String
        Dim ww As String
        Dim ws As String
        Dim w1 As Int32
        Dim sFld1 As String
        Dim sFld2 As String

        ss = Trim(lVal)
        If InStr(ss, "-") > 0 Then
            ww = Mid(ss, 1, 1)
            ' When the text starts with a digit, it is cut only if a non-digit follows the dash:
            ' "12-ab" gives "12", while "12-34" stays whole.
            If ww >= "0" AndAlso ww <= "9" Then
                ws = LCase(Mid(ss, InStr(ss, "-") + 1, 1))
                If Not (ws >= "0" AndAlso ws <= "9") Then
                    ss = Mid(ss, 1, InStr(ss, "-") - 1)
                End If
            Else
                ws = LCase(Mid(ss, InStr(ss, "-") + 1, 1))
                ' When the text does not start with a digit, it is cut if the character after the
                ' dash is neither a digit nor a letter. Otherwise it is cut at a second dash if
                ' there is one, e.g. "A-b-Name" gives "A-b".
                If Not (ws >= "0" AndAlso ws <= "9" OrElse ws >= "a" AndAlso ws <= "z") Then
                    ss = Mid(ss, 1, InStr(ss, "-") - 1)
                Else
                    If InStr(InStr(ss, "-") + 1, ss, "-") > 0 Then
                        ss = Mid(ss, 1, InStr(InStr(ss, "-") + 1, ss, "-") - 1)
                    End If
                End If
            End If

            '20/02/22 最後檢查最前面與最後面的號碼相等則取最前面的號碼
            If InStr(ss, "-") > 0 Then
                w1 = InStr(ss, "-")
                sFld1 = Trim(Mid(ss, 1, w1 - 1))
                sFld2 = Trim(Mid(ss, w1 + 1))
                ' Sides are compared after trimming and ignoring case, e.g. "5 - 5" gives "5".
                If sFld1 = sFld2 Then
                    ss = sFld1
                End If
            End If
        End If
        ss = getReplace(ss, "'", "")
        Return RTrim(ss)
    End Function
    Public Shared Function getText(ByVal lVal As String) As String
        Return Trim(getText2(lVal))
    End Function

    ''' <summary>
    ''' Returns everything after the first "-" with only its trailing spaces removed, or the whole
    ''' value when there is no dash.
    ''' </summary>
    Public Shared Function getTextName(ByVal lVal As String) As String
        Dim ss As String
        ss = lVal
        If InStr(ss, "-") > 0 Then
            ss = Mid(ss, InStr(ss, "-") + 1)
        End If
        Return RTrim(ss)
    End Function
    Public Shared Function getDouble(ByVal lVal As String) As Double
        Return Val(getValuePlus(0, lVal))

    End Function
    Public Shared Function getLong(ByVal lVal As String) As Int64
        Return Val(getValuePlus(0, lVal))

    End Function
    Public Shared Function getInt(ByVal lVal As String) As Int32
        ' Val gives a Double; Mod 2147483648 wraps values past the Int32 range, e.g. 3000000000
        ' gives 852516352, and any fraction is rounded when narrowed to Int32.
        Return Val(getValuePlus(0, lVal)) Mod 2147483648

    End Function
    Public Shared Function getValue(ByVal lVal As String) As String
        Return getValuePlus(0, lVal)
    End Function
    Public Shared Function getValue(ByVal lStr As String, ByRef lPMk As String, ByRef lLMk As String) As String
        Return getValuePlus(lStr, lPMk, lLMk)
    End Function
    ''' <summary>
    ''' Nothing or a blank string gives "0". Plain numbers are returned directly, date-like text
    ''' goes to getDateToInt, and anything else is scanned character by character according to
    ''' lType.
    ''' </summary>
    Public Shared Function getValuePlus(ByVal lType As Int32, ByVal lField2 As String) As String
        Dim ss As String
        Dim wstr As New System.Text.StringBuilder
        Dim i As Int32
        Dim smk As Int32
        Dim pmk As Int32
        Dim ws1 As String
        Dim ws2 As String
        Dim ws3 As String
        Dim wval As String
        Dim wlen As Int32
        On Error Resume Next
        If IsNothing(lField2) OrElse IsDBNull(lField2) Then
            getValuePlus = "0"
            Exit Function
        Else
            ss = Trim(lField2)
            If Len(ss) = 0 Then
                getValuePlus = "0"
                Exit Function
            Else
                ' Text after the first ", " is ignored, then spaces and commas are removed, so
                ' "1,234.50" returns "1234.5".
                If InStr(ss, ", ") > 0 Then
                    ss = Mid(ss, 1, InStr(ss, ", ") - 1)
                End If
                ss = Replace(Replace(ss, " ", ""), ",", "")
                If IsNumeric(ss) Then
                    getValuePlus = Format(CDbl(ss), "")
                    Exit Function
                End If
                ss = Trim(lField2)
                ' Only text with no comma can be a date. It must hold a time marker or at least
                ' two "-" or two "/", so "2021/03/01" is a date while "3-4" is scanned as a
                ' number.
                If InStr(ss, ",") = 0 Then
                    If InStr(ss, "-") > 0 OrElse InStr(ss, "/") > 0 Then
                        '20210301 ,因客戶會輸入日期二字但未有年月日的資料,所以視為日期的分割符號應為兩個,若大於兩個以上,則視為號碼
                        If InStr(ss, ":") > 0 OrElse InStr(ss, "午") > 0 OrElse InStr(ss, "AM") > 0 OrElse InStr(ss, "PM") > 0 OrElse
                           InStr(ss, "-") <> InStrRev(ss, "-") OrElse InStr(ss, "/") <> InStrRev(ss, "/") Then
                            getValuePlus = Format(getDateToInt(1, ss), "")
                            Exit Function
                        End If
                    End If
                End If
            End If

        End If
        ' Full-width characters are narrowed only here, after the IsNumeric test, so full-width
        ' digits always reach the scans.
        ss = StrConv(ss, vbNarrow) '全形轉半形

        Select Case lType
            Case 3 '21/03/12 將非數字的資料要過濾掉後再轉成數值 ,EX:12,333五
                smk = 0
                pmk = 0
                ' Type 3 skips spaces until the first digit or sign and stops at one after that.
                ' Leading zeros are dropped, and a second "-" or "(" ends the scan. Other
                ' characters are kept in the collected text.
                For i = 1 To Len(ss)
                    Select Case Mid(ss, i, 1)
                        Case " ", "　"
                            If smk <> 0 Then '有負號的資料結束後還有空白視為計算完成
                                Exit For
                            Else
                                Continue For
                            End If
                        Case "0" '20220901 前面有負號時須保留0
                            If smk <> 0 Then
                                wstr.Append(Mid(ss, i, 1))
                            End If
                        Case "1" To "9", "."
                            smk = -1
                            wstr.Append(Mid(ss, i, 1))
                        Case "-", "("
                            If smk <> 0 Then '負號為連續
                                Exit For
                            End If
                            smk = -1
                            pmk = -1
                        Case "," '"，", 
                        Case "/", "%", vbLf, vbCr
                            Continue For
                        Case Else '20220719 禁止非數字夾在數字內
                            wstr.Append(Mid(ss, i, 1))

                    End Select
                Next i
                ws1 = wstr.ToString
                ws2 = ""
                ws3 = ""

                wval = getValuePlus2(ws1, ws2, ws3)
                ' A leading "-" or "(" sets pmk, and the evaluated result is then multiplied by
                ' -1.
                If pmk Then '20220802 增加以括號表示負號'
                    ws1 = wstr.ToString
                    ws2 = ""
                    ws3 = ""
                    wval = Format(getValuePlus2(ws1, ws2, ws3) * -1, "")
                End If
                getValuePlus = wval
                Exit Function
        End Select
        wstr.Clear()

        wlen = Len(ss)
        For i = 1 To wlen
            Select Case Mid(ss, i, 1)
                Case "0" To "9", "."
                    wstr.Append(Mid(ss, i, 1))
                Case "-", "("
                    ' Under type 0, a dash after a positive number ends it, so "12-34" gives "12".
                    ' Other types move the first sign to the front, so type 1 gives "-1234"; a
                    ' second sign ends the scan.
                    If lType = 0 AndAlso Val(wstr.ToString) > 0 Then
                        Exit For
                    End If
                    If smk = 0 Then
                        wstr.Insert(0, "-")
                        smk = 1
                    Else
                        Exit For
                    End If
                Case "," '"，",  20211022 修改逗號前負號會造成問題
                Case "/", ":", "$", ")", "+", "_", "－", "　", " ", "%", vbLf, vbCr
                    Continue For
                ' An "E" (or "e") followed by a non-zero exponent keeps four characters and stops,
                ' so "4E+14%" yields 4E+14. Otherwise the "E" is skipped.
                Case "E" '科學符號,LH1用2%(4E+14%)抓
                    If Val(Mid(ss, i + 1, 3)) Then
                        wstr.Append(Mid(ss, i, 4))
                        Exit For
                    Else
                        Continue For
                    End If
                Case Else
                    ' Types below 5 stop at the first unlisted character, so "abc12" gives "0".
                    ' Type 5 and above skip such characters and give "12".
                    If lType < 5 Then
                        Exit For
                    End If
            End Select
        Next i
        getValuePlus = Format(Val(wstr.ToString), "") '20211022 常客戶會貼入 - ,造成payrecord寫入錯誤
        Exit Function

    End Function
    Public Shared Function getValuePlus2(ByVal lStr As String, ByRef lPMk As String, ByRef lLMk As String) As String
        getValuePlus2 = getValuePlus(lStr, lPMk, lLMk)

    End Function
End Class
