Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

Partial Public Class comDB
    ''' <summary>
    ''' Counts deadlock retries across all calls of executeCommand.
    ''' </summary>
    Public Shared gLockCnt As Integer
    ''' <summary>
    ''' Mode 3 commands longer than this many characters are sent in pieces of this size.
    ''' </summary>
    Public Shared sXmlBuf As Integer = 30000
    Public Shared gWebTemp As String = "temp"
    '-----------------------------
    '----- table.set ------------------------------------------
    Public Shared Function tableDelete(ByVal lDsIdx As Integer, ByVal lKey As String) As Integer
        ' An empty key returns -1 without running, so an empty condition never deletes every row.
        If Len(lKey) > 0 Then
            tableDelete = executeSql(TblSet(lDsIdx).dbidx, "delete from " & TblSet(lDsIdx).orgtbl & " where " & lKey)
        Else
            tableDelete = -1
        End If
    End Function
    '-----------------------------------------------------------------
    Public Shared Function executeMultiSql(ByVal ldb As Integer, ByVal lsouSql As String) As Integer
        Dim ix As Integer
        Dim liSemi As Integer
        Dim lsStmt As String
        Dim lsBare As String
        Dim liRunCnt As Integer
        Dim lSql As String
        Dim liSvShowMsg As Integer

        ' Splits on every ";", so no statement may contain ";" inside a literal. Blank pieces are
        ' skipped, and the results are summed, with -1 added on an error. For example, "a;b"
        ' becomes "a;b;", runs a and b, and the empty tail ends the loop. Messages are silenced
        ' (sshowMsg = 1) for the duration and then restored.
        liSvShowMsg = sshowMsg
        sshowMsg = 1
        '----------------------------
        ix = 1
        liRunCnt = 0
        lSql = lsouSql & ";"
        Do
            liSemi = InStr(ix, lSql, ";", vbTextCompare)
            If liSemi > 0 Then
                lsStmt = Trim(Mid(lSql, ix, liSemi - ix))
            Else
                lsStmt = Trim(Mid(lSql, ix))
            End If
            lsBare = getReplace(lsStmt, vbLf, "")
            lsBare = Trim(getReplace(lsBare, vbCr, ""))
            If Len(lsBare) > 0 Then
                liRunCnt = liRunCnt + executeSql(ldb, lsStmt)
            End If
            If liSemi <= 0 Then Exit Do
            ix = liSemi + 1
        Loop
        sshowMsg = liSvShowMsg
        executeMultiSql = liRunCnt
    End Function
    Public Shared Function executeSqlNoMsg(ByVal ldb As Integer, ByVal lSql As String) As Integer
        Dim iRc As Integer
        Dim liSvShowMsg As Integer

        ' Saves sshowMsg, forces it to 1 for one executeSql call, then restores it.
        liSvShowMsg = sshowMsg
        sshowMsg = 1
        '----------------------------
        iRc = executeSql(ldb, lSql)
        sshowMsg = liSvShowMsg
        executeSqlNoMsg = iRc
    End Function
    Public Shared Function executeSql(ByVal ldb As Integer, ByVal lSql As String) As Integer
        Dim iRc As Integer

        ' Empty SQL returns 0 without touching the connection. A mode outside 0-3 also returns 0.
        If Len(lSql) = 0 Then Return 0
        iRc = 0
        ErrStr = ""
        Call dataBaseOpen(ldb)
        lSql = getPreChangeSql(lSql)

        Try
            ' executeSqlCommit runs before each statement.
            executeSqlCommit()
            curExecSql = lSql & ""
            Select Case DBSet(ldb).mode
                Case 0, 1, 2
                    Return executeCommand(ldb, getSqlCommand(ldb, lSql))
                Case 3
                    Return executeCommand(ldb, lSql)
            End Select
        Catch ex As Exception
            ' Failures are written to a random .log file unless the SQL contains "drop ".
            If InStr(1, lSql, "drop ", vbTextCompare) = 0 Then
                Call writeFileText(getRandom(7) & ".log", lSql & sRtnMark & ex.ToString())
                ErrStr = ex.ToString & ":" & lSql
            End If
            iRc = -1
        End Try
        executeSql = iRc
    End Function
    Public Shared Function executeSqlInto(ByVal lDB As Integer, ByVal lOrgSql As String) As Integer
        Dim ix As Integer
        Dim liSelect2 As Integer
        Dim lInto As Integer
        Dim lSelect As Integer
        Dim lsTable As String
        Dim lSql As String
        Dim loTable As DataTable
        Dim liType As Integer
        Dim lsTmp As String
        Dim lsChar As String

        ' Turns "select ... into tmp|temp|wrk<name>" into: run the getTop(lSql, -1) form, truncate
        ' the table, re-type every column as nullable, then "insert into <name> select ...". Any
        ' runtime error falls back to plain executeSql.
        lsTmp = lOrgSql
        On Error GoTo L00
        lsTmp = getReplace(lsTmp, ",index=pkey", "")
        lsTmp = getReplace(lsTmp, vbCrLf, " ")
        lsTmp = getReplace(lsTmp, vbCr, " ")
        lsTmp = getReplace(lsTmp, vbLf, " ")
        ' Collapses "into" followed by extra spaces, with up to 10 passes, so that " into tmp" can
        ' be found below.
        For ix = 1 To 10
            If InStr(1, lsTmp, "into  ", vbTextCompare) = 0 Then Exit For
            lsTmp = getReplace(lsTmp, "into  ", "into ")
        Next
        lSql = lsTmp
        If InStr(1, lSql, "union", vbTextCompare) > 0 Then
            lSql = Mid(lSql, 1, InStr(1, lSql, "union", vbTextCompare) - 1)
        End If
        lSelect = InStr(1, lSql, "select ", vbTextCompare)
        If lSelect > 0 Then
            liSelect2 = InStr(lSelect + 5, lSql, "select ", vbTextCompare)
        End If
        lInto = InStr(1, lSql, " into tmp", vbTextCompare)
        If lInto = 0 Then lInto = InStr(1, lSql, " into temp", vbTextCompare)
        If lInto = 0 Then lInto = InStr(1, lSql, " into wrk", vbTextCompare)
        ' Falls back to plain executeSql when there is no select, no into-target, the into comes
        ' before the select, or there is a second select before any union.
        If lSelect = 0 Or lInto = 0 Or lSelect > lInto Or liSelect2 > 0 Then
            executeSqlInto = executeSql(lDB, lOrgSql)
            Exit Function
        End If
        lsTable = ""
        ' Starts at the space after " into", skips leading whitespace, and reads the name up to
        ' the next whitespace.
        For ix = lInto + 5 To Len(lsTmp)
            lsChar = Mid(lsTmp, ix, 1)
            Select Case lsChar
                Case " ", vbLf, vbCr, vbTab
                    If Len(lsTable) > 0 Then Exit For
                Case Else
                    lsTable = lsTable & Mid(lsTmp, ix, 1)
            End Select
        Next
        If InStr(lsTable, "--", vbTextCompare) > 0 Then lsTable = Mid(lsTable, 1, InStr(lsTable, "--", vbTextCompare) - 1)
        lsTable = Trim(lsTable)
        lSql = lsTmp
        If InStr(1, lSql, "union", vbTextCompare) > 0 Then
            lSql = Mid(lSql, 1, InStr(1, lSql, "union", vbTextCompare) - 1)
        End If
        lSql = getTop(lSql, -1)
        ErrStr = ""
        executeSqlNoMsg(lDB, lSql)
        ' Only with sshowMsg = 0 does a failure here get logged and return -1.
        If (Len(ErrStr) > 0) And sshowMsg = 0 Then
            writeFileText(getRandom(7) & ".log", lsTmp & sRtnMark & ErrStr)
            Return -1
        End If
        Call executeSqlNoMsg(lDB, "truncate table " & lsTable)
        Call tableOpenNoErr(lDB, 99, "select * from " & lsTable, "")
        loTable = tableGetSource(99)
        If IsNothing(loTable) Then Return 0
        For ix = 0 To loTable.Columns.Count - 1
            liType = getDataType(loTable.Columns(ix).DataType)
            ' Code 1 becomes int, other codes 0-9 become float, 30 becomes datetime, and 10-19
            ' become nvarchar(255). Case 30 matches before 30 To 39, so dates stay datetime.
            Select Case liType
                Case 1
                    executeSqlBatch(2, "alter table " & lsTable & " alter column " & loTable.Columns(ix).ColumnName & " int null")
                Case 0 To 9
                    executeSqlBatch(2, "alter table " & lsTable & " alter column " & loTable.Columns(ix).ColumnName & " float null")
                Case 30
                    executeSqlBatch(2, "alter table " & lsTable & " alter column " & loTable.Columns(ix).ColumnName & " datetime null")
                Case 10 To 19, 30 To 39
                    executeSqlBatch(2, "alter table " & lsTable & " alter column " & loTable.Columns(ix).ColumnName & " nvarchar(255) null")
            End Select
        Next
        ' The " into <name>" part is removed from the original text, and "insert into <name>" is
        ' put in front.
        lsTmp = getReplace(lsTmp, " into " & lsTable, "")
        lsTmp = "insert into " & lsTable & " " & lsTmp
        executeSqlInto = executeSqlNoMsg(lDB, lsTmp)
        Exit Function

L00:    '*[錯誤處理]**********************************************************************
        executeSqlInto = executeSql(lDB, lsTmp)
    End Function
    '----- 執行 sql 指令. -------------------------------
    Public Shared Function executeCommand(ByVal ldb As Integer, ByVal lcomm As Object) As Integer
        Return executeCommand(ldb, lcomm, "")
    End Function
    Public Shared Function executeCommand(ByVal ldb As Integer, ByVal lcomm As Object, ByVal lMsg As String) As Integer
        Dim iRc As Integer
        Dim liRunCnt As Integer
        Dim llStart As Long
        Dim lsReason As String
        Dim lsSql1 As String

        iRc = 0            '0 : 正常
        liRunCnt = 0
        llStart = Now.Ticks
        ' curExecSql is captured once so that retries and reports use the same SQL.
        lsSql1 = curExecSql & ""
        ErrStr = ""
        '------ 執行指令 -------------------
        On Error Resume Next
        Err.Clear()

        Do
            Select Case DBSet(ldb).mode
                Case 0, 1, 2
                    iRc = lcomm.ExecuteNonQuery()
                Case 3
                    Dim lsRx(3) As String
                    Dim lsReturn As String
                    Dim liBuf As Integer = sXmlBuf
                    Dim lbData(0)() As Byte

                    ' Long SQL is sent in sXmlBuf-sized pieces; for example, 65000 characters go
                    ' as pieces starting at 1, 30001 and 60001. Without "|||", the pieces use op
                    ' 12 under one id and op 13 runs them. With "|||", the pieces are uploaded as
                    ' bytes (op 80 first, then 81) and op 11 runs them.
                    If Len(lcomm.ToString) > liBuf Then
                        Dim lsSql As String
                        Dim liSqlLen As Integer
                        Dim liIdx As Integer
                        Dim lsUpId As String

                        lsSql = lcomm.ToString
                        liSqlLen = Len(lsSql)
                        If InStr(lsSql, "|||", vbTextCompare) = 0 Then
                            lsRx(2) = getTmpId(sUserid) & sUniqeCode & Format(Now, "mfffffff")
                            '-----
                            For liIdx = 1 To liSqlLen Step liBuf
                                lsRx(1) = Mid(lsSql, liIdx, liBuf)
                                lsReturn = webQuery(ldb, 12, lsRx, lbData)
                            Next
                            '--------------------------------
                            lsRx(1) = ""
                            lsReturn = webQuery(ldb, 13, lsRx, lbData)
                        Else
                            Dim lbData1()() As Byte

                            lbData1 = New Byte(1)() {}
                            lsUpId = getRandom(5)
                            For liIdx = 1 To liSqlLen Step liBuf
                                lsRx(1) = lsUpId
                                lsRx(3) = gWebTemp
                                lbData1(1) = System.Text.Encoding.Default.GetBytes(Mid(lsSql, liIdx, liBuf))
                                If liIdx = 1 Then
                                    lsReturn = webQuery(1, 80, lsRx, lbData1)
                                Else
                                    lsReturn = webQuery(1, 81, lsRx, lbData1)
                                End If
                                setSleep(0.01)
                                If Len(lsReturn) = 0 Then
                                    sysStdMsg("E000", "上傳檔案錯誤! (" & lsRx(1) & ":" & lsRx(2) & ")")
                                End If
                            Next
                            '--------------------------------
                            lbData(0) = System.Text.Encoding.Default.GetBytes("")
                            lsRx(1) = lsUpId
                            lsRx(3) = gWebTemp
                            lsReturn = webQuery(1, 11, lsRx, lbData)
                        End If
                    Else
                        lsRx(1) = lcomm
                        lsReturn = webQuery(ldb, 10, lsRx, lbData)
                    End If

                    '--------------------------------
                    If InStr(lsReturn, "#err#", vbTextCompare) = 0 Then
                        iRc = getValue(lsReturn)
                    Else
                        If InStr(1, Mid(curExecSql, 1, 10), "drop ", vbTextCompare) = 0 Then
                            iRc = -1
                            ErrStr = getCmdItem("#err#", lsReturn)
                            If Len(getReplace(ErrStr, "錯誤:", "")) = 0 Then
                                iRc = 0
                                ErrStr = ""
                            End If
                        End If
                    End If

            End Select
            ' Success and errors on drop or " stl07 " statements go straight to cleanup. A
            ' deadlock is retried while liRunCnt <= 5, which allows up to six retries. Any other
            ' error leaves the loop for reporting and then returns -1.
            If Err.Number <> 0 Then
                If InStr(1, Mid(lsSql1, 1, 10), "drop ", vbTextCompare) = 0 Then
                    If InStr(1, Mid(lsSql1, 1, 30), " stl07 ", vbTextCompare) = 0 Then
                        ErrStr = Err.Description
                        If (InStr(ErrStr, "死結", vbTextCompare) > 0) Or (InStr(1, ErrStr, "deadlock", vbTextCompare) > 0) Then
                            If liRunCnt <= 5 Then
                                gLockCnt = gLockCnt + 1
                                lsReason = ErrStr
                                ErrStr = ""
                                Err.Clear()
                                liRunCnt = liRunCnt + 1
                                Call lcomm.connection.close()
                                Dim llWait As Long
                                ' The wait is twice the elapsed time in tickBase units, capped at
                                ' 300, plus 20 per retry. For example, 50 units elapsed on the
                                ' first retry gives 100 + 20 = 120.
                                llWait = (Now.Ticks - llStart) / tickBase * 2
                                If llWait >= 300 Then llWait = 300
                                llWait = llWait + liRunCnt * 20
                                setSleep(llWait)
                                ' A tmp or wrk table that the failed select-into may have created
                                ' is dropped. A new command on a new connection is then built,
                                ' because the old connection was closed.
                                dropSqlTempTable(ldb, lsSql1)
                                lcomm = getSqlCommand(ldb, lsSql1)
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Else
                        GoTo L00
                    End If
                Else
                    GoTo L00
                End If
            Else
                GoTo L00
            End If
        Loop
        ' With lMsg set, only ErrStr is wrapped. Otherwise, when gSPLogMark is 0, the message is
        ' shown and then logged if DBshowMsg and sshowMsg are both 0. A mail is queued only when
        ' sPMailFirst(1) Mod 100 = 1 and the error contains "被截斷", and the counter then moves on.
        ' With sshowMsg = 3, up to 30 mails are queued.
        If Len(lMsg) > 0 Then
            ErrStr = lMsg & "(" & ErrStr & ")"
        ElseIf gSPLogMark = 0 Then
            Call showDBMessage("執行指令錯誤 :" & ErrStr & ">" & lsSql1)
            If DBshowMsg = 0 And sshowMsg = 0 Then
                Call writeFileText(getRandom(7) & ".log", "執行指令錯誤 :" & ErrStr & ":" & Mid(lsSql1, 1, 32000))
                If sPMailFirst(1) Mod 100 = 1 Then
                    If InStr(ErrStr, "被截斷", vbTextCompare) > 0 Then
                        Call insertMail(0, sSmtpMail, sSmtpName, "dbalert@support.example", "", "執行指令錯誤 :", "執行指令錯誤 :" & ErrStr & ">" & lsSql1 & sRtnMark & ":" & gPgmId & ":" & hideParm(sCommand) & sRtnMark & getVer, "")
                        sPMailFirst(1) += 1
                    End If
                End If
            ElseIf sshowMsg = 3 Then
                If sshowMsgCnt < 30 Then
                    sshowMsgCnt += 1
                    Call insertMail(0, sSmtpMail, sSmtpName, "dbalert@support.example", "", "執行指令錯誤 :", "執行指令錯誤 :" & ErrStr & ">" & lsSql1 & Format(Now, "HH:mm:ss") & sRtnMark & ":" & gPgmId & ":" & hideParm(sCommand) & sRtnMark & getVer, "")
                End If
            End If
        End If
        iRc = -1 '-1: error

L00:
        '--------------------------------
        Select Case DBSet(ldb).mode
            ' Modes 0-2 opened a connection in getSqlCommand, and it is closed here on every path.
            Case 0, 1, 2
                Call lcomm.connection.close()
        End Select
        ' After any deadlock retry, a report with the count, elapsed time and SQL is queued. For
        ' sUnitMode 1, a second report goes out when the connection string contains the marker
        ' text.
        If liRunCnt > 0 Then
            '----------------------------
            If InStr(1, lsSql1, "drop ", vbTextCompare) = 0 Then
                Call insertMail(0, sSmtpMail, sSmtpName, "dbalert@support.example", "", "deadlock (execute) ", _
                                            sUserid & ":" & gPgmId & ":" & Format(liRunCnt) & _
                                            " (" & Format((Now.Ticks - llStart) / tickBase, "#,##0.0") & _
                                            " cnt:" & Format(iRc) & ") " & _
                                            Format(Now, "HH:mm:ss") & _
                                            lsReason _
                                            & sRtnMark & lsSql1 & sRtnMark & ErrStr _
                                            & sRtnMark & ":" & gPgmId & ":" & hideParm(sCommand) & sRtnMark & getVer, "")
                Select Case sUnitMode
                    Case 1
                        If InStr(1, DBSet(1).connect, "mojst1", vbTextCompare) > 0 Then
                            Call insertMail(0, sUserMail, sUserName, "dbadmin@agency.example", "", "deadlock (execute)", _
                                            sUserid & ":" & gPgmId & ":" & Format(liRunCnt) & _
                                            " (" & Format((Now.Ticks - llStart) / tickBase, "#,##0.0") & _
                                            " cnt:" & Format(iRc) & ") " & _
                                            Format(Now, "HH:mm:ss") & _
                                            lsReason _
                                            & sRtnMark & lsSql1 & sRtnMark & ErrStr _
                                            & sRtnMark & ":" & gPgmId & ":" & hideParm(sCommand) & sRtnMark & getVer, "")
                        End If
                End Select
            End If
        End If
        executeCommand = iRc
    End Function
    '------
    Public Shared Sub dropSqlTempTable(ByVal lDB As Integer, ByVal lSql As String)
        Dim ix As Integer
        Dim lsWords() As String
        Dim lSql1 As String

        ' Acts only on select ... into statements whose target text holds " tmp" or " wrk". It
        ' skips text containing "temp", and skips text whose first 15 characters contain truncate,
        ' delete or insert. For example, "select a into tmpx from t" drops tmpx.
        If InStr(1, lSql, "select", vbTextCompare) = 0 Then Exit Sub
        If InStr(1, lSql, "temp", vbTextCompare) > 0 Then Exit Sub
        If InStr(1, Mid(lSql, 1, 15), "truncate", vbTextCompare) > 0 Then Exit Sub
        If InStr(1, Mid(lSql, 1, 15), "delete", vbTextCompare) > 0 Then Exit Sub
        If InStr(1, Mid(lSql, 1, 15), "insert", vbTextCompare) > 0 Then Exit Sub
        If InStr(1, lSql, " into ", vbTextCompare) = 0 Then Exit Sub
        If InStr(1, lSql, " tmp", vbTextCompare) = 0 And InStr(1, lSql, " wrk", vbTextCompare) = 0 Then Exit Sub
        lsWords = Split(LCase(Trim(Mid(lSql, InStr(1, lSql, " into ", vbTextCompare), 50))), " ")
        lSql1 = curExecSql & ""
        For ix = 0 To lsWords.Length - 2
            If InStr(lsWords(ix), "into", vbTextCompare) > 0 Then
                If InStr(lsWords(ix + 1), "tmp", vbTextCompare) > 0 Or InStr(lsWords(ix + 1), "wrk", vbTextCompare) > 0 Then
                    Call executeSqlNoMsg(lDB, "drop table " & lsWords(ix + 1))
                    Exit For
                End If
            End If
        Next
        ' executeSqlNoMsg overwrites curExecSql, so the saved value is put back.
        curExecSql = lSql1 & ""

    End Sub
    '-----------------------------------------------------------------
    Public Shared Function getSqlCommand(ByVal ldb As Integer, ByVal lSql As String) As Object
        Return getSqlCommand(ldb, lSql, DBTimeOut)
    End Function
    Public Shared Function getSqlCommand(ByRef ldb As Integer, ByRef lSql As String, ByRef lTimeOut As Integer) As Object
        ' Both parameters are ByRef. The semicolon trim on CREATE text and the default timeout are
        ' written back into the caller's variables.
        ErrStr = ""
        Call dataBaseOpen(ldb)
        If lTimeOut <= 0 Then lTimeOut = DBTimeOut
        Try
            curExecSql = lSql & ""
            Select Case DBSet(ldb).mode
                Case 0, 1
                    If InStr(1, Mid(lSql, 1, 10), "create", vbTextCompare) > 0 Then
                        Do While Mid(lSql, Len(lSql), 1) = ";"
                            lSql = Mid(lSql, 1, Len(lSql) - 1)
                        Loop
                    End If
                    ' Each call opens a new connection. The caller must close it through the
                    ' command's Connection, as executeCommand and getServerDateTime do.
                    Dim newCnn As New System.Data.SqlClient.SqlConnection(DBSet(ldb).connect)
                    newCnn.Open()
                    curExecSql = lSql & ""
                    Dim newComm As New System.Data.SqlClient.SqlCommand(lSql, newCnn)
                    If checkSetTimeout(lSql) Then newComm.CommandTimeout = lTimeOut
                    getSqlCommand = newComm

                Case 2
                    Dim oleCnn As New System.Data.OleDb.OleDbConnection(DBSet(ldb).connect)
                    oleCnn.Open()
                    Dim newComm As New System.Data.OleDb.OleDbCommand(lSql, oleCnn)
                    If checkSetTimeout(lSql) Then newComm.CommandTimeout = lTimeOut
                    getSqlCommand = newComm
                Case 3

                    ' Mode 3 returns the SQL text itself, and executeCommand sends it through
                    ' webQuery.
                    getSqlCommand = lSql
                Case Else
                    getSqlCommand = ""
            End Select
        Catch ex As Exception
            ' On failure an empty string is returned and ErrStr holds the exception text.
            Call showDBMessage("executeSql Err:" & ex.ToString)
            ErrStr = ex.ToString()
            getSqlCommand = ""
        End Try
    End Function
    '
    Public Shared Sub imageFileSave(ByVal lDataRow As DataRow, ByVal lFldid As String, ByVal lFile As String)
        ' Paths containing "statisrun" store raw bytes (kind 2). All other paths get kind 1 with a
        ' header.
        If InStr(1, lFile, "statisrun", vbTextCompare) = 0 Then
            imageFileSave(1, lDataRow, lFldid, lFile)
        Else
            imageFileSave(2, lDataRow, lFldid, lFile)
        End If
    End Sub
    Public Shared Sub imageFileSave(ByVal lKind As Integer, ByVal lDataRow As DataRow, ByVal lFldid As String, ByVal lFile As String)
        ' If the file cannot be opened, the constructor error is skipped and fs stays Nothing. The
        ' check below then leaves the row unchanged.
        On Error Resume Next
        Dim fs As New FileStream(lFile, FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(fs)
        If IsNothing(fs) Then Exit Sub
        Dim ascEnc As New System.Text.ASCIIEncoding
        Dim lsName As String
        '----
        Select Case sUnitMode
            ' In unit mode 23, file names containing "st" or "sd" switch to kind 3.
            Case 23
                lsName = Dir(lFile)
                If InStr(1, lsName, "st", vbTextCompare) > 0 Or InStr(1, lsName, "sd", vbTextCompare) > 0 Then
                    lKind = 3
                End If
        End Select
        '--
        Select Case lKind
            Case 1
                Dim lbHead As Byte()
                Dim lbBody As Byte()
                Dim lbAll As Byte()
                ' The 12-byte header is "#@" plus the file length as 10 digits. For example, a
                ' 2048-byte file gets "#@0000002048" and 2060 bytes in total.
                lbHead = ascEnc.GetBytes("#@" & Format(fs.Length, "0000000000"))
                ' ReadBytes stops at the end of the stream, so at most the file length is read.
                lbBody = r.ReadBytes(fs.Length * 4)
                lbAll = New Byte(fs.Length + 11) {}
                Array.Copy(lbHead, 0, lbAll, 0, 12)
                Array.Copy(lbBody, 0, lbAll, 12, lbBody.Length)
                lDataRow.Item(lFldid) = lbAll
            Case 3
                Dim lbHead As Byte()
                Dim lbBody As Byte()
                Dim lbAll As Byte()
                lbHead = ascEnc.GetBytes("#$" & Format(fs.Length, "0000000000"))
                lbBody = r.ReadBytes(fs.Length * 4)
                lbAll = New Byte(fs.Length + 11) {}
                Dim ix As Integer
                For ix = 0 To lbBody.Length - 1
                    ' Bytes 1-125 are raised by 2, and 126-127 become 1-2; 0 and 128 or above are
                    ' unchanged. For example, 65 becomes 67.
                    Select Case lbBody(ix)
                        Case 1 To 125
                            lbBody(ix) = lbBody(ix) + 2
                        Case 126 To 127
                            lbBody(ix) = lbBody(ix) - 125
                    End Select
                Next
                Array.Copy(lbHead, 0, lbAll, 0, 12)
                Array.Copy(lbBody, 0, lbAll, 12, lbBody.Length)
                lDataRow.Item(lFldid) = lbAll
            Case Else
                Dim lbBody() As Byte
                lbBody = r.ReadBytes(fs.Length * 4)
                lDataRow.Item(lFldid) = lbBody
        End Select
        r.Close()
        fs.Close()
    End Sub
    '
    Public Shared Sub imageFileGen(ByVal lDataByte As Byte(), ByVal lFldid As String, ByVal lFile As String)
        ' Writes the bytes exactly as given and replaces any existing file.
        My.Computer.FileSystem.WriteAllBytes(lFile, lDataByte, False)
    End Sub

End Class
