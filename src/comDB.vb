' Opens SQL queries into shared DataSets and keeps three kinds of cache: scalar answers keyed by a
' SHA hash of the SQL, per-kind rings of up to gTblDupBig full tables, and per-kind lists of SQL
' text gathered for batch use. Each opening path calls tableReaderOpen and, if it succeeds,
' tableOpenItem, which fills the DataSet through an adapter (dbMode 0 to 2) or a web query (dbMode
' 3) and retries on deadlocks. tableOpen can then reshape the filled table: SQL containing "
' sysrev" is transposed, and SQL containing " syscol" is folded into side-by-side column groups by
' tableOpenItemInsert. All state is Shared, so a call that reuses a TblSet index or a table name
' in DBSet(lDb).DS overwrites what an earlier call left there.
Option Compare Text
Partial Public Class comDB
    ''' <summary>
    ''' Largest per-kind entry count seen so far across all kinds; the shared cache arrays grow by
    ''' 20 slots whenever it reaches a multiple of 20.
    ''' </summary>
    Public Shared gTblDupMax As Integer
    ''' <summary>
    ''' Trimmed SQL of each cached table, indexed by kind (0 to 3) and slot; under Option Compare
    ''' Text the = match against it ignores case.
    ''' </summary>
    Public Shared gTblDupSql(3, 20) As String
    ''' <summary>
    ''' Cached results matching gTblDupSql slot for slot; a set reOpen flag makes the next lookup
    ''' query again into the same slot.
    ''' </summary>
    Public Shared gTblRtnTable(3, 20) As rtnTableCls
    ''' <summary>
    ''' Scalar results from tableReadData keyed by the SHA hash of their SQL; created on first use.
    ''' </summary>
    Public Shared gTabReadList As Collection
    Public Shared DBSet(5) As DBCls
    ''' <summary>
    ''' Reader state per DataSet index; tableReadData uses 199 and tableOpenTableDup uses 500 to 699
    ''' (500 + 50 × kind + slot).
    ''' </summary>
    Public Shared TblSet(700) As TableCls
    ''' <summary>
    ''' tableOpenItem shows a read error only while this is 0.
    ''' </summary>
    Public Shared DBshowMsg As Integer '是否顯示資料庫錯誤 對提升資料庫錯誤隱藏用
    ''' <summary>
    ''' Set to 1 by tableOpenItem when a web query returns an #err# reply.
    ''' </summary>
    Public Shared gClearDBMk As Integer

    ''' <summary>
    ''' Returns the trimmed first cell of the first row for a SQL statement, answering repeats from
    ''' gTabReadList. The key is the SHA hash of the exact SQL text, so differences in spacing or
    ''' case produce separate entries. Opening always uses DataSet index 199, replacing whatever
    ''' another caller left there. A failed or empty query returns an empty string and is not
    ''' cached, so it runs again next time.
    ''' </summary>
    Public Shared Function tableReadData(ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As String
        '先思考後動手
        Dim rtnData As String
        Dim keyVal As String
        '------------------------------------------
        '2015-05-28
        keyVal = common.getEncryptSha(lSql)
        '------------------------------------------
        If IsNothing(gTabReadList) Then
            gTabReadList = New Collection
        End If

        If gTabReadList.Contains(keyVal) Then
            Return gTabReadList(keyVal)
        Else
            If tableOpen(lDb, 199, lSql, lTable) Then
                ' In the adapter modes a nonzero tableOpen result means at least one row was
                ' filled, so Rows(0) exists; appending "" turns a DBNull cell into an empty string
                ' before Trim.
                rtnData = Trim(tableGetSource(199).Rows(0).Item(0) & "")
                gTabReadList.Add(rtnData, keyVal)
                Return rtnData
            Else
                Return ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Entries in use per kind.
    ''' </summary>
    Public Shared gTblDupCnt(3) As Integer
    ''' <summary>
    ''' Slot last written per kind; it drives the rotation once the kind is full.
    ''' </summary>
    Public Shared gTblDupPos(3) As Integer
    ''' <summary>
    ''' All SQL collected for a kind's batch, each statement followed by ";;;;;".
    ''' </summary>
    Public Shared gTblAllSql(3) As String
    ''' <summary>
    ''' Filled identically to gTblAllSql by tableOpenMultiInsert; both are emptied by
    ''' tableOpenMultiInit.
    ''' </summary>
    Public Shared gTblAllNewSql(3) As String
    ''' <summary>
    ''' Slots per kind before rotation; it also spaces the TblSet indexes, so four kinds of 50 fit
    ''' from 500 up to 699.
    ''' </summary>
    Public Shared gTblDupBig As Integer = 50
    ''' <summary>
    ''' Marks the cached entry for this trimmed SQL in the given kind so the next tableOpenTableDup
    ''' call re-runs the query into the same slot instead of returning the cached table. Only the
    ''' first matching slot is marked, and the return value is -1 whether or not a match was found.
    ''' </summary>
    Public Shared Function tableOpenReopen(lKind As Integer, ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As Integer

        Dim k As Integer

        tableOpenReopen = -1
        lSql = Trim(lSql)
        For k = 0 To gTblDupCnt(lKind) - 1
            If gTblDupSql(lKind, k) = lSql Then
                gTblRtnTable(lKind, k).reOpen = 1
                Exit Function
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns only the DataTable of the entry; table is assigned only when tableReaderOpen
    ''' succeeded.
    ''' </summary>
    Public Shared Function tableOpenDup(ByVal lKind As Integer, ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As DataTable
        Return tableOpenTableDup(lKind, lDb, lSql, lTable).table
    End Function

    ''' <summary>
    ''' Uses cache kind 0.
    ''' </summary>
    Public Shared Function tableOpenTableDup(ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As rtnTableCls
        Return tableOpenTableDup(0, lDb, lSql, lTable)
    End Function
    ''' <summary>
    ''' Returns a cached result for the trimmed SQL within one cache kind, opening it into a private
    ''' DataSet on a miss. A hit whose reOpen flag is clear is returned as is; a flagged hit is
    ''' refilled in its own slot. New SQL takes the next free slot until gTblDupBig slots are used,
    ''' then the slot after gTblDupPos in rotation. The entry is returned even when opening fails,
    ''' leaving its table unassigned.
    ''' </summary>
    Public Shared Function tableOpenTableDup(lKind As Integer, ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As rtnTableCls
        Dim k, idx As Integer
        Dim tblCls As TableCls
        idx = -1
        '------------------------------------------------------
        lSql = Trim(lSql)
        '------------------------------------------------------
        '無法退回錯誤
        '隨時把訊息洗掉
        setDBMsg("")
        For k = 0 To gTblDupCnt(lKind) - 1
            If gTblDupSql(lKind, k) = lSql Then
                idx = k
                ' reOpen is tested as a Boolean, so any nonzero value forces a refill.
                If gTblRtnTable(lKind, k).reOpen Then
                    Exit For
                Else
                    Return gTblRtnTable(lKind, k)
                End If
            End If
        Next
        If idx < 0 Then
            ' While fewer than gTblDupBig slots are used in this kind, the new SQL takes slot
            ' gTblDupCnt.
            If gTblDupCnt(lKind) < gTblDupBig Then
                If gTblDupMax <= gTblDupCnt(lKind) Then
                    ' Example: when a kind reaches 20 entries, gTblDupMax becomes 20 and both
                    ' arrays get upper bound 40 before slot 20 is written; ReDim Preserve may
                    ' change only the last dimension, which is the one grown. At 0 the arrays are
                    ' resized to their existing bound of 20.
                    gTblDupMax = gTblDupCnt(lKind) : If gTblDupMax Mod 20 = 0 Then ReDim Preserve gTblDupSql(3, gTblDupMax + 20) : ReDim Preserve gTblRtnTable(3, gTblDupMax + 20)
                End If
                gTblDupPos(lKind) = gTblDupCnt(lKind)
                gTblDupCnt(lKind) += 1
            Else
                '現時位置比較
                If gTblDupPos(lKind) + 1 >= gTblDupBig Then
                    gTblDupPos(lKind) = 1
                Else
                    gTblDupPos(lKind) += 1
                End If
            End If
            idx = gTblDupPos(lKind)
        End If
        gTblDupSql(lKind, idx) = lSql
        ' A refill starts from a new rtnTableCls object rather than the flagged one.
        gTblRtnTable(lKind, idx) = New rtnTableCls
        tblCls = New TableCls

        '不要動用真正的table
        Dim tIdx As Integer
        ' Keeps these readers apart from the low TblSet indexes: kind 2 slot 7 gives 500 + 100 + 7
        ' = 607, and kind 3 slot 49 gives 699, the top of TblSet(700).
        tIdx = 500 + gTblDupBig * lKind + idx
        ' Each entry owns its DataSet so tableOpenItem fills it instead of DBSet(lDb).DS; after a
        ' deadlock retry, though, tableOpenItem hands back DBSet(lDb).DS through its ByRef
        ' argument.
        gTblRtnTable(lKind, idx).ds = New DataSet
        Try
            If tableReaderOpen(lDb, tblCls, tIdx, lSql, lTable) Then
                tableOpenItem(lDb, gTblRtnTable(lKind, idx).ds, tblCls, tIdx, lSql, lTable)
                gTblRtnTable(lKind, idx).table = gTblRtnTable(lKind, idx).ds.Tables(tblCls.tableid)
                gTblRtnTable(lKind, idx).tableId = tblCls.tableid
            End If
            Return gTblRtnTable(lKind, idx)
        Catch ex As Exception
            ' The connection string passes through common.hideParm before it is shown.
            showDBMessage("tableReaderOpen Err 2:" & ex.ToString & "> " & Format(lDb) & " > " & common.hideParm(DBSet(lDb).connect) & "   >   " & lSql & "  (" & lTable & ")")
        End Try
        Return gTblRtnTable(lKind, idx)
    End Function
    ''' <summary>
    ''' Starts a new batch for one kind: with the counters reset, earlier cached SQL of that kind is
    ''' no longer found and its slots are reused from 0. The resize keeps 20 slots above gTblDupMax
    ''' for every kind.
    ''' </summary>
    Public Shared Sub tableOpenMultiInit(lKind As Integer)
        ReDim Preserve gTblDupSql(3, gTblDupMax + 20)
        ReDim Preserve gTblRtnTable(3, gTblDupMax + 20)
        gTblDupCnt(lKind) = 0
        gTblDupPos(lKind) = 0
        gTblAllSql(lKind) = ""
        gTblAllNewSql(lKind) = ""
    End Sub
    Public Shared Sub tableOpenMultiInsert(lSql As String)
        ' Uses kind 0.
        tableOpenMultiInsert(0, lSql)
    End Sub
    ''' <summary>
    ''' Records SQL for a later batch in both lists. SQL already listed (compared ignoring case) is
    ''' skipped, as is SQL for which comIO.getDataFile already returns data for this kind.
    ''' </summary>
    Public Shared Sub tableOpenMultiInsert(lKind As Integer, lSql As String)
        '快取需要 sql同時作同名檔案
        If InStr(gTblAllSql(lKind), lSql & ";;;;;", CompareMethod.Text) = 0 AndAlso
            Len(comIO.getDataFile(lKind, lSql, "")) = 0 Then
            gTblAllSql(lKind) &= lSql & ";;;;;"
            gTblAllNewSql(lKind) &= lSql & ";;;;;"
        End If
    End Sub
    Public Shared Sub tableOpenMultiTable(lKind As Integer)


    End Sub
    ''' <summary>
    ''' Opens SQL into DBSet(lDb).DS at TblSet index lDsIdx after getPreChangeSql rewrites it, then
    ''' reshapes the filled table for sysrev and syscol queries. Errors do not propagate: the
    ''' handler keeps the first error text in common.sErrStr and resumes at the next statement, so a
    ''' failure inside a reshape can leave a partly built table. The result is 0 unless
    ''' tableOpenItem reported success.
    ''' </summary>
    Public Shared Function tableOpen(ByVal lDb As Integer, ByVal lDsIdx As Integer, ByVal lSql As String, ByVal lTable As String) As Integer
        'lTable ="" 資料源和目的源一樣
        On Error GoTo errTrap ' 如果發生錯誤則處理錯誤
        tableOpen = 0
        'open 一個同時關閉

        TblSet(lDsIdx) = New TableCls
        lSql = getPreChangeSql(lSql)
        '這裏會有 reconn 所以要重新取
        If tableReaderOpen(lDb, TblSet(lDsIdx), lDsIdx, lSql, lTable) Then
            tableOpen = tableOpenItem(lDb, DBSet(lDb).DS, TblSet(lDsIdx), lDsIdx, lSql, lTable)
            If tableOpen <> 0 Then
                'sysrev 指令
                'sysCol指令
                If InStr(1, lSql, " sysrev", CompareMethod.Text) > 0 OrElse
                    InStr(1, lSql, " syscol", CompareMethod.Text) > 0 Then
                    getTmpTable("new")

                    ' Transpose: each source column except sysrev becomes a row whose sysfldid is
                    ' the lower-cased column name, and each source row becomes a column fld01,
                    ' fld02 and so on. Example: columns a, b and sysrev over three rows give rows
                    ' "a" and "b" with fld01 to fld03; the trailing sysrev column is added but not
                    ' filled.
                    If InStr(1, lSql, " sysrev", CompareMethod.Text) > 0 Then

                        Dim srcTable As DataTable
                        Dim srcRow, destRow As DataRow
                        Dim idx As Integer
                        Dim rList(,) As String
                        Dim rcnt As Integer
                        Dim destTable As DataTable
                        Dim j1, rowm As Integer
                        Dim colArr() As String
                        Dim sCol As String
                        srcTable = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)

                        destTable = New DataTable
                        '每一個資料列轉置
                        ReDim rList(srcTable.Columns.Count + 3, srcTable.Rows.Count + 10)
                        rowm = 0
                        ReDim colArr(srcTable.Columns.Count + 1)
                        For idx = 0 To srcTable.Columns.Count - 1
                            sCol = LCase(srcTable.Columns(idx).ColumnName)
                            '欄位轉置目的欄位第一欄為欄位名稱
                            Select Case sCol
                                Case "sysrev"
                                    Continue For
                            End Select
                            rowm += 1
                            rList(rowm, 0) = sCol
                            colArr(rowm) = sCol
                        Next
                        rcnt = 0
                        destTable.Columns.Add("sysfldid", GetType(String))
                        For Each srcRow In srcTable.Rows
                            rcnt += 1
                            ' The "00" format gives fld01 to fld99, then fld100 onward.
                            destTable.Columns.Add("fld" & Format(rcnt, "00"), GetType(String))
                            For j1 = 1 To rowm
                                rList(j1, rcnt) = srcRow.Item(colArr(j1))
                            Next
                        Next
                        destTable.Columns.Add("sysrev", GetType(Long))

                        For j1 = 1 To rowm
                            destRow = destTable.NewRow

                            ' Index 0 fills sysfldid and 1..rcnt fill the fld columns, in the
                            ' order they were added.
                            For idx = 0 To rcnt
                                destRow.Item(idx) = rList(j1, idx)
                            Next
                            destTable.Rows.Add(destRow)
                        Next
                        destTable.AcceptChanges()
                        '原來的表格換掉
                        If DBSet(lDb).DS.Tables.Contains(TblSet(lDsIdx).tableid) Then
                            DBSet(lDb).DS.Tables.Remove(TblSet(lDsIdx).tableid)
                        End If
                        destTable.TableName = TblSet(lDsIdx).tableid
                        DBSet(lDb).DS.Tables.Add(destTable)

                    ElseIf InStr(1, lSql, " syscol", CompareMethod.Text) > 0 Then
                        Dim srcRow, destRow As DataRow
                        Dim idx, blockRows, colSets, cnt2 As Integer
                        Dim rList(,) As String
                        Dim srcTable As DataTable
                        Dim destTable As DataTable
                        Dim rowm, rcnt As Integer
                        Dim colcnt, keyCols As Integer '欄數拆開
                        Dim sCol As String

                        srcTable = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)
                        If srcTable.Rows.Count > 0 Then
                            colSets = CInt(srcTable.Rows(0).Item("syscol"))
                        End If
                        If colSets >= 100 Then
                            keyCols = CInt(colSets / 100)
                            colSets = (colSets Mod 100)
                        End If
                        ' Zero or negative values mean one group; colSets stays 0 when the source
                        ' has no rows, so that case also gets one group.
                        If colSets <= 1 Then
                            colSets = 1
                        End If

                        destTable = New DataTable
                        '每一個資料列轉置
                        rowm = srcTable.Columns.Count - 1
                        rcnt = 0
                        ' Headings repeat every non-syscol column per group: the first group keeps
                        ' the plain lower-cased name and later groups add 02, 03 and so on, e.g.
                        ' name, name02, name03.
                        For colcnt = 1 To colSets
                            For idx = 0 To srcTable.Columns.Count - 1
                                sCol = LCase(srcTable.Columns(idx).ColumnName)
                                '欄位轉置目的欄位第一欄為欄位名稱
                                Select Case sCol
                                    Case "syscol"
                                        Continue For
                                End Select
                                rcnt += 1
                                If colcnt = 1 Then
                                    destTable.Columns.Add(sCol, GetType(String))
                                Else
                                    destTable.Columns.Add(sCol & Format(colcnt, "00"), GetType(String))
                                End If
                            Next
                        Next

                        ' Buffer for the current block, one row per source row and rowm value
                        ' columns.
                        ReDim rList(srcTable.Rows.Count, rowm)
                        Dim rowKey As String, lastKey As String
                        For Each srcRow In srcTable.Rows
                            rowKey = ""
                            ' Key columns are counted from index 1, so column 0 is never part of
                            ' the key.
                            For idx = 1 To keyCols
                                rowKey &= Trim(srcRow.Item(idx))
                            Next
                            For idx = 1 To cnt2
                                destRow = destTable.NewRow
                                For colcnt = 1 To rcnt
                                    destRow.Item(colcnt - 1) = rList(idx, colcnt)

                                Next
                                destTable.Rows.Add(destRow)
                            Next
                            '處理顯示
                            If keyCols > 0 Then
                                ' A change in the key columns flushes the rows collected so far as
                                ' one block. The first row never flushes because blockRows is still 0.
                                If rowKey <> lastKey AndAlso blockRows > 0 Then
                                    tableOpenItemInsert(destTable, rList, rowm, colSets, blockRows)
                                    ReDim rList(srcTable.Rows.Count, rowm)
                                    blockRows = 0
                                End If

                                lastKey = rowKey
                            End If
                            '資料進入
                            For idx = 1 To rowm
                                ' Values come from source columns 1 to rowm into 0-based buffer
                                ' columns, so column 0 is the one left out; data and headings line
                                ' up only when syscol is the first column.
                                rList(blockRows, idx - 1) = srcRow.Item(idx)
                            Next
                            blockRows += 1
                        Next
                        ' Flushes the last block; with keyCols 0 every row falls into this single
                        ' block.
                        If blockRows > 0 Then
                            tableOpenItemInsert(destTable, rList, rowm, colSets, blockRows)
                        End If
                        '原來的表格換掉
                        If DBSet(lDb).DS.Tables.Contains(TblSet(lDsIdx).tableid) Then
                            DBSet(lDb).DS.Tables.Remove(TblSet(lDsIdx).tableid)
                        End If
                        destTable.TableName = TblSet(lDsIdx).tableid
                        DBSet(lDb).DS.Tables.Add(destTable)
                    End If
                End If
            End If
        End If
        Exit Function
errTrap:
        ' Keeps only the first error text for the caller, then resumes after the failing
        ' statement.
        If Len(common.sErrStr) = 0 Then
            common.sErrStr = Err.Description
        End If
        Resume Next
    End Function

    ''' <summary>
    ''' Writes lCurRow buffered rows into lDestTable as lColNum groups side by side, filling down
    ''' one group before starting the next. Each output row holds lFldCnt × lColNum cells in
    ''' destination column order. Example: 7 rows in 3 groups give 3 output rows; rows 0–2 go to
    ''' group 1, 3–5 to group 2 and row 6 to group 3, which stays empty in the last two output rows.
    ''' Errors are shown in a message box and skipped.
    ''' </summary>
    Public Shared Sub tableOpenItemInsert(ByRef lDestTable As DataTable, lVal(,) As String, lFldCnt As Integer, lColNum As Integer, lCurRow As Integer)
        Dim k, j As Integer
        On Error GoTo errTrap ' 如果發生錯誤則處理錯誤
        Dim newRow As DataRow
        Dim nFldCnt, nColCnt, nExpCnt, nExpPos As Integer
        Dim rVal(,) As String


        nFldCnt = lFldCnt * lColNum
        '欄數只有一欄 不須巡欄
        nColCnt = 1
        nExpPos = 0
        ' Ceiling division: Int((7 + 3 - 1) / 3) = 3 output rows.
        nExpCnt = Int((lCurRow + lColNum - 1) / lColNum)
        ReDim rVal(lCurRow, lFldCnt * lColNum)
        For j = 0 To lCurRow - 1
            For k = 0 To lFldCnt - 1
                ' Group nColCnt starts at cell (nColCnt - 1) × lFldCnt.
                rVal(nExpPos, (nColCnt - 1) * lFldCnt + k) = lVal(j, k)
            Next
            nExpPos += 1
            If nExpPos >= nExpCnt Then
                nColCnt += 1
                nExpPos = 0
            End If
        Next
        For j = 0 To nExpCnt - 1
            newRow = lDestTable.NewRow
            For k = 0 To nFldCnt - 1
                newRow.Item(k) = rVal(j, k)
            Next
            lDestTable.Rows.Add(newRow)
        Next
        ' The added rows are marked unchanged, so they are not pending inserts.
        lDestTable.AcceptChanges()

        Exit Sub
errTrap:
        MsgBox(Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' Opens like tableOpen but without getPreChangeSql or the sysrev and syscol reshaping, and it
    ''' returns tableGetSource for the index whether or not opening succeeded.
    ''' </summary>
    Public Shared Function tableGet(ByVal lDb As Integer, ByVal lDsIdx As Integer, ByVal lSql As String, ByVal lTable As String) As DataTable
        'lTable ="" 資料源和目的源一樣

        TblSet(lDsIdx) = New TableCls
        If tableReaderOpen(lDb, TblSet(lDsIdx), lDsIdx, lSql, lTable) Then
            tableOpenItem(lDb, DBSet(lDb).DS, TblSet(lDsIdx), lDsIdx, lSql, lTable)
        End If
        Return tableGetSource(lDsIdx)

    End Function
    ''' <summary>
    ''' DateTime ticks are 100 ns, so dividing by 10,000,000 turns a tick difference into seconds.
    ''' </summary>
    Public Shared tickBase As Long = 10000000
    ''' <summary>
    ''' Fills the table named by lTableCls.tableid into lDs by the mode tableReaderOpen chose; the
    ''' adapter modes return -1 (True) when rows were filled and 0 otherwise. Mode 5 and any
    ''' unlisted mode return 0. The loop serves only deadlock retries; every other path leaves it
    ''' after one pass.
    ''' </summary>
    Public Shared Function tableOpenItem(ByVal lDB As Integer, ByRef lDs As DataSet, ByRef lTableCls As TableCls, ByRef lDsIdx As Integer, ByVal lSql As String, ByVal lTable As String) As Integer
        Dim retryCnt As Integer
        Dim startTicks As Long
        retryCnt = 0
        startTicks = Now.Ticks
        While True
            ' Each attempt clears the message and records the SQL in common.curSql, or an empty
            ' string when lSql is Nothing.
            setDBMsg("")
            If lSql IsNot Nothing Then
                common.curSql = lSql
            Else
                common.curSql = ""
            End If
            Try
                With lTableCls
                    Select Case .dbMode
                        Case 0, 1
                            Try
                                ' Removal looks in DBSet(lDB).DS, not lDs, and ignores failures.
                                If DBSet(lDB).DS.Tables.Contains(.tableid) Then
                                    DBSet(lDB).DS.Tables.Remove(.tableid)
                                End If
                            Catch ex As Exception
                            End Try
                            .reader1.Fill(lDs, .tableid)
                            ' The connection is closed and the adapter dropped after Fill, so a
                            ' TableCls serves one fill.
                            .conn1.Close()
                            .reader1 = Nothing
                            If lDs.Tables.Contains(.tableid) Then
                                If lDs.Tables(.tableid).Rows.Count > 0 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Case 2
                            ' Unlike modes 0 and 1, no table of the same name is removed first.
                            .reader2.Fill(lDs, .tableid)
                            .conn2.Close()
                            .reader2 = Nothing
                            If lDs.Tables.Contains(.tableid) Then
                                If lDs.Tables(.tableid).Rows.Count > 0 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Case 3
                            Dim tmpFile As String
                            Dim sSql() As String
                            Dim bData()() As Byte
                            Dim useDataFile As Integer
                            '新增資料回傳表格
                            '------------------------------------------
                            ReDim sSql(3)
                            ReDim bData(0)
                            tmpFile = common.getRandom(6) & ".xml"

                            useDataFile = comIO.checkDupTable(lTable)
                            sSql(1) = lSql
                            sSql(2) = lTable
                            sSql(3) = "1"
                            Dim xmlAllDoc As String = ""
                            ' For tables flagged by checkDupTable, the stored data file is used
                            ' first. A web query runs only when the file is empty, and its reply
                            ' is saved unless it is an #err# reply.
                            If useDataFile Then
                                xmlAllDoc = comIO.getDataFile(1, lSql, lTable)
                                If Len(xmlAllDoc) = 0 Then
                                    xmlAllDoc = webQuery(lDB, 1, sSql, bData)
                                    If InStr(xmlAllDoc, "#err#", CompareMethod.Text) = 0 Then comIO.setDataFile(1, lSql, lTable, xmlAllDoc)
                                End If
                            Else
                                ' The tag with user, unit, program, function and timeout is added
                                ' only when the connection string lacks xmlsvr.jsp, and never on
                                ' the data-file path.
                                If InStr(1, DBSet(lDB).connect, "xmlsvr.jsp", CompareMethod.Text) = 0 Then
                                    sSql(1) &= common.sRtnMark & " /* uid:" & common.sUserid & " unit:" & common.sUserOrg & " pgmid:" & common.gPgmId & " funid:" & common.gPgmFunid & " timeout:" & Format(getTimeOut(DBTimeOut)) & " */"
                                End If
                                xmlAllDoc = webQuery(lDB, 1, sSql, bData)
                            End If
                            ' Any reply containing #err#, from the data file or the web, fails the
                            ' call.
                            If InStr(xmlAllDoc, "#err#", CompareMethod.Text) = 0 Then
                                Return webQueryAppend(lDB, xmlAllDoc, lDs, lTableCls, lSql, lTable)
                            Else
                                Dim msg As String
                                msg = common.getCmdItem("#err#", xmlAllDoc)
                                ' Unit mode 21 skips the message but still stores it and sets
                                ' gClearDBMk.
                                Select Case common.sUnitMode
                                    Case 21
                                    Case Else
                                        showDBMessage("資料庫錯誤:" & msg & ">>" & lSql & ":" & Format(lDB) & ":" & common.hideParm(DBSet(lDB).connect))
                                End Select
                                setDBMsg(msg)
                                gClearDBMk = 1
                                Return 0
                            End If
                        Case 5

                    End Select
                End With
            Catch ex As Exception
                Dim sErr As String
                sErr = ex.ToString
                '確定是死結
                If InStr(sErr, "死結", CompareMethod.Text) > 0 OrElse
                    InStr(1, sErr, "deadlock", CompareMethod.Text) > 0 Then
                    ' A deadlock is detected only from the exception text. Up to six retries run
                    ' (retryCnt 0 through 5); after that the error falls through to the message below.
                    If retryCnt <= 5 Then
                        retryCnt += 1
                        Dim waitUnits As Long
                        ' Elapsed seconds since the first attempt, capped at 60, so the value
                        ' passed to setSleep grows with time spent and is at most 65.
                        waitUnits = (Now.Ticks - startTicks) / tickBase
                        If waitUnits > 60 Then waitUnits = 60
                        setSleep(waitUnits + 5)
                        ' The retry starts from a new TableCls at the same index; because lDs and
                        ' lTableCls are ByRef, the caller then sees DBSet(lDB).DS and the new
                        ' TblSet entry instead of what it passed.
                        TblSet(lDsIdx) = New TableCls
                        tableReaderOpen(lDB, TblSet(lDsIdx), lDsIdx, lSql, lTable)
                        lDs = DBSet(lDB).DS
                        lTableCls = TblSet(lDsIdx)

                        '進行換TableCls
                        Continue While
                    End If
                ElseIf retryCnt > 0 Then
                    ' Reached only when a later attempt fails with a non-deadlock error after at
                    ' least one deadlock retry; running out of retries sends no mail.
                    comMail.insertMail(0, common.sSmtpMail,
                               common.sSmtpName,
                               "support@vendor.example",
                               "", "deadlock (open End)", common.sUserid & ":" & common.gPgmId & ":" & Format(retryCnt) & " (" & Format((Now.Ticks - startTicks) / tickBase) & ") " & ex.ToString & common.sRtnMark & lSql & common.sRtnMark & ":" & common.gPgmId & ":" & common.hideParm(common.sCommand) & common.sRtnMark & getVer, "")
                    ' A second mail goes only in unit mode 1, when DBSet(1)'s connection string
                    ' contains the text tested here.
                    If common.sUnitMode = 1 Then
                        If InStr(1, DBSet(1).connect, "mojst1") > 0 Then
                            comMail.insertMail(0,
                                       common.sUserMail,
                                       common.sUserName,
                                       "dba@client.example",
                                       "", "deadlock (open End)", common.sUserid & ":" & common.gPgmId & ":" & Format(retryCnt) & " (" & Format((Now.Ticks - startTicks) / tickBase) & ") " & ex.ToString & common.sRtnMark & lSql & common.sRtnMark & ":" & common.gPgmId & ":" & common.hideParm(common.sCommand) & common.sRtnMark & getVer, "")
                        End If
                    End If
                End If
                ' The error text is stored through setDBMsg inside the message, which is shown
                ' only while DBshowMsg is 0.
                If DBshowMsg = 0 Then
                    showDBMessage("資料讀取錯誤:" & common.sRtnMark & setDBMsg(ex.ToString) & " :" & lSql)
                End If
                Exit While
            End Try
            Exit While
        End While
        Return 0
    End Function
    ''' <summary>
    ''' Passed through getTimeOut into the tag added to web queries.
    ''' </summary>
    Public Shared DBTimeOut As Integer
End Class
