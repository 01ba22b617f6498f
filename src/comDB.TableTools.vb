' Shared helpers on comDB that rewrite parameter text by breaking up listed keywords, build or run
' column DDL, bulk-copy query results between connections, add TOP to select statements, name and
' drop temporary tables, sleep, and store database error messages. Temporary names draw on shared
' state: gTmpPre and gTmpPre2 are built once, rebuilt during hours 0 and 23, and followed by the
' shared sHMSCounter. clearTempTable later drops tables that start with the current or previous
' prefix. Error text goes to DBErrMsg or to the DBErrMsg2 slot chosen by DBErrIdx, which
' setDBMsgIdx advances. Option Compare Text makes plain string "=" and Select Case matches
' case-insensitive.
Option Compare Text

Partial Public Class comDB

    ''' <summary>
    ''' Prefix for "wrk" work-table names from getTmpTableS; gTmpPre2P keeps the prefix it replaced
    ''' during hours 0 or 23.
    ''' </summary>
    Public Shared gTmpPre2 As String
    Public Shared gTmpPre2P As String
    ''' <summary>
    ''' Slot used by the parameterless setDBMsg and getDBMsg; 0 means DBErrMsg, and setDBMsgIdx
    ''' cycles it through 1 to 299.
    ''' </summary>
    Public Shared DBErrIdx As Integer
    Public Shared gDBWAFparm(30) As String
    ''' <summary>
    ''' Number of loaded keywords; 0 means changeParm has not filled the tables yet, and after the
    ''' first call it is 30.
    ''' </summary>
    Public Shared gDBWAFCnt As Integer
    ''' <summary>
    ''' Per keyword row, columns 0 to 3 hold the four case mixes of its first two letters
    ''' (gDBWAFFrom) and the same letters with "@" between them (gDBWAFTo).
    ''' </summary>
    Public Shared gDBWAFFrom(,) As String
    Public Shared gDBWAFTo(,) As String
    ''' <summary>
    ''' Modulus for Now.Ticks in temp prefixes; 600000000 ticks of 100 ns is 60 seconds, so the hex
    ''' part repeats each minute and has at most 8 hex digits.
    ''' </summary>
    Public Shared tickBaseM As Long = 600000000
    ''' <summary>
    ''' Set to 1 while clearTempM02Proc runs so a second entry exits at once.
    ''' </summary>
    Public Shared SClearProcMk As Integer
    ''' <summary>
    ''' Slots 0 to 300; setDBMsg stores nothing for an index of 301 or more.
    ''' </summary>
    Public Shared DBErrMsg2(300) As String
    ''' <summary>
    ''' lKind 1 or below inserts "@" into listed words; any other kind strips "@" again. Example:
    ''' "select name from t" becomes "s@elect name f@rom t", with "from" handled first because it
    ''' comes first in the list.
    ''' </summary>
    Public Shared Function changeParm(lKind As Integer, lParm As String) As String
        Dim rtn As String = lParm
        If lKind <= 1 Then
            Dim I, J As Integer
            Dim lCh1, lCh2 As String
            ' The first call fills the keyword list and both replacement tables, and later calls
            ' reuse them.
            If gDBWAFCnt = 0 Then
                gDBWAFparm(gDBWAFCnt) = "and" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "from" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "select" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "delete" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "insert" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "update" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "truncate" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "where" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "Not" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "into" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "join" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "when" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "char" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "xtype" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "script" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "convert" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "string" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "having" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "group" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "order" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "object" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "value" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "/*" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "*/" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "href" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "link" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "style" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "sheet" : gDBWAFCnt += 1
                gDBWAFparm(gDBWAFCnt) = "alter" : gDBWAFCnt += 1
                ' Holds a trailing space, so the detection step needs "set" followed by a space;
                ' the replacement still acts on every "se" pair.
                gDBWAFparm(gDBWAFCnt) = "set " : gDBWAFCnt += 1
                ' Sized from the count just reached, so rows 0 to 29 receive data.
                ReDim gDBWAFFrom(gDBWAFCnt, 5)
                ReDim gDBWAFTo(gDBWAFCnt, 5)
                ' Replace compares case-sensitively (CompareMethod.Binary), so all four case mixes
                ' are stored. For "select", se, sE, Se and SE map to s@e, s@E, S@e and S@E.
                For I = 0 To gDBWAFCnt - 1
                    lCh1 = Mid(gDBWAFparm(I), 1, 1)
                    lCh2 = Mid(gDBWAFparm(I), 2, 1)

                    lCh1 = LCase(lCh1)
                    lCh2 = LCase(lCh2)
                    gDBWAFFrom(I, 0) = lCh1 & lCh2
                    gDBWAFTo(I, 0) = lCh1 & "@" & lCh2

                    lCh1 = LCase(lCh1)
                    lCh2 = UCase(lCh2)
                    gDBWAFFrom(I, 1) = lCh1 & lCh2
                    gDBWAFTo(I, 1) = lCh1 & "@" & lCh2

                    lCh1 = UCase(lCh1)
                    lCh2 = LCase(lCh2)
                    gDBWAFFrom(I, 2) = lCh1 & lCh2
                    gDBWAFTo(I, 2) = lCh1 & "@" & lCh2

                    lCh1 = UCase(lCh1)
                    lCh2 = UCase(lCh2)
                    gDBWAFFrom(I, 3) = lCh1 & lCh2
                    gDBWAFTo(I, 3) = lCh1 & "@" & lCh2
                Next
            End If
            For I = 0 To gDBWAFCnt - 1
                ' Detection ignores case and needs the whole word, but the replacement then
                ' changes every matching two-letter pair in the text. "Selected sea" holds
                ' "select", so both "Se" and "se" are split, giving "S@elected s@ea".
                If InStr(1, rtn, gDBWAFparm(I), CompareMethod.Text) > 0 Then
                    For J = 0 To 3
                        ' Start 1 and count -1 replace every occurrence. Each keyword is tested
                        ' against text that earlier keywords already changed.
                        rtn = Replace(rtn, gDBWAFFrom(I, J), gDBWAFTo(I, J), 1, -1, CompareMethod.Binary)
                    Next
                End If
            Next
        Else
            ' Removes every "@", so "s@elect" returns to "select"; any "@" that was in the text
            ' before encoding is removed as well.
            rtn = getReplace(rtn, "@", "")
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Same as the full overload, using database 1.
    ''' </summary>
    Public Shared Function alterTable(lType As Integer, lTable As String, lFldid As String, lAttr As Integer, lLength As Integer) As Integer
        Return alterTable(1, lType, lTable, lFldid, lAttr, lLength)
    End Function
    ''' <summary>
    ''' lType 1 or 11 adds a column if it is absent; 11 skips the fill update. 2 returns -1 if the
    ''' column exists, else 0. 9 returns -1 if the table exists, else 0. 13 and 15 run the ADD or
    ''' ALTER COLUMN DDL with no existence check. 3, 5, 6 and 7 only leave the built text in
    ''' gString1. lAttr picks the SQL type.
    ''' </summary>
    Public Shared Function alterTable(lDB As Integer, lType As Integer, lTable As String, lFldid As String, lAttr As Integer, lLength As Integer) As Integer
        Dim lSuffix, lDdl, lFillSql As String, I As Integer
        Dim RS As rtnTableCls
        Dim RSx As DataTable
        ' DBshowMsg is forced to 1 around the DDL; the early returns come before that change, so
        ' only the final path restores it.
        Dim lKeepMsg As Integer = DBshowMsg
        ' A failing statement is skipped and execution carries on, so failures in the DDL steps
        ' still end at Return -1.
        On Error Resume Next
        Select Case lType
            Case 1, 2, 11 '---------------------------------------------------
                lFldid = LCase(lFldid)
                ' "where 0=1" returns no rows but still gives the column schema used for the name
                ' check.
                RS = tableOpenTable(lDB, "select top 1 * from " & lTable & " where 0=1 ", lTable)
                RSx = RS.table
                For I = 0 To RSx.Columns.Count - 1
                    If lFldid = LCase(RSx.Columns(I).ColumnName) Then Return -1
                Next
            Case 9
                ' Counts sysobjects rows with this exact name; quotes in the table name are
                ' doubled for the literal.
                RS = tableOpenTable(lDB, "select count(*) from sysobjects with(nolock) where name='" & Replace(lTable, "'", "''") & "' ", lTable)
                If RS.table.Rows(0)(0) > 0 Then Return -1 Else Return 0
        End Select
        ' For type 2 the column was not found above, so 0 means the column is absent.
        If lType = 2 Then Return 0
        DBshowMsg = 1
        ' lType Mod 10 folds 11, 13 and 15 into the same DDL-building branch as 1, 3 and 5.
        Select Case lType Mod 10
            Case 1, 3, 5, 6, 7
                Select Case lType
                    Case 1, 3, 11, 13
                        '新增欄位
                        lDdl = "alter table " & lTable & " add " & lFldid
                        ' The column is added as nullable; the fill update then sets existing null
                        ' rows to 0 for numeric lAttr 1 to 7, or ' ' for 8 and 9.
                        lSuffix = " null "
                        lFillSql = "update " & lTable & " set " & lFldid
                        Select Case lAttr
                            Case 1 To 7
                                lFillSql = lFillSql & "=0  where " & lFldid & " is null "
                            Case 8, 9
                                lFillSql = lFillSql & "=' ' where " & lFldid & " is null "
                            Case Else
                                lFillSql = ""
                        End Select
                    Case 5, 15
                        lDdl = "alter table " & lTable & " alter column " & lFldid
                        lSuffix = " "
                    Case 6
                        ' Types 6 and 7 produce only a column definition ending in a comma, such
                        ' as "fld int ,", for the caller to join into a list.
                        lDdl = lFldid
                        lSuffix = ","
                    Case 7
                        lDdl = lFldid
                        lSuffix = ","
                        Select Case lAttr
                            Case 1 To 9
                                ' Type 7 marks types 1 to 9 not null.
                                lSuffix = " not null, "
                            Case Else
                        End Select
                End Select
                ' lAttr maps to SQL types; an lAttr not listed adds no type to lDdl.
                Select Case lAttr
                    Case 1
                        lDdl = lDdl & " tinyint " & lSuffix
                    Case 2
                        lDdl = lDdl & " smallint " & lSuffix
                    Case 3
                        lDdl = lDdl & " int " & lSuffix
                    Case 4
                        lDdl = lDdl & " money " & lSuffix
                    Case 5, 6
                        lDdl = lDdl & " real " & lSuffix
                    Case 7
                        lDdl = lDdl & " float " & lSuffix
                    Case 8
                        ' Lengths below 3 become char and 0 or less becomes char(1), so 0 gives
                        ' char(1), 2 gives char(2) and 20 gives varchar(20).
                        If lLength < 3 Then
                            If lLength <= 0 Then lLength = 1
                            lDdl = lDdl & " char(" & Format(lLength, "0") & ") " & lSuffix
                        Else
                            lDdl = lDdl & " varchar(" & Format(lLength, "0") & ") " & lSuffix
                        End If
                    Case 20
                        lDdl = lDdl & " image " & lSuffix
                    Case 9
                        ' Length 0 for lAttr 9 defaults to varchar(255).
                        If lLength = 0 Then
                            lDdl = lDdl & " varchar(255) " & lSuffix
                        Else
                            lDdl = lDdl & " varchar(" & Format(lLength, "0") & ") " & lSuffix
                        End If
                    Case 10
                        lDdl = lDdl & " text " & lSuffix
                End Select
                Select Case lType
                    Case 1, 11, 13, 15, 16
                        executeSqlCommit()
                        executeSql(lDB, lDdl)
                        If Len(lFillSql) > 0 Then
                            ' Type 11 adds the column but leaves existing rows null.
                            If lType <> 11 Then
                                executeSql(lDB, lFillSql)
                            End If
                        End If
                    Case 3, 5, 6, 7
                        ' Types 3, 5, 6 and 7 execute nothing; the caller reads the DDL from
                        ' gString1.
                        gString1 = lDdl
                End Select
            Case Else
        End Select
        DBshowMsg = lKeepMsg
        Return -1
    End Function
    ''' <summary>
    ''' Cuts DBSet(1).connect after its last "/" and appends lParm before calling apShell, so
    ''' "a/b/c" with "x" gives "a/b/x"; with no "/" the whole string is kept.
    ''' </summary>
    Public Shared Sub runWeb(lParm As String)
        Dim wPath As String
        wPath = DBSet(1).connect
        If InStrRev(wPath, "/", -1, CompareMethod.Text) > 0 Then
            wPath = Mid(wPath, 1, InStrRev(wPath, "/", -1, CompareMethod.Text))
        End If
        wPath = wPath & lParm
        apShell(wPath, False)
    End Sub
    ''' <summary>
    ''' Uses the connection string of database lSouDb as the source and the destination's own
    ''' connection.
    ''' </summary>
    Public Shared Function bulkCopy(lKind As Integer, lSouDb As Integer, lDestDb As Integer, lDestTable As String, lSql As String) As Integer
        Return bulkCopy(lKind, DBSet(lSouDb).connect, lDestDb, "", lDestTable, lSql)
    End Function
    Public Shared Function bulkCopy(lKind As Integer, lSouConn As String, lDestDb As Integer, lDestTable As String, lSql As String) As Integer
        Return bulkCopy(lKind, lSouConn, lDestDb, "", lDestTable, lSql)
    End Function
    ''' <summary>
    ''' In mode 3 the request goes through webQuery kind 96 as bracketed text, and the numeric reply
    ''' becomes the result. Otherwise a SqlBulkCopy streams the query result from the source to
    ''' lDestTable. Direct copies return -1 on success and 0 on error, with the message in DBErrMsg.
    ''' </summary>
    Public Shared Function bulkCopy(lKind As Integer, lSouConn As String, lDestDb As Integer, lDestConn As String, lDestTable As String, lSql As String) As Integer
        setDBMsg("")
        Dim rtn As Integer
        If DBSet(1).mode = 3 Then
            Dim wbt(0)() As Byte
            Dim params(3) As String
            params(1) = " kind=" & Format(lKind, "") & " souconn=[" & lSouConn & "] destdb=" & Format(lDestDb, "") & " destconn=[" & lDestConn & "]  table=[" & lDestTable & "] sql=[" & lSql & "] "
            params(2) = ""
            params(3) = ""
            Dim xRtn As String = webQuery(lDestDb, 96, params, wbt)
            ' Text after "#err#" in the reply becomes the DB message, and Val still turns the
            ' reply into the return value.
            If InStr(xRtn, "#err#", CompareMethod.Text) > 0 Then setDBMsg(getCmdItem("#err#", xRtn))
            rtn = Val(xRtn)
        Else

            Dim CN As New SqlClient.SqlConnection, CN2 As New SqlClient.SqlConnection
            Try
                CN.ConnectionString = lSouConn
                ' An empty destination string falls back to DBSet(lDestDb).connect.
                If Len(lDestConn) = 0 Then
                    lDestConn = DBSet(lDestDb).connect
                End If
                CN2.ConnectionString = lDestConn
                Dim rs As SqlClient.SqlDataReader
                Dim bulkSql As SqlClient.SqlBulkCopy
                ' "$cr$" markers in the query become spaces before it runs.
                lSql = getReplace(lSql, "$cr$", " ")
                CN.Open()
                CN2.Open()
                ' Both the reader and the bulk copy allow 1800 seconds, which is 30 minutes.
                rs = (New SqlClient.SqlCommand(lSql, CN) With {.CommandTimeout = 1800}).ExecuteReader
                bulkSql = New SqlClient.SqlBulkCopy(CN2) With {.BulkCopyTimeout = 1800}
                ' lKind 1 empties the destination first, 2 deletes the rows matched by the source
                ' WHERE clause, and 0 appends.
                Select Case lKind
                    Case 1
                        executeSql(lDestDb, "truncate table " & lDestTable)
                    Case 2
                        Dim lWhere As String
                        ' Takes the source WHERE clause up to " order " or " group ". "select *
                        ' from a where d>1 order by d" gives " where d>1", so the destination runs
                        ' "delete T  where d>1"; with no " where " every row is deleted.
                        lWhere = lSql & ""
                        If InStr(1, lWhere, " where ", CompareMethod.Text) > 0 Then
                            lWhere = Mid(lWhere, InStr(1, lWhere, " where ", CompareMethod.Text))
                        Else
                            lWhere = ""
                        End If
                        If InStr(1, lWhere, " order ", CompareMethod.Text) > 0 Then
                            lWhere = Mid(lWhere, 1, InStr(1, lWhere, " order ", CompareMethod.Text) - 1)
                        End If
                        If InStr(1, lWhere, " group ", CompareMethod.Text) > 0 Then
                            lWhere = Mid(lWhere, 1, InStr(1, lWhere, " group ", CompareMethod.Text) - 1)
                        End If
                        executeSql(lDestDb, "delete " & lDestTable & " " & lWhere)
                    Case 0
                End Select
                bulkSql.DestinationTableName = lDestTable
                Try
                    ' Ticks are 100 ns units, divided by tickBase for the logged duration.
                    Dim tStart As Long = Now.Ticks
                    bulkSql.WriteToServer(rs)
                    writeLog("bulkcopy: 錯誤 " & Format((Now.Ticks - tStart) / tickBase, "##,##0.0") & ">" & lDestTable & " SQL:" & lSql)
                Catch ex As Exception
                    DBErrMsg = ex.Message
                    writeLog("bulkcopy error:" & ex.Message & "  > " & lDestTable & " SQL:" & lSql)
                    ' Returning here still runs both Finally blocks, closing the reader, the bulk
                    ' copier and both connections.
                    Return 0
                Finally
                    rs.Close() : bulkSql.Close()
                End Try
            Catch ex As Exception
                DBErrMsg = ex.Message
                writeLog(ex.Message)
                Return 0
            Finally
                CN.Close() : CN2.Close()
            End Try
            rtn = -1
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Sleeps on every tenth count (lTotCnt Mod 10 = 9) for a fifth of lDelay seconds, so lDelay 5
    ''' pauses 1 second at counts 9, 19 and so on.
    ''' </summary>
    Public Shared Sub webQueryIdle(lTotCnt As Long, lDelay As Double)
        If lDelay <= 0 Then Exit Sub
        If lTotCnt Mod 10 = 9 Then
            setSleep(lDelay * 0.2)
        End If
    End Sub
    ''' <summary>
    ''' Puts " top(n) " after each "select", or after a "distinct" that starts within 20 characters
    ''' of it. "select a from t" with lTop 5 gives "select  top(5) a from t". lTop 0 returns the
    ''' text unchanged, and a negative lTop gives top(0).
    ''' </summary>
    Public Shared Function getTop(lSql As String, lTop As Integer) As String
        If lTop = 0 Then Return lSql
        If lTop < 0 Then lTop = 0
        ' Text that already holds "top", or contains update, insert or delete anywhere (even
        ' inside a column name), comes back without TOP.
        If InStr(1, lSql, "select ", CompareMethod.Text) = 0 Then Return lSql
        If InStr(1, lSql, " top", CompareMethod.Text) > 0 Then Return lSql
        If InStr(1, lSql, "top ", CompareMethod.Text) > 0 Then Return lSql
        Dim wSql As String = Trim(lSql)
        Dim pos1 As Integer = 1, pos2 As Integer = 1
        If InStr(1, lSql, "update", CompareMethod.Text) > 0 Then Return wSql
        If InStr(1, lSql, "insert", CompareMethod.Text) > 0 Then Return wSql
        If InStr(1, lSql, "delete", CompareMethod.Text) > 0 Then Return wSql
        ' A "count(" from position 7 onward leaves the statement untouched apart from trimming.
        If InStr(pos1 + 6, wSql, "count(", CompareMethod.Text) > 0 Then
        Else
            Do While InStr(pos1, wSql, "select", CompareMethod.Text) > 0
                pos1 = InStr(pos1, wSql, "select", CompareMethod.Text)
                pos2 = InStr(pos1 + 5, wSql, "distinct", CompareMethod.Text)
                If pos2 > 0 AndAlso pos1 + 20 > pos2 Then
                    ' With "select distinct a", distinct starts at 8, within 1+20, so TOP follows
                    ' it: "select distinct  top(5) a".
                    wSql = Mid(wSql, 1, pos2 + 8) & " top(" & Format(lTop, "0") & ") " & Mid(wSql, pos2 + 9)
                    pos1 = pos2 + 15
                    Continue Do
                End If
                wSql = Mid(wSql, 1, pos1 + 6) & " top(" & Format(lTop, "0") & ") " & Mid(wSql, pos1 + 7)
                ' Moves past the insertion so the next InStr finds a later select, such as one in
                ' a subquery, rather than the same one.
                pos1 = pos1 + 15
            Loop
        End If
        Return Trim(wSql)
    End Function

    ''' <summary>
    ''' Builds the prefix from "tmp", the user id without "-", "." or "'", hex minute ticks and
    ''' sUniqeCode, then appends the shared counter (at least two digits) and the first 10
    ''' characters of lSouTable. Counter 7 with "orders_history" adds "07orders_his".
    ''' </summary>
    Public Shared Function getTmpTable(lSouTable As String) As String
        Dim iHour As Integer = Now.Hour
        ' Every call during hours 0 and 23 builds a new prefix; the last one is kept in gTmpPreP
        ' so clearTempTable(lDB) can still drop its tables.
        If iHour = 0 OrElse iHour = 23 Then
            gTmpPreP = gTmpPre : gTmpPre = ""
        End If
        If Len(gTmpPre) = 0 Then
            getRandom(1)
            gTmpPre = "tmp" & getTmpId(sUserid) & Hex(Int(Now.Ticks Mod tickBaseM)) & sUniqeCode
            If getCmdAssignInt("AUTO") > 0 Then gTmpPre = gTmpPre & "sys"
            ' With sGenTempDB set, names point into tempdb; clearTempTable strips this part again
            ' before matching.
            If sGenTempDB > 0 Then gTmpPre = "tempdb.." & gTmpPre
        End If
        ' Shared with getTmpTableS, so names from both draw on one sequence, and Mod 10000000
        ' keeps at most 7 digits.
        sHMSCounter = sHMSCounter + 1
        Return gTmpPre & Format(sHMSCounter Mod 10000000, "00") & Trim(Mid(lSouTable & " ", 1, 10))
    End Function
    Public Shared Function getTmpId(lUid As String) As String
        Return Replace(Replace(Replace(lUid, "-", "", 1, -1, CompareMethod.Text), ".", "", 1, -1, CompareMethod.Text), "'", "", 1, -1, CompareMethod.Text)
    End Function
    ''' <summary>
    ''' Same scheme as getTmpTable with a "wrk" prefix held in gTmpPre2 and no "sys" suffix.
    ''' </summary>
    Public Shared Function getTmpTableS(lSouTable As String) As String
        Dim iHour As Integer = Now.Hour
        If iHour = 0 OrElse iHour = 23 Then
            gTmpPre2P = gTmpPre2 : gTmpPre2 = ""
        End If
        If Len(gTmpPre2) = 0 Then
            getRandom(1)
            gTmpPre2 = "wrk" & getTmpId(sUserid) & Hex(Int(Now.Ticks Mod tickBaseM)) & sUniqeCode
            If sGenTempDB > 0 Then gTmpPre2 = "tempdb.." & gTmpPre2
        End If
        sHMSCounter = sHMSCounter + 1
        Return gTmpPre2 & Format(sHMSCounter Mod 10000000, "00") & Trim(Mid(lSouTable & " ", 1, 10))
    End Function
    Public Shared Function getTmpTable2() As String
        Return getTmpTableKeep(getTmpTable(""))
    End Function
    ''' <summary>
    ''' Turning "tmp" into "temp" puts the name outside the prefix pattern clearTempTable(lDB) uses,
    ''' which starts with "tmp".
    ''' </summary>
    Public Shared Function getTmpTableKeep(lTemp As String) As String
        Return getReplace(lTemp, "tmp", "temp")
    End Function
    ''' <summary>
    ''' Returns at once, so clearTempTable() with no arguments has no effect.
    ''' </summary>
    Public Shared Sub clearTempTableProc()
        Return
    End Sub
    ''' <summary>
    ''' Deletes rows with fldid above 1000000000 from tables named stm02, stw02 or these with an i
    ''' or t suffix. Programs whose id ends in t or m always run; others run only when Now.Ticks Mod
    ''' 3 is 0. The "ncls" option turns it off.
    ''' </summary>
    Public Shared Sub clearTempM02Proc()
        If getCmdAssignInt("ncls") > 0 Then Exit Sub

        Select Case LCase(Mid(gPgmId, Len(gPgmId)))
            Case "t", "m"
            Case Else
                If Now.Ticks Mod 3 > 0 Then Exit Sub
        End Select
        On Error Resume Next
        Dim lSql As String
        Dim RS As DataTable
        Dim RSx As DataRow, I As Integer, J As Integer
        Dim lKeepMsg As Integer = DBshowMsg
        Dim wTable(5) As String, wKind(5) As Integer
        Dim wMaxLoop As Integer, wLoopCnt As Integer, wRows As Integer, wDeleted As Integer

        wMaxLoop = 150
        If SClearProcMk > 0 Then Exit Sub
        SClearProcMk = 1
        ' Format gives an eight-digit yyyyMMdd number; subtracting 19110000 lowers the year part
        ' by 1911 and keeps MMdd.
        If sDate <= 0 Then sDate = Format(Now, "yyyyMMdd") - 19110000
        lSql = "select name from sysobjects where  name like 'st[mw]02' or name like 'st[mw]02[it]'  order by 1 "
        If tableOpen(1, 70, lSql, "sysobjects") Then
            RS = tableGetSource(70)
            ReDim wTable(RS.Rows.Count + 1), wKind(RS.Rows.Count + 1)
            I = 0
            For Each RSx In RS.Rows
                wTable(I) = Trim(RSx(0))
                I += 1
            Next
        End If

        ' Hours 7 to 20 delete 10000 rows per statement; other hours delete 300000.
        Select Case Now.Hour
            Case 7 To 20
                wRows = 10000
            Case Else
                wRows = 10000 * 30
        End Select
        For J = 0 To I - 1
            wLoopCnt = 0

            Do
                DBshowMsg = 1
                lSql = "delete top (" & Format(wRows, "0") & ") from " & wTable(J) & " where fldid>1000000000 "
                wDeleted = executeSqlNoMsg(1, lSql)
                DBshowMsg = lKeepMsg
                ' A batch smaller than wRows means the table has no more matching rows. The count
                ' check runs before the increment, so one table gets at most 152 deletes, and any
                ' sErrStr text also stops it.
                If wDeleted < wRows Then Exit Do
                If wLoopCnt > wMaxLoop Then Exit Do
                If Len(sErrStr) > 0 Then Exit Do
                ' Waits 0 to 499 ms between batches.
                System.Threading.Thread.Sleep(Now.Ticks Mod 500)
                wLoopCnt += 1
            Loop
        Next
        SClearProcMk = 0
        DBshowMsg = lKeepMsg
        Return
    End Sub
    Public Shared Sub clearTempTable()
        clearTempTableProc()
    End Sub
    ''' <summary>
    ''' Drops tables for both the current and the previous "tmp" prefix.
    ''' </summary>
    Public Shared Sub clearTempTable(lDB As Integer)
        clearTempTable(lDB, gTmpPre)
        clearTempTable(lDB, gTmpPreP)
    End Sub
    Public Shared Sub clearTempTable(lDB As Integer, lPre As String)
        ' A tempdb prefix (sGenTempDB) starts with "tempdb..", which no stored name holds.
        lPre = getReplace(lPre, "tempdb..", "")
        ' A prefix under 8 characters, including one never set, is ignored, so the LIKE pattern
        ' always carries at least 8 fixed characters. Mode 2 and oracle connections are skipped as
        ' well.
        If Len(lPre) < 8 Then Exit Sub
        If DBSet(lDB).mode = 2 Then Exit Sub
        If InStr(1, DBSet(lDB).connect, "oracle", CompareMethod.Text) > 0 Then Exit Sub '---oledb
        On Error Resume Next
        Dim lSql As String
        Dim RS As DataTable
        Dim RSx As DataRow
        lSql = "Select name from sysobjects With(nolock) where type='U' and name like '" & Replace(lPre, "'", "''") & "%' and (name like 'tmp%' or name like 'temppgm%' ) "
        ' With sGenTempDB, tempdb tables are added as "tempdb.."+name so the drop statement can
        ' reach them there, and "wrk" names are also matched.
        If sGenTempDB > 0 Then lSql = lSql & " union Select 'tempdb..'+name from tempdb..sysobjects With(nolock) where type='U' and name like '" & Replace(lPre, "'", "''") & "%' and (name like 'tmp%' or name like 'temppgm%' or name like 'wrk%' ) "
        If tableOpen(lDB, 70, lSql, "sysobjects") Then
            ' Both message flags are forced to 1 during the drops and restored afterward; each
            ' drop is batched, then committed once.
            Dim keepmsg As Integer = sshowmsg, keepmsg2 As Integer = DBshowMsg
            DBshowMsg = 1
            sshowmsg = 1
            RS = tableGetSource(70)
            For Each RSx In RS.Rows
                executeSqlBatch(lDB, "drop table " & RSx(0))
            Next
            executeSqlCommit()
            sshowmsg = keepmsg
            DBshowMsg = keepmsg2
        End If

    End Sub
    ''' <summary>
    ''' Sleeps lSS seconds: 0 returns, up to 30 is one sleep, and longer waits run as 10-second
    ''' steps plus the rest, so 45 becomes four 10 s sleeps and one of 5 s.
    ''' </summary>
    Public Shared Sub setSleep(lSS As Double)
        On Error GoTo ErrHandler
        Select Case lSS
            Case 0
                Exit Sub
            Case Is <= 30 'sec
                System.Threading.Thread.Sleep(lSS * 1000)
                Exit Sub
            Case Else
                Dim I As Integer
                For I = 1 To Int(lSS / 10)
                    System.Threading.Thread.Sleep(10 * 1000)
                Next
                System.Threading.Thread.Sleep((lSS - Int(lSS / 10) * 10) * 1000)
                Exit Sub
        End Select
' Any error, such as a sleep with a negative length, resumes at the next statement, which is an
' Exit Sub.
ErrHandler:
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds hours and minutes into seconds, so (0, 2, 5) sleeps 125 seconds.
    ''' </summary>
    Public Shared Sub setSleep(lHH As Integer, lMM As Integer, lSS As Double)
        setSleep((lHH * 3600 + lMM * 60) + lSS)
    End Sub
    ''' <summary>
    ''' lIdx above 0 stores the cleaned text in DBErrMsg2(lIdx); 0 or below stores it in DBErrMsg.
    ''' </summary>
    Public Shared Function setDBMsg(lIdx As Integer, lErr As String) As String
        If lIdx >= DBErrMsg2.Length Then Return lErr
        Dim lMsg As String = lErr
        ' Keeps the text after the first ":", cuts before a later "System.Data." and two more
        ' characters, cuts at "於" and drops CR/LF. "SqlException: Invalid column name 'x'."
        ' becomes "Invalid column name 'x'."
        If Len(lErr) > 0 Then
            If InStr(lMsg, ":", CompareMethod.Text) > 0 Then
                lMsg = Mid(lMsg, InStr(lMsg, ":", CompareMethod.Text) + 1)
            End If
            ' The "> 2" test keeps the cut length from dropping below zero.
            If InStr(lMsg, "System.Data.", CompareMethod.Text) > 2 Then
                lMsg = Mid(lMsg, 1, InStr(lMsg, "System.Data.", CompareMethod.Text) - 3)
            End If
            If InStr(lMsg, "於", CompareMethod.Text) > 0 Then
                lMsg = Mid(lMsg, 1, InStr(lMsg, "於", CompareMethod.Text) - 1)
            End If
            lMsg = getReplace(lMsg, vbCr, "")
            lMsg = getReplace(lMsg, vbLf, "")
            lMsg = Trim(lMsg)
        End If
        If lIdx > 0 Then
            DBErrMsg2(lIdx) = lMsg
        Else
            DBErrMsg = lMsg
        End If
        Return lMsg
    End Function
    ''' <summary>
    ''' Writes to the slot chosen by DBErrIdx.
    ''' </summary>
    Public Shared Function setDBMsg(lErr As String) As String
        Return setDBMsg(DBErrIdx, lErr)
    End Function
    Public Shared Function getDBMsg() As String
        Return getDBMsg(DBErrIdx)
    End Function
    ''' <summary>
    ''' Reads the slot setDBMsg wrote for the same index.
    ''' </summary>
    Public Shared Function getDBMsg(lIdx As Integer) As String
        If lIdx > 0 Then Return DBErrMsg2(lIdx)
        Return DBErrMsg
    End Function
    ''' <summary>
    ''' Moves to the next slot and clears it; 299 goes to 300, which wraps to 1, so slot 0 and 300
    ''' are never chosen.
    ''' </summary>
    Public Shared Sub setDBMsgIdx()
        DBErrIdx += 1
        If DBErrIdx >= 300 Then
            DBErrIdx = 1
        End If
        DBErrMsg2(DBErrIdx) = ""
    End Sub

End Class
