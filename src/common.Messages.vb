Option Compare Text

Partial Public Class common

    ''self variable
    Public Shared gGrpList As String
    ''' <summary>
    ''' Holds the last message shown through the "E" path of sysStdMsg when sshowMsg is 0.
    ''' </summary>
    Public Shared gErrMsg As String
    ''' <summary>
    ''' readMessageInit checks a range-restricted group against std10 only when this is above 0.
    ''' When it is 0, such groups never join gGrpList.
    ''' </summary>
    Public Shared sD10Grpid As Integer
    ''' <summary>
    ''' Late-bound form. sysStdMsg and downLoadFile use its Visible, UseWaitCursor and errMsg.Text
    ''' members, and On Error Resume Next hides a form that lacks them.
    ''' </summary>
    Public Shared curForm As Object

    ''' <summary>
    ''' Button groups indexed 0 to 20. setCmdInit must create a group's entry before setCmdList adds
    ''' to it, or the add fails on Nothing.
    ''' </summary>
    Public Shared cmdList(20) As cmdBoxListCls

    ''' <summary>
    ''' The trace text that timeCounter builds; it restarts on kind 0 or 1 and grows on any other
    ''' kind.
    ''' </summary>
    Public Shared sTimeTrace As String
    Public Shared sTimeCount As Long
    ''' <summary>
    ''' Ticks at the last restart of timeCounter; elapsed times are measured from here.
    ''' </summary>
    Public Shared sTimeFrom As Long

    Public Shared gV01File As String = "stv01"
    ''' <summary>
    ''' Set by readMessageCnt: 0 means not yet probed, 1 means stn11 answered, -1 means it did not.
    ''' Both message readers return empty unless it is above 0.
    ''' </summary>
    Public Shared gMailMark As Integer

    ''' <summary>
    ''' When 0, readMessage, readMessageLastDate and readMessageCnt all return at once without
    ''' querying.
    ''' </summary>
    Public Shared gMessageMk As Integer
    ''' <summary>
    ''' Last-read date and time, loaded once by readMessageLastDate. A date of 0 means not loaded
    ''' yet.
    ''' </summary>
    Public Shared gMessageReadDate As Integer
    Public Shared gMessageReadTime As Integer
    ''' <summary>
    ''' Count from the latest message query; readMessageCnt turns it into its label.
    ''' </summary>
    Public Shared gMessageReadCount As Integer
    ''' <summary>
    ''' Server time of the last count refresh; readMessageCnt queries again only once this is more
    ''' than 10 behind.
    ''' </summary>
    Public Shared gMessageTime As Integer

    ''' <summary>
    ''' Splits a value string into a numeric part, a leading letter (lPMk) and a trailing letter
    ''' (lLMk). A numeric string such as "2,600" drops its commas and spaces, gives
    ''' Format(Val("2600"), "") and clears both markers.
    ''' </summary>
    Public Shared Function getValuePlus(ByVal lStr As String, ByRef lPMk As String, ByRef lLMk As String) As String
        '若缺值like "2,600 ~ 3,000" 則左邊插入空白則變成 "2,600 ~ u" 

        'lStr ='xxxxxxxxxxxx', lStr=xxx'xxxxxxxxxxx'
        'lStr ='20,000 ~ 25,000' & vbCr & '35,000 ~ 45,000
        If IsNumeric(lStr) = True Then
            lPMk = ""
            lLMk = ""
            lStr = Replace(lStr, ",", "")
            lStr = Replace(lStr, " ", "")
            getValuePlus = Format(Val(lStr), "")
        Else
            ' Trim removes only spaces, so the scans below still step over CR and LF. The literal
            ' "..." returns 0 with prefix "u".
            lStr = Trim(lStr)
            If lStr = "..." Then
                lPMk = "u"
                lLMk = ""
                getValuePlus = 0
                Exit Function
            End If
            ' A blank marker means no letter was found at that end.
            lPMk = " "
            lLMk = " "
            Dim ln As Integer
            Dim j As Integer
            Dim i As Integer
            Dim k As Integer
            Dim vStr As String
            j = 0
            i = 0
            ln = Len(lStr) 'A234567890 英文開始 
            ' Forward scan: a leading letter becomes the prefix and j its position. The first
            ' other non-blank character sets j to one before itself, so the value starts there.
            For k = 1 To ln
                If Mid(lStr, k, 1) >= "A" And Mid(lStr, k, 1) <= "Z" Or Mid(lStr, k, 1) >= "a" And Mid(lStr, k, 1) <= "z" Then
                    lPMk = Mid(lStr, k, 1)
                    j = k
                    Exit For
                End If
                If Mid(lStr, k, 1) <> " " And Mid(lStr, k, 1) <> vbLf And Mid(lStr, k, 1) <> vbCr Then
                    j = k - 1
                    Exit For
                End If
            Next
            If ln > 1 Then
                Dim m As Integer
                ' Backward scan down to j+1: the last non-blank character sets i one past itself,
                ' and a letter there also becomes the suffix. An "E" with more than two characters
                ' after it sets i three past it and takes no suffix.
                For k = ln To j + 1 Step -1
                    If Mid(lStr, k, 1) >= "A" And Mid(lStr, k, 1) <= "Z" Or Mid(lStr, k, 1) >= "a" And Mid(lStr, k, 1) <= "z" Then
                        If (Mid(lStr, k, 1) = "E") Then
                            m = k + 2
                            If m < ln Then
                                i = k + 3
                                Exit For
                            End If
                        End If
                        lLMk = Mid(lStr, k, 1)
                        i = k + 1
                        Exit For
                    End If
                    If Mid(lStr, k, 1) <> " " And Mid(lStr, k, 1) <> vbLf And Mid(lStr, k, 1) <> vbCr Then
                        i = k + 1
                        Exit For
                    End If
                Next
            End If
            ' With no span between the markers, the whole trimmed string is parsed. Otherwise the
            ' span is taken. For "A123B", j=1 and i=6, so vStr is Mid("A123B",2,4)="123B", with
            ' prefix "A" and suffix "B".
            If i - j - 1 <= 0 Then
                vStr = Trim(lStr)
            Else
                vStr = Trim(Mid(lStr, j + 1, i - j - 1))
            End If
            Dim vVal As Double
            vVal = getValue(vStr)
            ' When nothing is left to parse and only a trailing letter was found, that letter is
            ' moved to the prefix and the suffix is blanked.
            If vVal = 0 And Len(vStr) = 0 And Len(Trim(lPMk)) <= 0 And Len(Trim(lLMk)) > 0 Then
                lPMk = lLMk
                lLMk = " "
            End If
            getValuePlus = Format(vVal, "")
        End If
    End Function
    ''' <summary>
    ''' Codes starting "P" put the text on the current form's errMsg, only while the form exists and
    ''' is visible. Codes starting "E" either log and show a box (sshowMsg 0) or only call writeLog.
    ''' Any other code does nothing.
    ''' </summary>
    Public Shared Sub sysStdMsg(ByVal lCode As String, ByVal lMessage As String)
        On Error Resume Next
        If Mid(lCode, 1, 1) = "P" Then
            If curForm Is Nothing Then Exit Sub
            If curForm.Visible = False Then Exit Sub
            curForm.errMsg.Text = lMessage
        ElseIf Mid(lCode, 1, 1) = "E" Then
            If sshowMsg = 0 Then
                gErrMsg = lMessage
                ' Each error goes to a new log file named by getRandom(7), with curSql and
                ' getVer() appended.
                writeFileText(getRandom(7) & ".log", lMessage & ":" & curSql & " >> " & getVer())
                ' The appended space keeps Mid valid on an empty message; the text shown is capped
                ' at 5000 characters.
                MsgBox(Mid(lMessage & " ", 1, 5000), , gPgmNm & "(" & gPgmId & "/" & Format(Now, "yyyy/MM/dd HH:mm:ss") & ")")
            Else
                writeLog(lMessage)
            End If
        End If
    End Sub
    ''' <summary>
    ''' An empty sub-path makes the two-argument overload use getExePath().
    ''' </summary>
    Public Shared Function downLoadFile(ByVal lPgmId As String) As String
        Return downLoadFile("", lPgmId)
    End Function
    Public Shared Function downLoadFile(ByVal lSubPath As String, ByVal lPgmId As String) As String
        Dim vExeFile, vSvrVer, oExePath, vMsg, lVer, nVer, sQuerys, lDate As String
        lVer = ""
        nVer = ""
        On Error Resume Next
        ' The form's status text is saved here and restored before returning, because the "P"
        ' messages below overwrite it.
        If IsNothing(curForm) = False Then
            curForm.UseWaitCursor = True
            vMsg = curForm.errMsg.Text
        End If
        downFileMark = 0
        ' Path rules: empty gives the exe path; a value equal to the work path is kept; one
        ' containing "\\" or ":" is used as is; anything else becomes a subfolder of the work path
        ' with a trailing backslash.
        If Len(lSubPath) = 0 Then
            oExePath = getExePath()
        ElseIf lSubPath = getWorkPath() Then
            oExePath = getWorkPath()
        ElseIf InStr(lSubPath, "\\", CompareMethod.Text) <> 0 Or InStr(lSubPath, ":", CompareMethod.Text) > 0 Then
            oExePath = lSubPath
        Else
            oExePath = getWorkPath() & lSubPath & "\"
        End If
        If Len(Dir(oExePath, FileAttribute.Normal)) = 0 Then
            MkDir(oExePath)
        End If

        ' "abc x1" becomes lPgmId "abc" and lDate " x1", so the result is "<path>abc.exe x1".
        If InStr(lPgmId, " ", CompareMethod.Text) > 0 Then
            lDate = Mid(lPgmId, InStr(lPgmId, " ", CompareMethod.Text))
            lPgmId = Trim(Mid(lPgmId, 1, InStr(lPgmId, " ", CompareMethod.Text)))
        End If

        ' A name without a dot gets ".exe", so "abc" and "abc.exe" map to the same file.
        If InStr(lPgmId, ".", CompareMethod.Text) = 0 Then
            lPgmId = lPgmId + ".exe"
        End If
        vExeFile = oExePath & lPgmId
        sysStdMsg("P", "應用程式啟動中, 請稍候")

        ' Matches the id stored with or without ".exe". Descending order puts the highest version
        ' in row 0.
        sQuerys = "select ver from " & gV01File & " where pgmid='" & Replace(lPgmId, "'", "''") & "' or pgmid='" & Replace(getReplace(lPgmId, ".exe", ""), "'", "''") & "' or pgmid='" & Replace(lPgmId, "'", "''") & ".exe' order by ver desc"
        If tableOpenNoErr(1, 91, sQuerys, "") Then
            Dim KRow As DataRow
            KRow = tableGetSource(91).Rows(0)
            nVer = "   "
            lVer = Trim(KRow(0))
            nVer = readFileText(vExeFile & ".ver")
            nVer = Trim(getReplace(nVer, ":", "."))
            lVer = Trim(getReplace(lVer, ":", "."))
            vSvrVer = Trim(KRow(0))
            '下版本内容
            If Val(lVer) <= Val(nVer) And Len(Dir(vExeFile, FileAttribute.Normal)) > 0 Then
                downFileMark = 2
            Else
                sysStdMsg("P", "應用程式版本更新中, 請稍候")
                ' Failures to delete absent files are ignored under On Error Resume Next.
                Kill(vExeFile & ".verbak")
                Kill(vExeFile & ".bak*")
                ' The new version goes to ".verbak" first and becomes ".ver" only after the swap,
                ' so an interrupted update does not leave a newer .ver beside an older file.
                writeFileText(vExeFile & ".verbak", lVer)
                sQuerys = "select content1 from " & gV01File & " where (pgmid='" & Replace(lPgmId, "'", "''") & "' or pgmid='" & Replace(getReplace(lPgmId, ".exe", ""), "'", "''") & "' or pgmid='" & Replace(lPgmId, "'", "''") & ".exe') and ver='" & Replace(vSvrVer, "'", "''") & "' "
                sQuerys = sQuerys & " order By ver "
                tableOpen(1, 91, sQuerys, "")
                KRow = tableGetSource(91).Rows(0)
                imageFileGen(KRow, "content1", vExeFile & ".bak")
                killFile(vExeFile & ".ver")
                If Len(Dir(vExeFile & ".bak", FileAttribute.Normal)) > 0 Then
                    Dim vv As Integer
                    Dim vExeLen As Integer
                    vExeLen = 20
                    ' Minimum download length before the swap: 5000 for .exe, 500 for .dll, 20
                    ' otherwise. A shorter .bak leaves the existing file untouched.
                    If InStr(1, vExeFile, ".exe", CompareMethod.Text) > 0 Then vExeLen = 5000
                    If InStr(1, vExeFile, ".dll", CompareMethod.Text) > 0 Then vExeLen = 500
                    vv = getFileLen(vExeFile & ".bak")
                    If vv > vExeLen Then
                        ' If the old file could not be deleted, for example because it is in use,
                        ' it is renamed to ".bak2" to clear the name.
                        killFile(vExeFile)
                        If getFileLen(vExeFile) > 0 Then
                            killFile(vExeFile & ".bak2")
                            Rename(vExeFile, vExeFile & ".bak2")
                        End If
                        Rename(vExeFile & ".verbak", vExeFile & ".ver")
                        Rename(vExeFile & ".bak", vExeFile)
                        ' A ".bak" still present means the final rename failed. The mark becomes 9
                        ' and ".ver" is removed so the next call retries.
                        If Len(Dir(vExeFile & ".bak", FileAttribute.Normal)) > 0 Then
                            downFileMark = 9
                            killFile(vExeFile & ".ver")
                        Else
                            downFileMark = 1
                            killFile(vExeFile & ".bak*")
                        End If
                    End If
                End If
            End If
        Else
            ' With no version row, the path is returned unchanged for the two named callers and
            ' for ids with the listed two-letter prefixes. Any other id returns an empty result.
            Select Case LCase(gPgmId)
                Case "statiscontrol", "sdsql"
                Case Else
                    Select Case LCase(Mid(lPgmId, 1, 2))
                        '統計類 
                        Case "sd", "st", "dg", "ch", "pg", "re", "lg", "aa", "td", "tc"
                        Case Else
                            vExeFile = "" : lDate = ""
                    End Select
            End Select
        End If
        If IsNothing(curForm) = False Then
            curForm.UseWaitCursor = False
            curForm.errMsg.Text = vMsg
        End If
        ' Trim drops the separating space when lDate is empty.
        downLoadFile = Trim(vExeFile & " " & lDate)
    End Function
    ''' <summary>
    ''' Builds a summary line of counts per kind, then up to nine dated subject lines per kind,
    ''' newer than the last-read stamp. It never sets gMailMark, so it returns empty until
    ''' readMessageCnt has probed stn11.
    ''' </summary>
    Public Shared Function readMessage() As String
        Dim sQuerys As String
        Dim MyTable As DataTable
        Dim MyRow As DataRow
        Dim sMessage, vMessage As String

        sMessage = ""
        vMessage = ""
        Dim mMessageCount(10) As Integer

        Dim sUserMail As String = common.sUserMail
        Dim sUserid As String = common.sUserid
        If gMessageMk = 0 Then Return ""
        ' A placeholder keeps the IN lists non-empty when no user id is set.
        If Len(sUserid) = 0 Then sUserid = "qzqzqzw999"
        If Len(sUserMail) = 0 Then sUserMail = sUserid
        readMessageLastDate()
        If gMailMark <= 0 Then Return ""

        readMessageInit()
        sQuerys = "Select sendkind,senddt,sendtime,sendnm,subject from stn11 "
        sQuerys = sQuerys & " where (( sendkind In (1,2) And retdt=0 And recmail In ('" & Replace(sUserMail, "'", "''") & "','" & Replace(sUserid, "'", "''") & "')) "
        sQuerys = sQuerys & " or ( sendkind in (8) ))"
        ' Date and time are joined into one number, date*1000000+time, so a single comparison
        ' covers both.
        sQuerys = sQuerys & " and senddt*1000000.0+sendtime>=" & Format(gMessageReadDate * 1000000.0 + gMessageReadTime, "0")
        sQuerys = sQuerys & " union select 8,msgdt,msgtime,senduser,rmk1 from stl12 where msgkind in (1) and grpid in (" & gGrpList & ")"
        sQuerys = sQuerys & " and msgdt*10000.0+msgtime>=" & Format(gMessageReadDate * 10000.0 + gMessageReadTime, "0")
        ' Bulletins are listed only while their valid-until stamp is later than the current date
        ' and HHmm.
        sQuerys = sQuerys & " and vlddt*10000.0+vldtime>" & Format(sDate * 10000.0 + Format(Now(), "HHmm"), "0")
        gMessageReadCount = 0
        If tableOpenNoErr(1, 92, sQuerys, "") Then
            MyTable = tableGetSource(92)
            For Each MyRow In MyTable.Rows
                ' Counts are indexed by sendkind (0 to 10); the stl12 rows all arrive as kind 8.
                mMessageCount(MyRow("sendkind")) += 1
                ' The tenth and later rows of a kind are counted but not listed.
                If mMessageCount(MyRow("sendkind")) < 10 Then
                    sMessage = sMessage & "(" & setDateFormat(MyRow("senddt")) & " " & setTimeFormat(MyRow("sendtime")) & ") "
                    sMessage = sMessage & Trim(MyRow("subject")) & sRtnMark
                End If
            Next
            If Len(sMessage) > 0 Then
                If mMessageCount(1) + mMessageCount(2) + mMessageCount(8) > 0 Then
                    If mMessageCount(8) > 0 Then
                        vMessage = vMessage & ", 公告(" & Format(mMessageCount(8), "#,##0") & " 件)"
                    End If
                    If mMessageCount(2) > 0 Then
                        vMessage = vMessage & ", 訊息(" & Format(mMessageCount(2), "#,##0") & " 件)"
                    End If
                    If mMessageCount(1) > 0 Then
                        vMessage = vMessage & ", 未處理郵件(" & Format(mMessageCount(1), "#,##0") & " 件)(最近一個月)"
                    End If
                    If Len(vMessage) > 0 Then
                        ' Mid(…,2) drops the leading comma that each part is added with.
                        sMessage = Trim(Mid(vMessage, 2)) & sRtnMark & sMessage
                    End If
                    gMessageReadCount = mMessageCount(1) + mMessageCount(2) + mMessageCount(8)
                End If
            End If
        End If
        readMessage = sMessage
    End Function
    ''' <summary>
    ''' Loads the last-read stamp from the log table once per session. With no log row, it seeds
    ''' 1000101/120000 and inserts a "msglog" row so the next session finds one.
    ''' </summary>
    Public Shared Sub readMessageLastDate()
        Dim KRow As DataRow
        Dim sQuerys As String
        If gMessageMk = 0 Then Return
        If gMessageReadDate > 0 Then Return
        sQuerys = "select * from " & sLogFile & " with (nolock) where userid='" & Replace(sorgUserid, "'", "''") & "'" & " and pgmid='msglog' order by indates desc, intimes desc"
        If tableOpenNoErr(1, 92, sQuerys, "") Then
            KRow = tableGetSource(92).Rows(0)
            gMessageReadDate = KRow("indates")
            gMessageReadTime = KRow("intimes")
        Else
            gMessageReadDate = 1000101
            gMessageReadTime = 120000
            insertLog("msglog", gMessageReadDate, gMessageReadTime, gMessageReadTime, "最後讀取訊息")
        End If
        gMessageReadCount = 0
    End Sub
    ''' <summary>
    ''' Builds gGrpList once. It starts as "0" so the SQL IN list is never empty. Groups with empty
    ''' content1 are open to everyone. Others join only when sD10Grpid is above 0 and the current
    ''' user is inside their std10 user range.
    ''' </summary>
    Public Shared Sub readMessageInit()
        Dim sQuerys As String
        Dim MyTable As DataTable
        Dim MyRow As DataRow
        If Len(gGrpList) = 0 Then
            gGrpList = "0"
            sQuerys = "select * from stl12 where msgkind=99  "
            If tableOpenNoErr(1, 92, sQuerys, "") Then
                MyTable = tableGetSource(92)
                For Each MyRow In MyTable.Rows

                    If Len(Trim(MyRow("content1"))) > 0 Then
                        If sD10Grpid > 0 Then
                            sQuerys = "select userid from std10 where 1=1 " & getSqlRange(11, " and userid", Trim(MyRow("content1")), "", "")
                            If tableOpenNoErr(1, 93, sQuerys, "") Then
                                '限定使用者範圍的群組, 目前使用者須在範圍內
                                If tableGetSource(93).Select("userid='" & Replace(sUserid, "'", "''") & "'").Length > 0 Then
                                    gGrpList = gGrpList & "," & Format(MyRow("grpid"), "0")
                                End If
                            End If
                        End If
                    Else
                        gGrpList = gGrpList & "," & Format(MyRow("grpid"), "0")
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns a label such as "訊息(3)", or empty. The database is queried again only after more
    ''' than 10 units of server time, and otherwise the cached count is reused.
    ''' </summary>
    Public Shared Function readMessageCnt() As String
        Dim sQuerys As String

        Dim mCount As Integer
        Dim MyTable As DataTable
        Dim MyRow As DataRow

        Dim sUserMail As String = common.sUserMail
        Dim sUserid As String = common.sUserid
        Dim cur As Integer = getServerDateTime()
        If gMessageMk = 0 Then Return ""
        readMessageInit()
        If gMessageTime + 10 < cur Then
            gMessageTime = cur
            readMessageLastDate()
            ' stn11 is probed once; success sets gMailMark to 1 and failure to -1, which disables
            ' both readers for the session.
            If gMailMark = 0 Then
                If tableOpenNoErr(1, 92, "select count(*) from stn11 where sendkind=0 and senddt=0 and sendtime=0", "") Then
                    gMailMark = 1
                Else
                    gMailMark = -1
                End If
            End If
            If gMailMark <= 0 Then Return ""
            If Len(sUserid) = 0 Then sUserid = "qzqzqzw999"
            If Len(sUserMail) = 0 Then sUserMail = sUserid
            Try
                sQuerys = "select count(*) from stn11 "
                sQuerys = sQuerys & " where (( sendkind in (1,2) and retdt=0 and recmail in ('" & Replace(sUserMail, "'", "''") & "','" & Replace(sUserid, "'", "''") & "')) "
                sQuerys = sQuerys & " or ( sendkind in (8) ))"
                ' The date and time are compared as separate columns here, but as a combined
                ' number in readMessage.
                sQuerys = sQuerys & " and ((senddt =" & Format(gMessageReadDate, "0") & " and sendtime>=" & Format(gMessageReadTime, "0") & ")"
                sQuerys = sQuerys & " or (senddt >" & Format(gMessageReadDate, "0") & "))"
                ' UNION ALL keeps both count rows even when they are equal, so summing the rows
                ' gives the total.
                sQuerys = sQuerys & " union all select count(*)  from stl12 where msgkind in (1) and grpid in (" & gGrpList & ")"
                sQuerys = sQuerys & " and msgdt*10000.0+msgtime>=" & Format(gMessageReadDate * 10000.0 + gMessageReadTime, "0")
                sQuerys = sQuerys & " and vlddt*10000.0+vldtime>" & Format(sDate * 10000.0 + Format(Now(), "HHmm"), "0")
                sQuerys = sQuerys & " order by 1 desc "
                gMessageReadCount = 0
                mCount = 0
                If tableOpenNoErr(1, 92, sQuerys, "") Then
                    MyTable = tableGetSource(92)
                    For Each MyRow In MyTable.Rows
                        mCount = mCount + Val(MyRow(0))
                    Next
                End If
                ' Because gMessageReadCount was zeroed just above, this beeps whenever the
                ' refreshed total is non-zero.
                If gMessageReadCount <> mCount Then
                    Beep() : Beep() : Beep()
                End If
                gMessageReadCount = mCount
            Catch ex As Exception
            End Try
        End If
        If gMessageReadCount > 0 Then
            readMessageCnt = "訊息(" & Format(gMessageReadCount, "0") & ")"
        Else
            readMessageCnt = ""
        End If
    End Function
    ''' <summary>
    ''' Ticks are 100 ns, so dividing by 10^7 gives seconds. 15,000,000 ticks since the last restart
    ''' show as "1.5000".
    ''' </summary>
    Public Shared Function timeCounter(ByVal lKind As Integer, ByVal lMessage As String) As String
        Select Case lKind
            Case 0, 1
                sTimeFrom = Now().Ticks
                sTimeCount = 0
                sTimeTrace = lMessage & ">" & Format(Now, "HH:mm:ss ") & Format(Now.Millisecond, "000")
            Case Else
                sTimeTrace = sTimeTrace & " : " & lMessage & ">" & Format(Now, "HH:mm:ss ") & Format(Now.Millisecond, "000") & " (" & Format((Now.Ticks - sTimeFrom) / 10000000, "###,##0.0000") & " )"
        End Select
        timeCounter = sTimeTrace
    End Function
    ''' <summary>
    ''' Replaces the group and sizes its arrays to lMax. Index 0 stays unused because setCmdList
    ''' increments cnt before storing.
    ''' </summary>
    Public Shared Sub setCmdInit(ByVal lGrp As Integer, ByVal lMax As Integer)
        cmdList(lGrp) = New cmdBoxListCls
        With cmdList(lGrp)
            .cnt = 0
            ReDim Preserve .cmdObj(lMax)
            ReDim Preserve .kind(lMax)
        End With
    End Sub
    Public Shared Sub setCmdList(ByVal lGrp As Integer, ByVal lObj As Button)
        setCmdList(lGrp, lObj, 1)
    End Sub
    ''' <summary>
    ''' In unit mode 2, matching captions are relabelled as each button is registered, and the
    ''' "取消複製" caption gets width 85.
    ''' </summary>
    Public Shared Sub setCmdList(ByVal lGrp As Integer, ByVal lObj As Button, ByVal lKind As Integer)
        cmdList(lGrp).cnt += 1
        cmdList(lGrp).cmdObj(cmdList(lGrp).cnt) = lObj
        cmdList(lGrp).kind(cmdList(lGrp).cnt) = lKind
        If sUnitMode = 2 Then
            Select Case lObj.Text
                Case "設值"
                    lObj.Text = "複製"
                Case "清空", "清值"
                    lObj.Text = "取消複製"
                    lObj.Width = 85
                Case "報表", "列印", "輸出"
                    lObj.Text = "匯出"
            End Select
        End If
    End Sub
    ''' <summary>
    ''' The integer becomes Boolean, so 0 hides and disables every registered button and any other
    ''' value shows and enables them.
    ''' </summary>
    Public Shared Sub setCmdList(ByVal lGrp As Integer, ByVal lEnable As Integer)
        Dim i As Integer
        With cmdList(lGrp)
            For i = 1 To .cnt
                .cmdObj(i).Enabled = lEnable
                .cmdObj(i).Visible = lEnable
            Next
        End With
    End Sub
    ''' <summary>
    ''' Delegates with a second argument of 0.
    ''' </summary>
    Public Shared Sub arrangeCmdList(ByVal lGrp As Integer)
        arrangeCmdList(lGrp, 0)
    End Sub
End Class
