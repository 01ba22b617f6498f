Option Compare Text
Partial Public Class common
    Public Shared curExecSql As String
    ''' <summary>
    ''' File deleted by sysPgmEnd when a name is set.
    ''' </summary>
    Public Shared gLiveFile As String
    Public Shared sComputerName As String
    Public Shared gPgmNm As String
    ''' <summary>
    ''' sysPgmEnd skips the logout only when this equals -1, because Not on an Integer is bitwise.
    ''' </summary>
    Public Shared gPgmErr As Integer
    ''' <summary>
    ''' One-shot date and time for the next insertProclog row; zero means the current date and
    ''' server time, and both are cleared after each row.
    ''' </summary>
    Public Shared gLogTrsDt As Integer
    Public Shared gLogTrsTime As Integer
    ''' <summary>
    ''' When positive, insertProclog records these as begin and end times, dated with gLogTrsDt.
    ''' </summary>
    Public Shared gLogBgnTime As Integer
    Public Shared gLogendTime As Integer
    Public Shared sAstOrg As Integer
    Public Shared gXmlMissHit As Integer
    Public Shared sIntFlag As String
    ''' <summary>
    ''' Hidden first by sysPgmEnd, before the slower cleanup steps run.
    ''' </summary>
    Public Shared firstForm As Object
    ''' <summary>
    ''' Set by setLogin so the login row is written once per process.
    ''' </summary>
    Public Shared sLogFirst As Integer
    Public Shared glogMsg As String
    ''' <summary>
    ''' Chooses one-character (True) or two-character (False) slices of the digit table in
    ''' getNumToChi style 3.
    ''' </summary>
    Public Shared sIs32B As Boolean = True
    ''' <summary>
    ''' Source of the last two digits of process-log sequence numbers; seeded from the clock on
    ''' first use.
    ''' </summary>
    Public Shared sLogCounter As Integer
    Public Shared gLogProcMk As Integer
    ''' <summary>
    ''' A positive value suppresses the login rows, their updates and writeLog output.
    ''' </summary>
    Public Shared snoLog As Integer
    ''' <summary>
    ''' Date and server time of the login row; setLogout matches the row by these values to close
    ''' it.
    ''' </summary>
    Public Shared sLoginDate As Integer
    Public Shared sLoginTime As Integer
    ''' <summary>
    ''' Spells a number with the table chosen by lType: styles 0, 1, 5 and 6 add positional units,
    ''' style 2 writes each digit in turn, style 3 maps each character of the text. A zero value
    ''' returns two full-width spaces. Table position d+1 holds digit d and position 11 the tens
    ''' unit.
    ''' </summary>
    Public Shared Function getNumToChi(ByRef lType As Integer, ByVal lNum As String) As String
        Dim i As Integer
        Dim tStr As String = ""
        Dim tNum As Integer
        Dim tN1 As Integer
        Dim tN2 As Integer
        Dim tLen As Integer
        Dim tTotalStr As String = ""
        If Val(lNum) = 0 Then
            getNumToChi = "　　"
            Exit Function
        End If
        Select Case lType
            Case 0, 1, 2
                tStr = "０一二三四五六七八九十"
            Case 3
                tStr = "０１２３４５６７８９－"
            Case 5, 6
                tStr = "零壹貳參肆伍陸柒捌玖拾"
        End Select
        Select Case lType
            ' Digits are taken from the lowest up; each pass adds the unit belonging to the next
            ' digit by i Mod 4 (tens, hundreds, thousands), with the larger markers on passes 4 to
            ' 7 and 8 to 11. E.g. 25: pass 1 gives "五" then "十五", pass 2 adds "二" for "二十五".
            Case 0, 1, 2, 5, 6
                tNum = Val(lNum)
                tLen = Len(Format(tNum, ""))
                For i = 1 To tLen
                    tN1 = tNum Mod 10 '個位數
                    tN2 = Int((tNum Mod 100) / 10) '十位數
                    tNum = Int(tNum / 10)
                    Select Case lType
                        Case 0, 1, 5, 6
                            If tN1 <> 0 Then
                                tTotalStr = Mid(tStr, tN1 + 1, 1) & tTotalStr
                            End If
                            If tNum > 0 Then
                                ' When the next digit is zero its unit is skipped and one zero
                                ' character goes in front; e.g. 105 builds "五", "零五", "百零五", then
                                ' "一百零五".
                                If tN2 = 0 Then
                                    If Len(Trim(tTotalStr)) > 0 Then
                                        If Mid(tTotalStr, 1, 1) <> "零" Then tTotalStr = "零" & tTotalStr
                                    End If
                                    Continue For
                                End If
                                Select Case i
                                    Case 4 To 7
                                        If InStr(tTotalStr, "萬") = 0 Then
                                            tTotalStr = "萬" & tTotalStr
                                        End If
                                    Case 8 To 11
                                        If InStr(tTotalStr, "億") = 0 Then
                                            tTotalStr = "億" & tTotalStr
                                        End If
                                End Select
                                Select Case i Mod 4
                                    Case 1
                                        tTotalStr = Mid(tStr, 11, 1) & tTotalStr
                                        ' Two-digit numbers starting with 1 drop the leading one:
                                        ' 15 gives "十五", since i is pushed past the last pass.
                                        If tLen = 2 Then
                                            If tN2 = 1 Then i = i + 1 : Continue For
                                        End If
                                    Case 2
                                        tTotalStr = "百" & tTotalStr
                                    Case 3
                                        tTotalStr = "千" & tTotalStr
                                End Select
                            End If
                        Case 2
                            tTotalStr = Mid(tStr, tN1 + 1, 1) & tTotalStr
                    End Select
                Next i
                ' A value that rounds to zero as an Integer, such as "0.3", produces nothing in
                ' the loop and gets the table's zero character.
                If Len(tTotalStr) = 0 And tNum = 0 Then
                    tTotalStr = Mid(tStr, 1, 1)
                End If
            ' Each digit is replaced by its table entry and "-" by a full-width dash; every other
            ' character, such as ".", is dropped.
            Case 3
                tTotalStr = ""
                tLen = Len(lNum)
                For i = 1 To tLen
                    Select Case Mid(lNum, i, 1)
                        Case "0" To "9"
                            If sIs32B Then
                                tTotalStr = tTotalStr &
                            Mid(tStr, Val(Mid(lNum, i, 1)) + 1, 1)
                            Else
                                tTotalStr = tTotalStr & Mid(tStr, _
                                                            Val(Mid(lNum, i, 1)) * 2 + 1, 2)
                            End If

                        Case "-"
                            tTotalStr = tTotalStr & "－"
                    End Select
                Next i
        End Select
        getNumToChi = tTotalStr
    End Function
    Public Shared Function getNumTransChi(ByRef lType As Integer, ByRef lNum As String) As String
        getNumTransChi = getNumToChi(lType, lNum)
    End Function
    ''' <summary>
    ''' The numeric overloads format the value as a whole number with "0" before spelling it.
    ''' </summary>
    Public Shared Function getNumTransChi(ByRef lType As Integer, ByRef lNum As Integer) As String
        getNumTransChi = getNumToChi(lType, Format(lNum, "0"))
    End Function
    Public Shared Function getNumTransChi(ByRef lType As Integer, ByRef lNum As Double) As String
        getNumTransChi = getNumToChi(lType, Format(lNum, "0"))
    End Function
    ''' <summary>
    ''' Appends characters from last to first; empty input gives an empty string.
    ''' </summary>
    Public Shared Function getReverseString(ByRef lSou As String) As String
        Dim i As Integer
        Dim rStr As String = ""
        For i = Len(lSou) To 1 Step -1
            rStr = rStr & Mid(lSou, i, 1)
        Next i
        getReverseString = rStr
    End Function
    ''' <summary>
    ''' Shuts down in order: hides the first form, removes the live file, writes the logout, commits
    ''' pending SQL, closes the process-log row or logs performance summaries, writes the finish
    ''' file, deletes temporary files and tables, closes all databases and ends through processEnd.
    ''' Errors are ignored, so every step runs even if an earlier one fails.
    ''' </summary>
    Public Shared Sub sysPgmEnd()
        On Error Resume Next
        If Not IsNothing(firstForm) Then
            firstForm.Hide()
        End If
        sIntFlag = "Y"
        comDB.SPgmEndMark = 0
        If Len(gLiveFile) > 0 Then
            Kill(gLiveFile)
        End If
        ' Not on an Integer is bitwise, so the logout runs unless sGetUser or gPgmErr equals -1;
        ' e.g. gPgmErr 1 still logs out.
        If Not sGetUser Then
            If Not gPgmErr Then
                setLogout() '1060926
            End If
        End If
        comDB.executeSqlCommit()
        Dim tMsg As String = ""
        ' The remaining cleanup runs with a 30-second database timeout from 07:00 through 21:59
        ' and 1800 seconds otherwise.
        Select Case Now.Hour
            Case 7 To 21
                comDB.DBTimeOut = 30
            Case Else
                comDB.DBTimeOut = 1800
        End Select
        ' With a "logseq" item the process-log row is closed with kind 5 and glogMsg; otherwise
        ' counts of near-limit XML sessions and a summary of queries over 360 seconds go to the
        ' log.
        If Val(getCmdAssign("logseq")) > 0 Then
            updateProclog(5, CLng(Val(getCmdAssign("logseq"))), glogMsg)
        Else
            If gXmlMissHit > 0 Then
                writeLog("XML處理接近最大Session之次數 ( " &
                         Format(gXmlMissHit, "") & " / " &
                         Format(gXmlMaxSession, "") & " )")
            End If

            If comDB.gQBigTime > 360 Then
                tMsg &= "反應效率:超過360秒總時間(秒):" &
                Format(comDB.gQMaxTime, "#,##0.0000") & _
                "處理次數:" & Format(comDB.gQMaxCount, "#,##0")
                ' Average time is total time over count, and the rate is total characters over
                ' total time.
                tMsg &= "   平均時間(秒):" & _
                Format(comDB.gQMaxTime / comDB.gQMaxCount, "#,##0.0000")
                tMsg &= "   平均傳輸速率(字元/秒):" & _
                Format(comDB.gQMaxLen / comDB.gQMaxTime, "#,##0")
                tMsg &= "   最大時間(秒):" & _
                Format(comDB.gQBigTime, "#,##0.0000")
                tMsg &= "   最大資料量:" & _
                Format(comDB.gQBigLen, "#,##0")
                tMsg &= "   最大時間:" & _
                Format(comDB.gQBigNow, "000000")
                tMsg &= "   SQL=" & "[" & comDB.gQBigSql & "]"
                writeLog(tMsg)
            End If

        End If
        ' "LOGFIL" takes precedence over "FSHFILE" as the file name; it receives the start text
        ' from sysInit, the completion time and the parameters passed through hideParm.
        If Len(getCmdAssign("FSHFILE")) > 0 OrElse
            Len(getCmdAssign("LOGFIL")) > 0 Then
            Dim tFshFile As String = getCmdAssign("FSHFILE")
            If Len(getCmdAssign("LOGFIL")) > 0 Then tFshFile = getCmdAssign("LOGFIL")
            comIO.writeFileText(tFshFile, _
                   gFshLogText & " 完成時間:" & _
                   Format(Now, "") & " 參數:" & _
                  hideParm(sCommand))
        End If
        '清空緩衝區

        If Len(gTmpFile) > 0 Then
            Dim tDD As Integer
            Dim tI As Integer
            tDD = sDate Mod 100
            ' Files whose names start with gTmpFile and end in xml, dat or tmp are deleted.
            If Len(Dir(gTmpFile & "*." & "xml")) > 0 Then
                Kill(gTmpFile & "*." & "xml")
            End If
            If Len(Dir(gTmpFile & "*." & "dat")) > 0 Then
                Kill(gTmpFile & "*." & "dat")
            End If
            If Len(Dir(gTmpFile & "*." & "tmp")) > 0 Then
                Kill(gTmpFile & "*." & "tmp")
            End If
            ' Work-path files named "~tmp" plus a two-digit day are cleaned for 2 to 10 days back,
            ' wrapping through 31; e.g. on day 3, tI 5 gives "~tmp29". Two days back only xml, dat
            ' and tmp go; older days lose every matching file.
            For tI = 2 To 10
                Dim tD1 As Integer
                Dim tStr As String
                tD1 = tDD - tI
                If tD1 <= 0 Then
                    tD1 = tD1 + 31
                End If
                tStr = getWorkPath() & "~tmp" &
                Format(tD1, "00")
                If Len(Dir(tStr & "*.*")) > 0 Then
                    If tI > 2 Then
                        Kill(tStr & "*.*")
                        Continue For
                    End If
                    If Len(Dir(tStr & "*." & "xml")) > 0 Then
                        Kill(tStr & "*." & "xml")
                    End If
                    If Len(Dir(tStr & "*." & "dat")) > 0 Then
                        Kill(tStr & "*." & "dat")
                    End If
                    If Len(Dir(tStr & "*." & "tmp")) > 0 Then
                        Kill(tStr & "*." & "tmp")
                    End If
                End If
            Next
        End If
        ' Temporary tables with both prefixes are cleared on connections 1 and 2 before the
        ' databases close; processEnd comes last.
        comDB.clearTempTable(1, comDB.gTmpPre)
        comDB.clearTempTable(1, comDB.gTmpPre2)
        comDB.clearTempTable(2, comDB.gTmpPre)
        comDB.clearTempTable(2, comDB.gTmpPre2)
        comDB.dataBaseClear()
        comDB.clearTempTableProc()
        comDB.closeAllDataBase()
        processEnd()

    End Sub
    ''' <summary>
    ''' Deletes work-path files matching lDir whose file time, divided by 1,000,000 and reduced by
    ''' 19110000 when above it, is positive and below lDate. Any error skips to the next statement.
    ''' </summary>
    Public Shared Sub killFileProc(ByVal lDir As String, ByVal lDate As Double)
        Dim tFile As String
        Dim timestamp As Double
        On Error GoTo L0
        tFile = Dir(getWorkPath() & lDir)
        Do Until Len(tFile) = 0
            timestamp = comIO.getFileTime(getWorkPath() & tFile) / 1000000
            If timestamp > 19110000 Then
                timestamp = timestamp - 19110000
            End If
            If timestamp > 0 Then
                If timestamp < lDate Then
                    If System.IO.File.Exists(getWorkPath() & tFile) Then
                        Kill(getWorkPath() & tFile)
                    End If
                End If
            End If
            tFile = Dir()
        Loop
        Exit Sub
L0:
        Resume Next
    End Sub
    ''' <summary>
    ''' Starts from full rights: when the execute slot of the current level is zero, all five slots
    ''' become 1; "AREX", "ARIN", "ARUP", "ARDP" and "ARDE" then override sASTExe, sASTIns, sASTUpd,
    ''' sASTDsp and sASTDel one by one, and "AORG" goes into sAstOrg.
    ''' </summary>
    Public Shared Sub sysRightChk()
        '測試用
        sAstOrg = 0
        If sASTExe(sPgmLvl) = 0 OrElse
        IsNothing(sASTExe(sPgmLvl)) Then
            sASTExe(sPgmLvl) = 1
            sASTDsp(sPgmLvl) = 1
            sASTIns(sPgmLvl) = 1
            sASTUpd(sPgmLvl) = 1
            sASTDel(sPgmLvl) = 1
        End If
        If Len(getCmdAssign("AREX")) > 0 Then
            sASTExe(sPgmLvl) = getCmdAssignInt("AREX")
        End If
        If Len(getCmdAssign("ARIN")) > 0 Then
            sASTIns(sPgmLvl) = getCmdAssignInt("ARIN")
        End If
        If Len(getCmdAssign("ARUP")) > 0 Then
            sASTUpd(sPgmLvl) = getCmdAssignInt("ARUP")
        End If
        If Len(getCmdAssign("ARDP")) > 0 Then
            sASTDsp(sPgmLvl) = getCmdAssignInt("ARDP")
        End If
        If Len(getCmdAssign("ARDE")) > 0 Then
            sASTDel(sPgmLvl) = getCmdAssignInt("ARDE")
        End If
        sAstOrg = getCmdAssignInt("AORG")
    End Sub
    ''' <summary>
    ''' Writes the single login row of the process: a version text from the DB mode and the two .ver
    ''' files beside the executable, followed in parentheses by the command line without connection,
    ''' uid and pgmnm items unless "optplus" is set, capped at 200 characters. The server time and
    ''' sDate it records are what setLogout later matches.
    ''' </summary>
    Public Shared Sub setLogin()
        Dim tPrgmVer As String = ""
        Dim i As Integer
        Dim tStr As String

        tStr = sCommand
        '1050919
        On Error GoTo L0
        If sLogFirst > 0 OrElse
            snoLog > 0 Then Exit Sub
        sLogFirst = 1
        tPrgmVer = "DB:" & Format(comDB.DBSet(1).mode, "")
        tPrgmVer = tPrgmVer & ":" & comIO.readFileText(Application.ExecutablePath & ".ver")
        '1060106
        tPrgmVer = tPrgmVer & ":" & comIO.readFileText(Mid(Application.ExecutablePath, 1, InStrRev(Application.ExecutablePath, "\")) _
        & "garvavanCom.exe" & ".ver")
        '1060724
        tStr = getReplace(tStr, " dbcon='" & getCmdAssign("dbcon") & "'", "")
        ' Each pattern includes its leading space, which the space sysInit puts before sCommand
        ' supplies even for the first item; dbcon2 to dbcon5 are removed the same way below.
        tStr = getReplace(tStr, " dbmode=" & getCmdAssign("dbmode"), "")
        tStr = getReplace(tStr, " uid=" & getCmdAssign("uid"), "")
        '#2103312
        tStr = getReplace(tStr, " pgmnm='" & getCmdAssign("pgmnm") & "'", "")

        For i = 2 To 5
            tStr = getReplace(tStr, " dbcon" & Format(i, "") & "='" & getCmdAssign("dbcon" & Format(i, "")) & "'", "")
        Next i
        tStr = getReplace(tStr, "de=1", "")
        ' Repeated replacements shrink runs of spaces left by the removals, and quotes are dropped
        ' last.
        tStr = getReplace(tStr, "   ", " ")

        tStr = getReplace(tStr, "  ", " ")
        tStr = getReplace(tStr, "  ", " ")
        tStr = Trim(getReplace(tStr, "'", ""))
        If Val(getCmdAssign("optplus")) = 0 AndAlso
            Len(tStr) > 0 Then
            tPrgmVer = tPrgmVer & " (" & tStr & ")"
        End If
        tPrgmVer = Mid(tPrgmVer, 1, 200)
        sLoginTime = comDB.getServerDateTime()
        sLoginDate = sDate
        ' 1070102 
        insertLog(gPgmId, sLoginDate, sLoginTime, 0, tPrgmVer)
        Exit Sub
L0:
        Resume Next
    End Sub
    ''' <summary>
    ''' Records a login row for sUserid; when sLogOutMk is set and the program id contains "login",
    ''' the user's open rows for today (outtimes 0) are first closed with the current HHmmss.
    ''' curExecSql is saved and restored around the writes.
    ''' </summary>
    Public Shared Sub insertLog(ByRef lPgmid As String, ByVal lIndates As Integer,
                            ByVal lInTimes As Integer, ByVal lOutTimes As Integer,
                            ByVal lPgmVer As String)
        Dim tStr As String
        Dim tOrgSql As String
        If snoLog > 0 Then Exit Sub
        tOrgSql = curExecSql & ""
        If sLogOutMk > 0 AndAlso
            InStr(1, lPgmid, "login", CompareMethod.Text) > 0 Then
            tStr = "update " & sLogFile & " set outtimes=" &
                Format(Now, "HHmmss")
            tStr = tStr & " where indates=" & Format(sDate, "0") &
            " and intimes>0 and outtimes=0 "
            tStr = tStr & " and userid=N'" & Replace(sUserid, "'", "''") & "' "
            comDB.executeSqlNoMsg(1, tStr)
        End If
        ' Nine columns, nine values: locip gets sComputerIP, locname the computer name with the
        ' program name in "nm={...}", and user_agent sorgUserid. Single quotes are doubled in
        ' every text value.
        tStr = "insert into " & sLogFile & " (userid,pgmid,indates,intimes,outtimes " & _
        ",pgmver,locip,locname,user_agent"
        tStr = tStr & ") values ("
        tStr = tStr & " '" & Replace(sUserid, "'", "''") & "' "
        tStr = tStr & ",'" & Replace(lPgmid, "'", "''") & "' "
        tStr = tStr & "," & _
        Format(lIndates, "0")
        tStr = tStr & "," & _
        Format(lInTimes, "0")
        tStr = tStr & "," & _
        Format(lOutTimes, "0")
        tStr = tStr & ",'" & Replace(lPgmVer, "'", "''") & "'"
        tStr = tStr & ",N'" & Replace(sComputerIP, "'", "''") & " '"
        tStr = tStr & ",N'" & Replace(sComputerName, "'", "''") & " " & "nm={" & Replace(gPgmNm, "'", "''") & "}'"
        tStr = tStr & ",'" & Replace(sorgUserid, "'", "''") & "'"
        tStr = tStr & ") "
        comDB.executeSqlNoMsg(1, tStr)
        curExecSql = tOrgSql & ""
    End Sub
    ''' <summary>
    ''' Closes the row setLogin wrote by matching sLoginDate and sLoginTime, then repeats the
    ''' same-day close for login programs that insertLog performs.
    ''' </summary>
    Public Shared Sub setLogout()
        '如果每筆開啟數,關閉資料庫-就不需記錄..
        If snoLog > 0 Then Exit Sub
        updateLog(1, gPgmId, sLoginDate, sLoginTime, comDB.getServerDateTime())
        If sLogOutMk > 0 AndAlso
            InStr(1, gPgmId, "login", CompareMethod.Text) > 0 Then
            Dim tStr As String = "update " & sLogFile & " set outtimes=" &
                    Format(Now, "HHmmss")
            tStr = tStr & " where indates=" & Format(sDate, "0") &
            " and intimes>0 and outtimes=0 "
            tStr = tStr & " and userid=N'" & Replace(sUserid, "'", "''") & "' "
            comDB.executeSqlNoMsg(1, tStr)
        End If

    End Sub
    ''' <summary>
    ''' lKind 2 also rewrites indates and intimes and matches every row of the user and program;
    ''' other kinds set only outtimes on the row with the given in-date and in-time.
    ''' </summary>
    Public Shared Sub updateLog(ByVal lKind As Integer, ByVal lPgmid As String,
            ByVal lIndates As Integer, ByVal lInTimes As Integer, ByVal lOutTimes As Integer)
        Dim tStr As String
        If snoLog > 0 Then Exit Sub
        tStr = "update " & sLogFile &
            " set outtimes = " & Format(lOutTimes, "0")
        If lKind = 2 Then
            tStr = tStr & ",indates=" & Format(lIndates, "0") & _
            ",intimes=" & Format(lInTimes, "0")
        End If
        tStr = tStr & " where  userid='" & Replace(sUserid, "'", "''") & "' "
        tStr = tStr & " and pgmid='" & Replace(lPgmid, "'", "''") & "' "
        If lKind <> 2 Then
            tStr = tStr & " and indates = " & Format(lIndates, "0")
            tStr = tStr & " and intimes = " & Format(lInTimes, "0")
        End If
        comDB.executeSqlNoMsg(1, tStr)
    End Sub
    ''' <summary>
    ''' The overloads fill defaults in turn: kinds 1, an empty message, then sorgUserid as the user.
    ''' </summary>
    Public Shared Function insertProclog(lPgmId As String,
                                            lFunid As String,
                                            lYM As Integer,
                                            lParm As String) As Long
        Return insertProclog(lPgmId, lFunid, lYM, 1, lParm)


    End Function
    Public Shared Function insertProclog(lPgmId As String,
                                         lFunid As String,
                                         lYM As Integer,
                                         lKinds As Integer,
                                         lParm As String) As Long
        Return insertProclog(lPgmId, lFunid, lYM, lKinds, lParm, "")
    End Function
    Public Shared Function insertProclog(lPgmId As String,
                                     lFunid As String,
                                     lYM As Integer,
                                     lKinds As Integer,
                                     lParm As String,
                                     lMsg As String) As Long
        Return insertProclog(lPgmId, lFunid, lYM, lKinds, lParm, lMsg, sorgUserid)
    End Function
    ''' <summary>
    ''' Adds a process-log row to stl26 and returns its sequence number, -1 when a matching
    ''' unfinished row for today exists and kinds is 1 to 39, or 0 when the insert fails. Errors
    ''' show a message box and continue.
    ''' </summary>
    Public Shared Function insertProclog(lPgmId As String,
                                     lFunid As String,
                                     lYM As Integer,
                                     lKinds As Integer,
                                     lParm As String,
                                     lMsg As String,
                                     lUid As String) As Long
        On Error GoTo L0
        Dim tSql As String
        Dim tTime As Integer
        Dim tCodParm As String
        Dim tIdx As Integer
        Dim tTable As DataTable
        Dim tRow As DataRow
        tTime = comDB.getServerDateTime()
        Dim tUpdSql As String = ""
        Dim tSqlTran As String = ""
        Dim tSeq As Long
        tSqlTran = sCommand & " " & lParm
        tCodParm = ""

        ' The counter starts at the clock ticks mod 30 and grows by one per row.
        If sLogCounter = 0 Then
            sLogCounter = (Now.Ticks Mod 30)
        End If

        ' CODTYP1 to CODTYP5 items with a positive value in the command line plus lParm are
        ' appended, with their CODMK items, to the stored parameters.
        For tIdx = 1 To 5
            If Val(getCmdItem("CODTYP" & Format(tIdx, ""), tSqlTran)) > 0 Then
                tCodParm = tCodParm & " " & "CODTYP" & Format(tIdx, "") & "=" & getCmdItem("CODTYP" & Format(tIdx, ""), tSqlTran)
                tCodParm = tCodParm & " " & "CODMK" & Format(tIdx, "") & "=" & getCmdItem("CODMK" & Format(tIdx, ""), tSqlTran)
            End If
        Next tIdx
        ' Single quotes become double quotes so lParm can sit inside the LIKE literal below.
        lParm = getReplace(lParm, "'", Chr(34))

        ' The duplicate check looks for rows with procmk 0 or 1, the same program, function, ym
        ' and kinds, parameters containing lParm and today's trsdt.
        tSql = "select * from stl26 with(nolock) where procmk<=" & "1" & " and pgmid='" & Replace(lPgmId, "'", "''") & "'"
        tSql = tSql & " and funid='" & Replace(lFunid, "'", "''") & "' and ym=" & Format(lYM, "0") &
        " and kinds=" & Format(lKinds, "0")
        tSql = tSql & " and procparm like '%" & Trim(lParm) & "%' "
        tSql = tSql & " and trsdt=" & setFormat(sDate, "0")
        '1070626 
        If comDB.tableOpen(1, 69, tSql, "stl26") <> 0 Then '1070425
            Select Case lKinds
                Case 1 To 39
                    Return -1
            End Select
        End If
        tTable = comDB.tableGetSource(69)
        sLogCounter += 1
        ' Ticks are 100-nanosecond units, so this counts tenths of a second, kept below 10^12 and
        ' shifted two digits for the counter; e.g. counter 42 ends the number in 42, and a counter
        ' above 99 carries into the time part.
        tSeq = (Int(Now.Ticks / 1000000) Mod 1000000000000.0) * 100 + sLogCounter
        If gLogTrsDt = 0 Then gLogTrsDt = sDate
        If gLogTrsTime = 0 Then gLogTrsTime = tTime
        tRow = tTable.NewRow

        tRow("seq1") = tSeq
        tRow("procmk") = gLogProcMk
        tRow("sendmk") = 0
        tRow("userid") = lUid
        tRow("pgmid") = lPgmId
        tRow("procmsg") = lMsg
        tRow("trsdt") = gLogTrsDt
        tRow("trstime") = Format(gLogTrsTime, "0")
        tRow("funid") = lFunid
        tRow("ym") = lYM
        tRow("kinds") = lKinds
        tRow("begindt") = 0
        tRow("begintime") = 0
        tRow("enddt") = 0
        tRow("endtime") = 0
        If gLogBgnTime > 0 Then
            tRow("begindt") = gLogTrsDt
            tRow("begintime") = gLogBgnTime
        End If
        If gLogendTime > 0 Then
            tRow("enddt") = gLogTrsDt
            tRow("endtime") = gLogendTime
        End If
        tRow("procparm") = lParm & tCodParm
        tRow("transdate") = sDate
        tRow("transtime") = Format(tTime, "0")
        ' tUpdSql is empty here, so the row is inserted, and a failed insert returns 0.
        If Len(tUpdSql) = 0 Then
            If Not comDB.tableInsert(69, tRow) Then
                tSeq = 0
            End If
        Else
            comDB.tableUpdate(69, tRow, tUpdSql)
        End If
        '1061120
        gLogTrsDt = 0
        ' The one-shot date and time are cleared so the next row uses current values again.
        gLogTrsTime = 0

        Return tSeq
L0:
        MsgBox(Err.Description)
        Resume Next
    End Function
    ''' <summary>
    ''' Updates a process-log row by seq1: kind 1 stamps begin date and time, kinds 2 and 5 stamp
    ''' end date and time, and a non-empty message replaces procmsg. sysInit uses kind 1 and
    ''' sysPgmEnd kind 5.
    ''' </summary>
    Public Shared Sub updateProclog(ByVal lKind As Integer, ByVal lSeq1 As Long, lMsg As String)
        Dim tSql As String
        Dim tTime As Integer
        tTime = comDB.getServerDateTime()
        tSql = "update stl26 set procmk=" & Format(lKind, "0")
        Select Case lKind
            Case 1
                tSql = tSql & ",begindt=" & Format(sDate, "0")
                tSql = tSql & ",begintime=" & Format(tTime, "0")
            Case 2, 5
                tSql = tSql & ",enddt=" & Format(sDate, "0")
                tSql = tSql & ",endtime=" & Format(tTime, "0")
        End Select

        If Len(lMsg) > 0 Then
            tSql = tSql & ",procmsg=N'" & getReplace(lMsg, "'", "''") & "'"
        End If
        tSql = tSql & " where seq1=" & Format(lSeq1, "0")
        comDB.executeSql(tSql)
    End Sub
    ''' <summary>
    ''' Builds blank text lNum half-width columns wide, counting a full-width space as two; e.g. 5
    ''' gives one normal space then two full-width spaces, and 0 or less gives "".
    ''' </summary>
    Public Shared Function getSpace(ByVal lNum As Integer) As String
        Dim tStr As String
        Dim i As Integer
        tStr = ""
        If lNum <= 0 Then
            getSpace = ""
            Exit Function
        End If
        For i = 2 To lNum Step 2
            tStr = tStr & "　"
        Next i
        If lNum Mod 2 = 1 Then
            tStr = " " & tStr
        End If
        getSpace = tStr
    End Function
    ''' <summary>
    ''' The first call per process (comDB.gLogNum 0) writes a header with computer name, IP,
    ''' program, product version and the masked parameters before the text.
    ''' </summary>
    Public Shared Sub writeLog(ByVal lText As String)
        If Len(lText) = 0 OrElse snoLog > 0 Then Exit Sub
        If comDB.gLogNum = 0 Then
            Dim tStr As String = "電腦名稱:" & sComputerName &
                " " & sComputerIP & " " & gPgmId & _
                ":" & Application.ProductName &
                " 版本:" & Format(Application.ProductVersion, "")
            If Len(Trim(sCommand)) > 0 Then
                tStr &= "傳遞參數 : " & hideParm(sCommand)
            End If
            writeLogItem(tStr)
            comDB.gLogNum = 1
        End If
        writeLogItem(lText)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Writes a SQL record tagged by volume and duration: 1000 to 10000 rows and more than 10000
    ''' get different tags, as do 60 to 300 seconds and 300 or more; exactly 300 takes the first
    ''' time tag since Select Case uses the first match. Space runs in the SQL are shrunk, and the
    ''' program is written as "pgm#fun" when a function id is given.
    ''' </summary>
    Public Shared Sub writeSqlLog(lPgmId As String,
                                  lUserid As String,
                                  lFunid As String,
                                  lDataCnt As Long,
                                  lTime As Double,
                                  lSql As String)
        Dim tText As New System.Text.StringBuilder
        Dim tPgm As String = lPgmId
        If Len(lFunid) > 0 Then
            tPgm = tPgm & "#" & lFunid
        End If
        tText.Append(" 功能=").Append(lFunid)
        tText.Append(" 筆數=").Append(lDataCnt)
        tText.Append(" 時間=").Append(Format(lTime, "0.0#"))
        Select Case lDataCnt
            Case 1000 To 10000
                tText.Append(" 大量千筆 ")
            Case Is > 10000
                tText.Append(" 大量萬筆 ")
        End Select
        Select Case lTime
            Case 60 To 300
                tText.Append(" 超時分 ")
            Case Is >= 300
                tText.Append(" 超時5分 ")
        End Select

        lSql = getReplace(lSql, "     ", " ")
        lSql = getReplace(lSql, "   ", " ")
        lSql = getReplace(lSql, "  ", " ")
        tText.Append(" 指令=[").Append(lSql).Append("] ")

        writeLogItem(1, tText.ToString, lUserid, tPgm)

    End Sub
    ''' <summary>
    ''' Shorter overloads fill connection 1, sorgUserid and gPgmId; the three-text overload takes
    ''' the program before the user and swaps them when forwarding.
    ''' </summary>
    Public Shared Sub writeLogItem(ByVal lText As String)
        writeLogItem(1, lText, sorgUserid, gPgmId)
    End Sub
    Public Shared Sub writeLogItem(ByVal lText As String, lPgmId As String, lUserid As String)
        writeLogItem(1, lText, lUserid, lPgmId)
    End Sub
    ''' <summary>
    ''' Forwards to the connection-index overload below with connection 1.
    ''' </summary>
    Public Shared Sub writeLogItem(ByVal lText As String, lPgmId As String)
        '1070726
        writeLogItem(1, lText, lPgmId)
    End Sub
    Public Shared Sub writeLogItem(ByVal lDBIdx As Integer,
                            ByVal lText As String, lPgmId As String)
        writeLogItem(lDBIdx, lText, sorgUserid, lPgmId)
    End Sub

End Class
