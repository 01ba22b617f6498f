Option Compare Text
Imports System
Imports System.Text
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Data.OleDb

Partial Public Class comDB
    ''' <summary>
    ''' Set from outside this code; tableOpenNoErr reads it after its call and returns 0 whenever it
    ''' is non-empty.
    ''' </summary>
    Public Shared DBErrMsg As String
    ''' <summary>
    ''' Raised by one each time webQueryAppend registers key information for a table name not yet in
    ''' DBKeyHash.
    ''' </summary>
    Public Shared DBIdxCount As Integer
    ''' <summary>
    ''' Maps a table name to its DBIdxCls key description. An entry is added only once per name, so
    ''' later calls for the same table never refresh it.
    ''' </summary>
    Public Shared DBKeyHash As New Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Incremented on every tableReaderOpen call and wrapped back to 0 once it passes 10,000,000.
    ''' </summary>
    Public Shared DBReadCnt As Integer

    ''' <summary>
    ''' Parses an XML payload with a "fld" table (column name and type), an optional "key" table and
    ''' an optional "row" table, and builds a typed DataTable that is added to lDs under
    ''' lTableCls.tableid. Because the return type is Integer, True becomes -1: it returns -1 when
    ''' at least one row was loaded, otherwise 0, including on any error. lSql is used only in the
    ''' error message.
    ''' </summary>
    Public Shared Function webQueryAppend _
    ( _
    ByVal lDB As Integer, _
    ByVal lRecData As String, _
    ByRef lDs As System.Data.DataSet, _
    ByRef lTableCls As TableCls, _
    ByVal lSql As String, ByVal lTable As String _
    ) As Integer
        Dim cellText As String
        Dim xmlDs As New DataSet
        Dim f As Integer
        Dim newTable As DataTable
        Dim fldCnt As Integer
        Dim fldType() As Integer

        Dim srcRow As DataRow, newRow As DataRow
        Dim rowcnt As Integer = 0
        Dim acceptEvery As Integer = 300
        Dim seqFld As Integer = -1
        ' The payload goes to a temporary file with a random six-character name in the current
        ' directory. ReadXml reads it back, and the file is deleted on both the success path and
        ' the error path.
        Dim xmlFile As String = common.getRandom(6) & ".xml"
        ' Connection strings containing ".jsp" get the payload written as Big5. All others use
        ' WriteAllText's default encoding.
        If InStr(DBSet(lDB).connect, ".jsp") > 0 Then
            My.Computer.FileSystem.WriteAllText(xmlFile, lRecData, False, System.Text.Encoding.GetEncoding("Big5"))
        Else
            My.Computer.FileSystem.WriteAllText(xmlFile, lRecData, False)
        End If

        Try
            With xmlDs
                .ReadXml(xmlFile) 'opendb machine defind
                newTable = New DataTable
                Dim fldTypeByName As New Microsoft.VisualBasic.Collection

                'read data view and filter

                fldCnt = xmlDs.Tables("fld").Rows.Count
                ' ReDim gives fldCnt+1 slots. fldCnt is then reset and reused as the running
                ' index, so after the loop it equals the number of "fld" rows and bounds the
                ' per-row column loop.
                ReDim fldType(fldCnt)
                fldCnt = 0
                For Each srcRow In xmlDs.Tables("fld").Rows
                    fldType(fldCnt) = srcRow("type")
                    ' With jspMk 1, raw source type codes are mapped: 6 and 7 become numeric, 2 to
                    ' 4 become integer, 11 becomes binary, and anything else becomes text. For any
                    ' other jspMk the raw code is kept and must already equal a FieldCls.wkCls
                    ' constant to get a matching column type.
                    Select Case DBSet(lDB).jspMk
                        Case 1
                            Select Case fldType(fldCnt)
                                Case 6, 7
                                    fldType(fldCnt) = FieldCls.wkCls.adNumeric
                                Case 2, 3, 4
                                    fldType(fldCnt) = FieldCls.wkCls.adInteger
                                Case 11
                                    fldType(fldCnt) = FieldCls.wkCls.adBinary
                                Case Else
                                    fldType(fldCnt) = FieldCls.wkCls.adText
                            End Select
                        Case 2
                        Case 3
                    End Select
                    ' If a field name appears twice, the type of its first occurrence is the one
                    ' used for key attributes.
                    If fldTypeByName.Contains(srcRow("name")) = False Then
                        fldTypeByName.Add(Key:=srcRow("name"), Item:=fldType(fldCnt))
                    End If

                    Try
                        ' A field named "sysseq", in any letter case, always becomes an Int64
                        ' column. Whatever the row supplies for it is overwritten with the running
                        ' row number further down.
                        Select Case LCase(srcRow("name"))
                            Case "sysseq"
                                seqFld = fldCnt
                                newTable.Columns.Add(srcRow("name"), GetType(System.Int64)) '行號(self)
                            Case Else
                                Select Case fldType(fldCnt)
                                    Case FieldCls.wkCls.adInteger
                                        newTable.Columns.Add(srcRow("name"), GetType(System.Int64))
                                    Case FieldCls.wkCls.adNumeric
                                        newTable.Columns.Add(srcRow("name"), GetType(System.Double))
                                    Case FieldCls.wkCls.adDate
                                        newTable.Columns.Add(srcRow("name"), GetType(System.DateTime))
                                    Case FieldCls.wkCls.adText
                                        newTable.Columns.Add(srcRow("name"), GetType(System.String))
                                    ' Types outside the four handled ones, including binary,
                                    ' become Byte() columns. Their presence lowers the
                                    ' AcceptChanges interval from 300 rows to 20.
                                    Case Else
                                        newTable.Columns.Add(srcRow("name"), GetType(System.Byte()))
                                        acceptEvery = 20
                                End Select
                        End Select
                    Catch ex As Exception
                        ' Columns.Add throws on a duplicate column name. The fallback appends the
                        ' field index, so a second "amt" at index 4 becomes "amt4", always typed
                        ' Byte().
                        newTable.Columns.Add(srcRow("name") & Format(fldCnt), GetType(System.Byte()))
                    End Try
                    fldCnt += 1
                Next

                'read data view and filter
                If InStr(lRecData, "<key>") > 0 Then
                    ' Key information is taken from the first payload that carries "<key>" for
                    ' this table name. It is skipped when the name is already registered.
                    If DBKeyHash.Contains(lTable) = False Then
                        DBIdxCount += 1
                        Dim keyData As New DBIdxCls
                        keyData.table = lTable
                        keyData.count = 0
                        With keyData
                            Try
                                If xmlDs.Tables.Contains("key") Then
                                    For Each srcRow In xmlDs.Tables("key").Rows
                                        ' keyfld and attr are filled in the order of the "key"
                                        ' rows. Any exception ends collection silently, and the
                                        ' entry is still stored with the count reached so far.
                                        .keyfld(.count) = srcRow("f")
                                        If fldTypeByName.Contains(srcRow("f")) Then
                                            ' attr receives the field's type code, found by name
                                            ' from the "fld" rows. A key field that has no
                                            ' matching "fld" name leaves its attr slot untouched.
                                            .attr(.count) = Val(fldTypeByName(srcRow("f")))
                                        End If
                                        .count += 1
                                    Next
                                End If
                            Catch ex As Exception
                            End Try
                        End With
                        DBKeyHash.Add(Key:=lTable, Item:=keyData)
                    End If
                End If

                If InStr(lRecData, "<row>") > 0 Then
                    If .Tables.Contains("row") Then
                        ' Cells are matched by position: column f of the inferred "row" table is
                        ' read with the type of the f-th "fld" entry. The element order in each
                        ' row must therefore follow the "fld" order.
                        For Each srcRow In xmlDs.Tables("row").Rows


                            newRow = newTable.NewRow
                            rowcnt += 1

                            For f = 0 To fldCnt - 1
                                Try
                                    ' Null cells get defaults: 0 for numeric and integer, a fixed
                                    ' placeholder date for dates, an empty string for text, and
                                    ' binary stays null.
                                    If IsDBNull(srcRow(f)) Then
                                        Select Case fldType(f)
                                            Case FieldCls.wkCls.adNumeric, FieldCls.wkCls.adInteger
                                                newRow(f) = 0
                                            Case FieldCls.wkCls.adDate
                                                newRow(f) = New Date(1911, 1, 1)
                                            Case FieldCls.wkCls.adBinary
                                            Case Else
                                                newRow(f) = ""
                                        End Select
                                    Else
                                        ' Entities are decoded with &amp; last, so "a&amp;lt;b"
                                        ' ends as "a&lt;b" rather than "a<b". The @23@, @13@ and
                                        ' @10@ tokens then become CRLF, CR and LF. cellText is
                                        ' only set for text and binary cells and only read by
                                        ' them.
                                        Select Case fldType(f)
                                            Case FieldCls.wkCls.adText, FieldCls.wkCls.adBinary
                                                cellText = srcRow(f)
                                                If InStr(cellText, "&") > 0 Then

                                                    If InStr(cellText, "&lt;") > 0 Then
                                                        cellText = Replace(cellText, "&lt;", "<")
                                                    End If
                                                    If InStr(cellText, "&gt;") > 0 Then
                                                        cellText = Replace(cellText, "&gt;", ">")
                                                    End If
                                                    If InStr(cellText, "&amp;") > 0 Then
                                                        cellText = Replace(cellText, "&amp;", "&")
                                                    End If
                                                End If
                                                If InStr(cellText, "@") > 0 Then
                                                    If InStr(cellText, "@23@") > 0 Then
                                                        cellText = Replace(cellText, "@23@", vbCrLf)
                                                    End If
                                                    If InStr(cellText, "@13@") > 0 Then
                                                        cellText = Replace(cellText, "@13@", vbCr)
                                                    End If
                                                    If InStr(cellText, "@10@") > 0 Then
                                                        cellText = Replace(cellText, "@10@", vbLf)
                                                    End If
                                                End If
                                        End Select

                                        Select Case fldType(f)
                                            Case FieldCls.wkCls.adInteger, FieldCls.wkCls.adNumeric
                                                newRow(f) = srcRow(f)
                                            Case FieldCls.wkCls.adDate
                                                ' A date cell holding an empty string also gets the
                                                ' placeholder date instead of failing conversion.
                                                If Len(srcRow(f)) = 0 Then
                                                    newRow(f) = New Date(1911, 1, 1)
                                                Else
                                                    newRow(f) = srcRow(f)
                                                End If
                                            Case FieldCls.wkCls.adBinary
                                                ' jspMk 0 decodes binary through
                                                ' common.decodeStream. Every other jspMk value goes
                                                ' through restoreXml.
                                                If DBSet(lDB).jspMk = 0 Then
                                                    newRow(f) = common.decodeStream(0, cellText, 0)
                                                Else
                                                    newRow(f) = restoreXml(cellText)
                                                End If
                                            Case FieldCls.wkCls.adText '* 字串
                                                newRow(f) = cellText
                                            Case Else
                                                If IsDBNull(srcRow(f)) = False Then
                                                    newRow(f) = srcRow(f)
                                                End If
                                        End Select
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                            If seqFld >= 0 Then
                                ' Overwrites sysseq with the 1-based position of the row in this
                                ' payload, e.g. the third row gets 3.
                                newRow(seqFld) = rowcnt
                            End If
                            newTable.Rows.Add(newRow)

                            ' Periodically marks the added rows as unchanged, every 300 rows or
                            ' every 20 when a Byte() column exists. The call after the loop covers
                            ' the remaining rows and the case of no rows.
                            If rowcnt Mod acceptEvery = 0 Then
                                newTable.AcceptChanges()
                            End If
                        Next
                    End If
                End If
                newTable.AcceptChanges()

                newTable.TableName = lTableCls.tableid
                ' Tables.Add throws if lDs already holds a table with this name. The catch then
                ' deletes the temporary file and reports the error, so the method returns 0.
                lDs.Tables.Add(newTable)
                Try
                    Kill(xmlFile)
                Catch xerr As Exception
                End Try

                ' True converts to -1 in this Integer function.
                If newTable.Rows.Count > 0 Then
                    Return True
                End If
                Return False
            End With
        Catch ex As Exception
            Try
                Kill(xmlFile)
            Catch xerr As Exception
            End Try
            ' The message carries the SQL text, the exception message and the temporary file name.
            showDBMessage("資料庫無法處理:" & lSql & ":" & ex.Message & ":" & xmlFile)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' On Error Resume Next makes each close step run even when an earlier member is Nothing.
    ''' Because the reader is passed ByRef, the caller's variable is left as Nothing. No value is
    ''' returned, so the result is 0.
    ''' </summary>
    Public Shared Function tableReaderClose(ByRef lReader As RowReader) As Integer
        On Error Resume Next
        lReader.conn.Close()
        lReader.Reader1.Close()
        lReader.Reader2.Close()
        lReader.Reader1 = Nothing
        lReader.conn = Nothing
        lReader = Nothing
    End Function
    ''' <summary>
    ''' A timeout of 0 means the checkSetTimeout rule decides the command timeout.
    ''' </summary>
    Public Shared Function tableReader(ByRef lDb As Integer, ByRef lSql As String) As RowReader
        Return tableReader(lDb, lSql, 0)
    End Function
    ''' <summary>
    ''' lSql is ByRef and is rewritten by getSqlInjection, so the caller sees the cleaned text.
    ''' Modes 0 and 1 use SqlClient and keep the connection in the RowReader so tableReaderClose can
    ''' close it. Mode 2 uses OleDb, and any other mode returns an empty RowReader. On failure the
    ''' partly built reader is closed and an empty RowReader is returned.
    ''' </summary>
    Public Shared Function tableReader(ByRef lDb As Integer, ByRef lSql As String, ByVal lTimeOut As Integer) As RowReader
        Dim comm2 As OleDbCommand
        setDBMsg("")
        lSql = getSqlInjection(lSql)
        Dim lReader As New RowReader
        Try
            Select Case DBSet(lDb).mode
                Case 0, 1
                    lReader.conn = New SqlConnection
                    With lReader.conn
                        .ConnectionString = DBSet(lDb).connect
                        .Open()
                    End With
                    lReader.comm = New SqlCommand(lSql, lReader.conn)
                    ' With no explicit timeout, checkSetTimeout decides: a nonzero result sets
                    ' 1800 seconds, and otherwise the command keeps the provider default.
                    If lTimeOut = 0 Then
                        If checkSetTimeout(lSql) Then
                            lReader.comm.CommandTimeout = 1800
                        End If
                    Else
                        lReader.comm.CommandTimeout = lTimeOut
                    End If
                    lReader.Reader1 = lReader.comm.ExecuteReader()
                    lReader.Table1 = lReader.Reader1.GetSchemaTable
                    Return lReader
                Case 2
                    Dim oleConn As New OleDbConnection
                    oleConn.ConnectionString = DBSet(lDb).connect
                    oleConn.Open()
                    comm2 = New OleDbCommand(lSql, oleConn)
                    If lTimeOut = 0 Then
                        If checkSetTimeout(lSql) Then
                            comm2.CommandTimeout = 1800
                        End If
                    Else
                        comm2.CommandTimeout = lTimeOut
                    End If
                    ' CloseConnection makes closing Reader2 also close oleConn. This matters
                    ' because the connection is not stored in the RowReader.
                    lReader.Reader2 = comm2.ExecuteReader(CommandBehavior.CloseConnection)
                    lReader.Table1 = lReader.Reader2.GetSchemaTable
                    Return lReader
                Case 3
            End Select

        Catch ex As Exception
            ' setDBMsg is called inside the message expression, so the exception text is recorded
            ' before the message is shown.
            showDBMessage("tableReaderOpen Err 3" & setDBMsg(ex.ToString) & "> " & Format(lDb) & " > " & DBSet(lDb).connect & "   >   " & lSql)
            tableReaderClose(lReader)
        End Try
        Return New RowReader
    End Function
    ''' <summary>
    ''' Only opens the connection and prepares a data adapter in lTableCls; it does not run the
    ''' query. It returns -1 for modes 0, 1, 2, 3 and 5, and 0 for mode 6, unknown modes or errors.
    ''' openmk is set to 1 only when an adapter was prepared, modes 0 to 2.
    ''' </summary>
    Public Shared Function tableReaderOpen( _
        ByRef lDb As Integer, _
        ByRef lTableCls As TableCls, _
        ByRef lDsIdx As Integer, _
        ByRef lSql As String, _
        ByRef lTable As String _
        ) As Integer

        Err.Clear()
        With lTableCls
            dataBaseOpen(lDb)
            lSql = getSqlInjection(lSql)
            .orgtbl = lTable
            ' For example, lDsIdx 7 gives "tbl7", the name under which the loaded table is looked
            ' up later.
            .tableid = "tbl" & Format(lDsIdx)
            .dbidx = lDb
            .dbMode = DBSet(lDb).mode
            .sql = lSql

            ' A previously loaded table with the same id is dropped only for indexes below 500.
            ' Higher indexes keep whatever table is already there.
            If lDsIdx < 500 Then
                'drop table
                Try
                    If DBSet(lDb).DS.Tables.Contains(.tableid) Then
                        DBSet(lDb).DS.Tables.Remove(.tableid)
                    End If
                Catch ex As Exception
                End Try
            End If
            .openmk = 0
            Try
                DBReadCnt += 1
                If DBReadCnt > 10000000 Then
                    DBReadCnt = 0
                End If
                Select Case .dbMode

                    Case 0, 1 'sql
                        .conn1 = New SqlConnection
                        With .conn1
                            .ConnectionString = DBSet(lDb).connect
                            .Open()
                        End With
                        Dim comm As New SqlCommand(lSql, .conn1)
                        ' Here the long timeout is the shared DBTimeOut value rather than the 1800
                        ' seconds used by tableReader.
                        If checkSetTimeout(lSql) Then
                            comm.CommandTimeout = DBTimeOut
                        End If
                        .reader1 = New SqlDataAdapter
                        .reader1.SelectCommand = comm
                        .openmk = 1
                        Return True
                    Case 2 'mdb
                        .conn2 = New OleDbConnection
                        With .conn2
                            .ConnectionString = DBSet(lDb).connect
                            .Open()
                        End With
                        Dim comm As New OleDbCommand(lSql, .conn2)
                        With comm
                            If checkSetTimeout(lSql) Then
                                .CommandTimeout = DBTimeOut
                            End If
                        End With
                        .reader2 = New OleDbDataAdapter
                        .reader2.SelectCommand = comm
                        .openmk = 1
                        Return True
                    Case 3
                        Return True
                    Case 5
                        Return True
                    Case 6
                End Select
            Catch ex As Exception
                showDBMessage("tableReaderOpen Err 4" & ex.ToString & "> " & Format(lDb) & " > " & DBSet(lDb).connect & "   >   " & lSql & ">" & lTable)
            End Try
        End With
        Return 0
    End Function
    ''' <summary>
    ''' Matching is case-insensitive and on substrings, and the order of the tests decides the
    ''' result. "select getdate()" gives 0 even if a join follows. Any "stm", "stw", "union" or
    ''' "join" gives -1 before the " stc0" and " std1" style tests are reached. So "select lastmod
    ''' from stc01" gives -1 because "lastmod" contains "stm". Text matching none of these tests
    ''' also gives -1.
    ''' </summary>
    Public Shared Function checkSetTimeout(ByVal lSql As String) As Integer
        If InStr(lSql, "select getdate()", CompareMethod.Text) > 0 Then
            Return False
        ElseIf InStr(lSql, "stm", CompareMethod.Text) > 0 OrElse _
        InStr(lSql, "stw", CompareMethod.Text) > 0 OrElse _
        InStr(lSql, "union", CompareMethod.Text) > 0 OrElse _
        InStr(lSql, "join", CompareMethod.Text) > 0 Then
            Return True
        ElseIf InStr(lSql, " stc0", CompareMethod.Text) > 0 OrElse _
        InStr(lSql, " stc1", CompareMethod.Text) > 0 Then
            Return False
        ElseIf InStr(lSql, " std0", CompareMethod.Text) > 0 OrElse _
        InStr(lSql, " std1", CompareMethod.Text) > 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Calls webQuery with 3 as its second argument, the SQL in slot 1 and an empty string in slot
    ''' 2. It then writes the returned text to lFile, overwriting any existing file, and returns the
    ''' path.
    ''' </summary>
    Public Shared Function genCsvFile(ByVal lDB As Integer, ByVal lSql As String, ByVal lFile As String) As String
        Dim lString(2) As String
        Dim lBb(0)() As Byte
        Dim csvText As String

        lString(1) = lSql
        lString(2) = ""
        csvText = webQuery(lDB, 3, lString, lBb)
        My.Computer.FileSystem.WriteAllText(lFile, csvText, False)
        Return lFile
    End Function
    Public Shared Function genCsvFile(ByVal lDB As Integer, ByVal lSql As String) As String
        Dim xfile As String
        ' Random six-character file name in the current directory.
        xfile = common.getRandom(6) & ".csv"
        Return genCsvFile(lDB, lSql, xfile)
    End Function
    ''' <summary>
    ''' Forces DBshowMsg to 1 for the duration of tableOpen and then restores the saved value.
    ''' DBErrMsg is read as it stands afterwards; this method does not reset it beforehand.
    ''' </summary>
    Public Shared Function tableOpenNoErr(ByVal lDb As Integer, ByVal lDsIdx As Integer, ByVal lSql As String, ByVal lTable As String) As Integer
        Dim svShowMsg As Integer
        Dim ret As Integer
        svShowMsg = DBshowMsg
        DBshowMsg = 1
        ret = tableOpen(lDb, lDsIdx, lSql, lTable)
        DBshowMsg = svShowMsg
        If Len(DBErrMsg) > 0 Then
            Return 0
        End If
        Return ret
    End Function
    Public Shared Sub setTableRow(ByVal lDsIdx As Integer)
        With TblSet(lDsIdx)
            .curPos = 0
            ' The table is looked up by the tableid recorded when it was opened. If DBSet's
            ' DataSet holds no such table, curTable ends up Nothing.
            .curTable = DBSet(.dbidx).DS.Tables(.tableid)
        End With
    End Sub
    ''' <summary>
    ''' Returns -1 when the cursor is past the last row or negative; setTableRowNext sets it to -1
    ''' after the last row. A missing TblSet entry or curTable returns 0, not end-of-table.
    ''' </summary>
    Public Shared Function getTableEOF(ByVal lDsIdx As Integer) As Integer
        If IsNothing(TblSet(lDsIdx)) Then
            Return 0
        End If
        With TblSet(lDsIdx)
            If IsNothing(.curTable) Then
                Return 0
            End If
            If .curTable.Rows.Count <= .curPos OrElse .curPos < 0 Then
                Return -1
            End If
            Return 0
        End With
    End Function
    Public Shared Function getTableRow(ByVal lDsIdx As Integer) As DataRow
        ' There is no bounds check, so callers test getTableEOF first. A cursor of -1 or past the
        ' end throws.
        Return TblSet(lDsIdx).curTable.Rows(TblSet(lDsIdx).curPos)
    End Function
    Public Shared Sub setTableRowNext(ByVal lDsIdx As Integer)
        If IsNothing(TblSet(lDsIdx)) Then
            Exit Sub
        End If
        With TblSet(lDsIdx)
            If IsNothing(.curTable) Then
                Exit Sub
            End If
            ' With 3 rows and curPos 1 the cursor moves to 2. At curPos 2, the test 3 > 3 fails
            ' and the cursor becomes -1.
            If .curTable.Rows.Count > .curPos + 1 Then
                .curPos += 1
            Else
                .curPos = -1
            End If
        End With
    End Sub
    Public Shared Sub setTableRowFirst(ByVal lDsIdx As Integer)
        ' Resets only the position; curTable stays whatever setTableRow last cached.
        TblSet(lDsIdx).curPos = 0
    End Sub
    ''' <summary>
    ''' Text without "--" is returned unchanged. Otherwise tabs become spaces, all line endings
    ''' become LF, one LF is appended so the last line is processed, and "master.sys" is removed.
    ''' Each line is then handled at its first "--". The result always ends with LF.
    ''' </summary>
    Public Shared Function getSqlInjection(ByVal lKind As Integer, ByVal lSql As String) As String
        Dim oSb As New StringBuilder
        Dim lineText As String = ""
        Dim safeComment As String
        Dim xj As Integer
        Dim pos As Integer = 1
        Dim lineEnd As Integer = 1
        Dim commentPart As String
        Dim quoteCnt As Integer
        'convert "--'" to"--"

        If InStr(lSql, "--") = 0 Then Return lSql

        lSql = common.getReplace(lSql, vbTab, " ")
        lSql = common.getReplace(lSql, vbCrLf, vbLf)
        lSql = common.getReplace(lSql, vbCr, vbLf) & vbLf
        lSql = common.getReplace(lSql, "master.sys", "")
        Do
            lineEnd = InStr(pos, lSql, vbLf)
            If lineEnd = 0 Then
                Exit Do
            End If
            lineText = Mid(lSql, pos, lineEnd - pos)

            ' pos is reused here for the position of "--" within the line. It is set back to the
            ' next line's start at the bottom of the loop, which keeps the scan going.
            pos = InStr(lineText, "--")

            If pos > 0 Then

                Select Case lKind
                    Case 0
                        ' With lKind 0 the comment is cut unless a quote follows it and an odd
                        ' number of quotes precede it, meaning the dashes sit inside a string
                        ' literal. In "select 'a--b'" one quote precedes the dashes, so the line
                        ' is kept. In "x -- it's" none precede them, so the comment is cut.
                        If InStr(Mid(lineText, pos + 1), "'") = 0 Then
                            'remove only
                            lineText = Mid(lineText, 1, pos - 1)
                        Else
                            quoteCnt = 0
                            For xj = 1 To pos - 1
                                If Mid(lineText, xj, 1) = "'" Then
                                    quoteCnt += 1
                                End If
                            Next
                            If (quoteCnt Mod 2) = 0 Then
                                lineText = Mid(lineText, 1, pos - 1)
                            End If
                        End If
                    Case Else
                        ' Any other lKind keeps the comment text but turns each ";" in it into
                        ' ",".
                        commentPart = Mid(lineText, pos)
                        safeComment = common.getReplace(commentPart, ";", ",")
                        lineText = Mid(lineText, 1, pos - 1) & safeComment
                End Select
            End If
            oSb.Append(lineText).Append(vbLf)
            pos = lineEnd + 1
        Loop
        Return oSb.ToString
    End Function
    Public Shared Function getSqlInjection(ByVal lSql As String) As String
        Return getSqlInjection(0, lSql)
    End Function
    Public Shared Function clearSqlInjection(ByVal lSql As String) As String
        Return clearSqlInjection(1, lSql)
    End Function

    Public Shared Function getSqlselfVar(ByVal lSql As String) As String
        Dim vals, parms As String()
        Dim parmCnt As Integer
        ' The parameter, value and count outputs are discarded; only the returned string is passed
        ' on.
        Return getSqlselfVar(lSql, parms, vals, parmCnt)
    End Function
End Class
