Imports System.Text
Imports Xunit
Imports garvavan.com

'comDB 經 DB mode 3 到 XmlSvr 替身的工作 (D1-D4, D6, D9, D10, D16-D18, F3, F5)
Public Class DatabaseTests
    Public Sub New()
        Setup.Start()
    End Sub

    ''' <summary>
    ''' Inserts one stl29 row per word, each with word1 甲 and word2 set to the word. cnt is 3 plus
    ''' the word's position, so Words(71, "a", "b", "c") writes cnt 3, 4 and 5. Every insert must
    ''' report exactly one affected row, and the tests give each one its own kinds value so their
    ''' rows don't mix.
    ''' </summary>
    Private Shared Sub Words(kinds As Integer, ParamArray w() As String)
        For i As Integer = 0 To w.Length - 1
            Assert.Equal(1, comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (" & kinds & ",N'甲',N'" & w(i) & "'," & (3 + i) & ")"))
        Next
    End Sub

    ''' <summary>
    ''' Opens slot 5 and walks it with the cursor calls. It then checks reading by column name, slot
    ''' existence, empty and failing opens, the null-date value, and the two reshaped layouts
    ''' produced when the select list carries a sysrev or a syscol column.
    ''' </summary>
    <Fact>
    Public Sub D1_OpenAndWalk()
        Words(71, "a", "b", "c")
        ' A nonzero return means the query produced rows. The slot number 5 is how every later
        ' cursor and source call addresses this result.
        Assert.NotEqual(0, comDB.tableOpen(1, 5, "select word1,word2,cnt from stl29 where kinds=71 order by word2", "stl29"))
        ' The expected a,b,c sequence shows the walk starts at the first row. It stops once
        ' getTableEOF turns nonzero after setTableRowNext passes the last row.
        comDB.setTableRow(5)
        Dim seen As New List(Of String)
        Do While comDB.getTableEOF(5) = 0
            seen.Add(comDB.getTableRow(5)("word2"))
            comDB.setTableRowNext(5)
        Loop
        Assert.Equal({"a", "b", "c"}, seen)
        ' The loop left the cursor past the end, so it is rewound before reading row "a". cnt
        ' arrives as a Long (3L), not an Integer.
        comDB.setTableRowFirst(5)
        Assert.Equal("甲", comDB.getTableRow(5)("word1"))
        Assert.Equal(3L, comDB.getTableRow(5)("cnt"))
        Assert.True(comDB.tableExists(5))
        ' A slot that was never opened reports False instead of raising an error.
        Assert.False(comDB.tableExists(699))
        Assert.Equal(3, comDB.tableGet(1, 6, "select * from stl29 where kinds=71", "stl29").Rows.Count)
        ' An empty result returns 0 but still leaves stl29's schema in slot 6, which is why the
        ' next line can count its four columns.
        Assert.Equal(0, comDB.tableOpen(1, 6, "select * from stl29 where kinds=-1", "stl29"))
        Assert.Equal(4, comDB.tableGetSource(6).Columns.Count)
        ' On a failing query, tableOpenNoErr returns 0 and the server's message is kept for
        ' getDBMsg. The next line expects that message to name the missing table.
        Assert.Equal(0, comDB.tableOpenNoErr(1, 7, "select * from nosuchtable", ""))
        Assert.Contains("nosuchtable", comDB.getDBMsg())
        '空的日期欄為 1911/1/1
        comDB.executeSql("create table tmpd1 (d datetime)")
        ' The expected value shows that a null datetime read back through the query path arrives
        ' as 1911-01-01, not DBNull.
        comDB.executeSql("insert into tmpd1 (d) values (null)")
        Assert.Equal(New Date(1911, 1, 1), Setup.Query("select d from tmpd1").Rows(0)(0))
        '轉置: 每欄一列
        comDB.tableOpen(1, 8, "select word2, cnt, 0 sysrev from stl29 where kinds=71 order by word2", "")
        ' With a sysrev column, the result is transposed. Each source column becomes a row, with
        ' its name in sysfldid and the values of source rows 1 to 3 in fld01 to fld03. Row 0 is
        ' word2,a,b,c and row 1 is cnt,3,4,5, with the values as text.
        Dim rev As DataTable = comDB.tableGetSource(8)
        Assert.Equal({"sysfldid", "fld01", "fld02", "fld03", "sysrev"}, rev.Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName).ToArray)
        Assert.Equal({"word2", "a", "b", "c"}, rev.Rows(0).ItemArray.Take(4).Select(Function(x) CStr(x)).ToArray)
        Assert.Equal({"cnt", "3", "4", "5"}, rev.Rows(1).ItemArray.Take(4).Select(Function(x) CStr(x)).ToArray)
        '並排: 2 組欄位
        comDB.tableOpen(1, 9, "select 2 syscol, word2, cnt from stl29 where kinds=71 order by word2", "")
        ' With syscol 2, the three rows are spread over two column groups, and the second group's
        ' names get the suffix 02. Items fill the first group downward first: 3 rows over 2 groups
        ' gives 2 rows. So a and b sit in group one and c in group two, and row 1's second group
        ' stays empty.
        Dim col As DataTable = comDB.tableGetSource(9)
        Assert.Equal({"word2", "cnt", "word202", "cnt02"}, col.Columns.Cast(Of DataColumn).Select(Function(x) x.ColumnName).ToArray)
        Assert.Equal(2, col.Rows.Count)
        Assert.Equal({"a", "3", "c", "5"}, col.Rows(0).ItemArray.Select(Function(x) CStr(x)).ToArray)
        Assert.Equal({"b", "4"}, col.Rows(1).ItemArray.Take(2).Select(Function(x) CStr(x)).ToArray)
    End Sub

    ''' <summary>
    ''' Contrasts cached and fresh reads. tableOpenDup and tableReadData keep serving the old values
    ''' after an update. tableOpenReopen refreshes the Dup cache, and tableOpenTable always sees the
    ''' current data.
    ''' </summary>
    <Fact>
    Public Sub D2_CachedReads()
        Words(72, "x")
        Dim sql As String = "select word2,cnt from stl29 where kinds=72"
        ' The value is cnt 3, because Words gives its first word 3 plus position 0.
        Dim t1 As DataTable = comDB.tableOpenDup(0, 1, sql, "stl29")
        Assert.Equal(3L, t1.Rows(0)("cnt"))
        comDB.executeSql("update stl29 set cnt=8, word2=N'y' where kinds=72")
        ' The same DataTable instance comes back after the update, so the second call answers from
        ' its cache without running the query again.
        Assert.Same(t1, comDB.tableOpenDup(0, 1, sql, "stl29"))
        ' A return of -1 means the reopen succeeded. It also replaces the cached table, which is
        ' why the next Dup read sees cnt 8.
        Assert.Equal(-1, comDB.tableOpenReopen(0, 1, sql, "stl29"))
        Assert.Equal(8L, comDB.tableOpenDup(0, 1, sql, "stl29").Rows(0)("cnt"))
        ' Returns both the table and an identifier; the test expects identifiers beginning with
        ' tbl5.
        Dim rt As comDB.rtnTableCls = comDB.tableOpenTableDup(1, sql & " and cnt=8", "stl29")
        Assert.Equal("y", rt.table.Rows(0)("word2"))
        Assert.StartsWith("tbl5", rt.tableId)
        Assert.Equal("y", comDB.tableReadData(1, "select word2 from stl29 where kinds=72", "stl29"))
        comDB.executeSql("update stl29 set word2=N'z' where kinds=72")
        ' The second read still gives y after the update to z, because tableReadData answers the
        ' identical query from its cache.
        Assert.Equal("y", comDB.tableReadData(1, "select word2 from stl29 where kinds=72", "stl29"))
        Assert.Equal("z", comDB.tableOpenTable(1, sql, "stl29").table.Rows(0)("word2"))
        ' A query with no rows still carries stl29's four columns. A failing query gives an empty
        ' table rather than Nothing or an error.
        Assert.Equal(4, comDB.tableOpenTable(1, "select * from stl29 where 0=1", "stl29").table.Columns.Count)
        Assert.Equal(0, comDB.tableOpenTable(1, "select * from nosuchtable", "").table.Rows.Count)
    End Sub

    ''' <summary>
    ''' Round-trips a blob row through stv01 and checks key discovery and key WHERE text. It then
    ''' updates by old row and by WHERE text, deletes, and checks that quoting never changes the
    ''' caller's row and that null or missing keys are handled.
    ''' </summary>
    <Fact>
    Public Sub D3_WriteRowBack()
        ' Uses byte values 1 to 255, so every nonzero byte is stored and compared.
        Dim blob() As Byte = Enumerable.Range(1, 255).Select(Function(x) CByte(x)).ToArray
        IO.File.WriteAllBytes(Setup.WorkFile("d3.bin"), blob)
        comDB.tableOpen(1, 10, "select * from stv01 where 0=1", "stv01")
        ' The 0=1 open yields a schema-only table, used here only to make a correctly typed new
        ' row.
        Dim r As DataRow = comDB.tableGetSource(10).NewRow
        r("pgmid") = "d3.exe"
        r("ver") = "1.0"
        comDB.imageFileSave(2, r, "content1", Setup.WorkFile("d3.bin"))
        ' tableInsert reports success as -1.
        Assert.Equal(-1, comDB.tableInsert(10, r))
        Assert.NotEqual(0, comDB.tableOpen(1, 11, "select * from stv01 where pgmid='d3.exe'", "stv01"))
        Dim row As DataRow = comDB.tableGetSource(11).Rows(0)
        Assert.Equal(blob, row("content1"))
        '主鍵: sp_helpindex 與 sys=30
        Assert.Equal(" pgmid=N'd3.exe'  and ver=N'1.0' ", comDB.getKeyWhere(0, "stv01", row))
        ' getKeyFld fills flds by reference and returns the key count, 2 here for pgmid and ver.
        ' Other modes give an order-by clause (mode 3) and a "pkey_table:+field+field" list (mode
        ' 1).
        Dim flds() As String = Nothing
        Assert.Equal(2, comDB.getKeyFld(0, "stv01", flds))
        Assert.Equal({"pgmid", "ver"}, flds.Take(2).ToArray)
        Assert.Equal(" order by pgmid,ver", comDB.getKeyWhere(3, "stv01"))
        Assert.Equal("pkey_stv01:+pgmid+ver", comDB.getKeyList(1, "stv01"))
        ' Keys registered by hand with addKeyList are read back without the empty item between a
        ' and b, giving 2 fields. A table never registered or looked up returns 0.
        comDB.addKeyList("d3tab", "a,,b")
        Assert.Equal(2, comDB.getKeyFld(0, "d3tab", flds))
        Assert.Equal(0, comDB.getKeyFld(0, "notcached", flds))
        '依舊資料列更新 (主鍵從舊列), 含 blob 欄
        Dim old As DataRow = comDB.tableGetSource(11).NewRow
        ' old keeps ver 1.0 while row is changed to 2.0. tableUpdate locates the record by the old
        ' row's key, so the key itself can change together with the blob.
        old.ItemArray = row.ItemArray
        row("ver") = "2.0"
        row("content1") = Encoding.ASCII.GetBytes("new")
        Assert.Equal(-1, comDB.tableUpdate(11, row, old))
        Dim back As DataTable = Setup.Query("select ver,content1 from stv01 where pgmid='d3.exe'")
        Assert.Equal("2.0", back.Rows(0)("ver"))
        Assert.Equal(Encoding.ASCII.GetBytes("new"), back.Rows(0)("content1"))
        '依 where 文字更新, 再刪除
        row("ver") = "3.0"
        ' Updates by literal WHERE text. With an empty condition, tableUpdate returns 0 and
        ' tableDelete returns -1, while the keyed delete reports one row removed.
        Assert.Equal(-1, comDB.tableUpdate(11, row, "pgmid=N'd3.exe'"))
        Assert.Equal("3.0", Setup.Query("select ver from stv01 where pgmid='d3.exe'").Rows(0)(0))
        Assert.Equal(0, comDB.tableUpdate(11, row, ""))
        Assert.Equal(-1, comDB.tableDelete(11, ""))
        ' The key condition is rebuilt from row, which now holds ver 3.0 and so matches the stored
        ' record.
        Assert.Equal(1, comDB.tableDelete(11, comDB.getKeyWhere(0, "stv01", row)))
        Assert.Equal(0, Setup.Query("select * from stv01 where pgmid='d3.exe'").Rows.Count)
        '含引號的文字: 呼叫者的資料列不變
        comDB.tableOpen(1, 12, "select * from stc01 where 0=1", "stc01")
        ' The name containing an apostrophe exercises quoting in insert and both update forms.
        Dim q As DataRow = comDB.tableGetSource(12).NewRow
        q("orgid") = "D3" : q("chiname") = "O'Neil" : q("ipmail") = " "
        Assert.Equal(-1, comDB.tableInsert(12, q))
        Assert.Equal(-1, comDB.tableUpdate(12, q, "orgid=N'D3'"))
        ' After the insert and update, q still holds the apostrophe text unchanged, so any
        ' escaping is done without writing into the caller's row.
        Assert.Equal("O'Neil", q("chiname"))
        old = comDB.tableGetSource(12).NewRow
        old.ItemArray = q.ItemArray
        q("chiname") = "Mc'Coy"
        Assert.Equal(-1, comDB.tableUpdate(12, q, old))
        Assert.Equal("Mc'Coy", q("chiname"))
        Assert.Equal("Mc'Coy", Setup.Query("select chiname from stc01 where orgid='D3'").Rows(0)(0))
        '數值主鍵為 null: 依欄位型態當 0; 無主鍵又有 null 欄: 不給不完整的條件
        comDB.tableOpen(1, 13, "select * from stl29 where 0=1", "stl29")
        ' The expected text shows stl29's key is kinds, word1 and word2. kinds is left unset here,
        ' and is then set explicitly to DBNull with a fourth argument.
        Dim k As DataRow = comDB.tableGetSource(13).NewRow
        k("word1") = "a" : k("word2") = "b"
        ' Either way, the numeric key column with no value is written as 0 according to its column
        ' type, giving the same condition.
        Assert.Equal(" kinds=0  and word1=N'a'  and word2=N'b' ", comDB.getKeyWhere(0, "stl29", k))
        k("kinds") = DBNull.Value
        Assert.Equal(" kinds=0  and word1=N'a'  and word2=N'b' ", comDB.getKeyWhere(0, "stl29", k, ""))
        ' For stl07, whose key list yields no usable condition here, a row with null columns gets
        ' "" instead of a partial WHERE.
        comDB.tableOpen(1, 14, "select * from stl07 where 0=1", "stl07")
        k = comDB.tableGetSource(14).NewRow
        k("userid") = "u1"
        Assert.Equal("", comDB.getKeyWhere(0, "stl07", k, ""))
    End Sub

    ''' <summary>
    ''' Covers plain, silent, multi-statement, command and select-into execution. It also covers
    ''' text longer than sXmlBuf, batching, background execution, retry on HTTP 500, and URL
    ''' encoding for .jsp connections.
    ''' </summary>
    <Fact>
    Public Sub D4_RunSql()
        Assert.Equal(1, comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (74,N'a',N'a',1)"))
        ' The failure returns -1 and the message goes to common.ErrStr instead of being shown.
        Assert.Equal(-1, comDB.executeSqlNoMsg(1, "insert into nosuchtable values (1)"))
        Assert.Contains("nosuchtable", common.ErrStr)
        ' Two inserts separated by ";" and CRLF report their combined count, 2.
        Assert.Equal(2, comDB.executeMultiSql(1, "insert into stl29 (kinds,word1,word2,cnt) values (74,N'b',N'b',1);" & vbCrLf & "insert into stl29 (kinds,word1,word2,cnt) values (74,N'c',N'c',1)"))
        Assert.Equal(3, comDB.executeCommand(1, "update stl29 set cnt=2 where kinds=74"))
        ' select into reports the 3 rows copied into tmpd4, which the next line confirms.
        Assert.Equal(3, comDB.executeSqlInto(1, "select word1,cnt into tmpd4 from stl29 where kinds=74"))
        Assert.Equal(3, Setup.Query("select * from tmpd4").Rows.Count)
        ' The statement is 5000 characters longer than sXmlBuf, so it cannot fit that buffer; the
        ' stored text must still come back whole.
        Dim longText As New String("x"c, comDB.sXmlBuf + 5000)
        Assert.Equal(1, comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (74,N'long',N'" & longText & "',1)"))
        Assert.Equal(longText, Setup.Query("select word2 from stl29 where kinds=74 and word1='long'").Rows(0)(0))
        '批次: SQLLEN 以上才累積, executeSqlCommit 才執行
        Try
            ' While sqlBatch(1) is on, both inserts are held, so no kinds 75 rows exist. They run
            ' only at executeSqlCommit, and gBatSqlCnt(1) then grows by 2.
            common.sysDecodeAssign("SQLLEN", "5000")
            comDB.sqlBatch(1)
            comDB.executeSqlBatch("insert into stl29 (kinds,word1,word2,cnt) values (75,N'b1',N'',1)")
            comDB.executeSqlBatch(1, "insert into stl29 (kinds,word1,word2,cnt) values (75,N'b2',N'',1)")
            Assert.Equal(0, Setup.Query("select * from stl29 where kinds=75").Rows.Count)
            Dim before As Integer = comDB.gBatSqlCnt(1)
            comDB.executeSqlCommit()
            Assert.Equal(2, Setup.Query("select * from stl29 where kinds=75").Rows.Count)
            Assert.Equal(before + 2, comDB.gBatSqlCnt(1))
        Finally
            ' Batching and DBSqlBatchLen are reset even if an assert fails, so later tests run
            ' unbatched.
            comDB.sqlBatch(0)
            comDB.DBSqlBatchLen = 0
        End Try
        ' executeSqlSelf returns before the insert finishes, so the test polls up to 100 times at
        ' 100 ms for the row.
        comDB.executeSqlSelf("insert into stl29 (kinds,word1,word2,cnt) values (76,N'self',N'',1)")
        For i As Integer = 1 To 100
            If Setup.Query("select * from stl29 where kinds=76").Rows.Count > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(1, Setup.Query("select * from stl29 where kinds=76").Rows.Count)
        '相繼的背景指令各執行一次
        For i As Integer = 1 To 10
            ' Twenty back-to-back background inserts are queued. The poll waits for at least 20
            ' rows, and the exact-count assert also catches a statement that ran twice.
            comDB.executeSqlSelf("insert into stl29 (kinds,word1,word2,cnt) values (86,N'a" & i & "',N'',1)")
            comDB.executeSqlSelf("insert into stl29 (kinds,word1,word2,cnt) values (86,N'b" & i & "',N'',1)")
        Next
        For i As Integer = 1 To 100
            If Setup.Query("select * from stl29 where kinds=86").Rows.Count >= 20 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal(20, Setup.Query("select * from stl29 where kinds=86").Rows.Count)
        '伺服器回 500 時重送 (三次都 500 時回 #err#); .jsp 連線的參數經 URL 編碼
        Dim web As New Net.HttpListener, hits As Integer, parm2 As String = ""
        ' The local fake server answers 500 to request 1 and to every request after 3. It records
        ' the parm2 query value, and the background thread dies with the test process.
        Dim site As String = "http://127.0.0.2:" & Setup.FreePort() & "/"
        web.Prefixes.Add(site)
        web.Start()
        Dim srv As New Threading.Thread(Sub()
                                            Do
                                                Dim c As Net.HttpListenerContext = web.GetContext()
                                                hits += 1 : parm2 = c.Request.QueryString("parm2")
                                                ' Request 1 fails so executeSql must resend; request
                                                ' 2 succeeds. Request 3 is the .jsp call, and
                                                ' requests 4 to 6 all fail.
                                                If hits = 1 OrElse hits > 3 Then c.Response.StatusCode = 500
                                                c.Response.Close(Encoding.UTF8.GetBytes("1"), False)
                                            Loop
                                        End Sub) With {.IsBackground = True}
        srv.Start()
        ' Saves DB slots 2 and 3 so Finally can restore them. It then points both at the fake
        ' server in mode 3, differing only in the page name.
        Dim db2 As comDB.DBCls = comDB.DBSet(2), db3 As comDB.DBCls = comDB.DBSet(3)
        Try
            comDB.DBSet(2) = New comDB.DBCls With {.connect = site & "XmlSvr.aspx", .mode = 3, .DS = New DataSet}
            comDB.DBSet(3) = New comDB.DBCls With {.connect = site & "q.jsp", .mode = 3, .DS = New DataSet}
            ' The first attempt gets 500 and the resend succeeds: 1 row is reported and hits is 2.
            Assert.Equal(1, comDB.executeSql(2, "update t set a=1"))
            Assert.Equal(2, hits)
            ' The & and % characters must survive URL encoding. The value the listener decodes
            ' from parm2 must equal getJspConvertSql's output.
            Dim sql As String = "update t set a=N'x&y' where b like N'%25#'"
            Assert.Equal(1, comDB.executeSql(3, sql))
            Assert.Equal(comDB.getJspConvertSql(sql), parm2)
            ' Three sends each get 500, so webQuery gives up with a #err# result and hits reaches
            ' 2 + 1 + 3 = 6.
            Assert.StartsWith("#err#", comDB.webQuery(2, 10, {"", "update t set a=1", "", ""}, New Byte(0)() {}))
            Assert.Equal(6, hits)
        Finally
            comDB.DBSet(2) = db2 : comDB.DBSet(3) = db3
        End Try
    End Sub

    ''' <summary>
    ''' genCsvFile writes a header line and CRLF-ended records, quoting a value that contains a
    ''' comma ("p,q"). With no file name, it chooses a .csv path and returns it.
    ''' </summary>
    <Fact>
    Public Sub D6_QueryToCsv()
        Words(73, "p,q", "r")
        Dim f As String = Setup.WorkFile("d6.csv")
        Assert.Equal(f, comDB.genCsvFile(1, "select word2,cnt from stl29 where kinds=73 order by word2", f))
        Assert.Equal("word2,cnt" & vbCrLf & """p,q"",3" & vbCrLf & "r,4" & vbCrLf, IO.File.ReadAllText(f))
        Dim f2 As String = comDB.genCsvFile(1, "select cnt from stl29 where kinds=73 and cnt=4")
        Assert.EndsWith(".csv", f2)
        ' The returned path may contain backslashes, so they are turned into slashes before
        ' reading.
        Assert.Equal("cnt" & vbCrLf & "4" & vbCrLf, IO.File.ReadAllText(f2.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub D9_SchemaChangesAndTempTables()
        ' Temp names start with gTmpPre (tmptester in this setup) and end with the given suffix.
        Dim t As String = comDB.getTmpTable("d9")
        Assert.StartsWith(comDB.gTmpPre, t)
        Assert.StartsWith("tmptester", t)
        Assert.EndsWith("d9", t)
        comDB.executeSql("create table " & t & " (a int)")
        comDB.executeSql("insert into " & t & " (a) values (1)")
        ' Mode 2 returns 0 while column b is absent. After mode 1 adds b, mode 2 succeeds even
        ' when given "B", and the existing row's b then equals a single space.
        Assert.Equal(0, comDB.alterTable(2, t, "b", 0, 0))
        Assert.Equal(-1, comDB.alterTable(1, t, "b", 9, 10))
        Assert.Equal(-1, comDB.alterTable(2, t, "B", 0, 0))
        Assert.Equal(1L, Setup.Query("select count(*) from " & t & " where b=' '").Rows(0)(0))
        ' Mode 9 reports whether the table exists (-1 for t, 0 for a missing table). Mode 7 leaves
        ' a column definition in common.gString1, for example "c int  not null, ".
        Assert.Equal(-1, comDB.alterTable(9, t, "", 0, 0))
        Assert.Equal(0, comDB.alterTable(9, "nosuchtable", "", 0, 0))
        comDB.alterTable(7, t, "c", 3, 0)
        Assert.Equal("c int  not null, ", common.gString1)
        ' The other helpers use their own prefixes. getTmpTableKeep turns tmp into temp, and
        ' getTmpId removes "-", "." and "'".
        Assert.StartsWith("wrktester", comDB.getTmpTableS("x"))
        Assert.StartsWith("temptester", comDB.getTmpTable2())
        Assert.Equal("tempabc", comDB.getTmpTableKeep("tmpabc"))
        Assert.Equal("abcd", comDB.getTmpId("a-b.c'd"))
        ' With the "tmp" argument, t survives and mode 9 still finds it. Called without it,
        ' clearTempTable drops t.
        comDB.clearTempTable(1, "tmp")
        Assert.Equal(-1, comDB.alterTable(9, t, "", 0, 0))
        comDB.clearTempTable(1)
        Assert.Equal(0, comDB.alterTable(9, t, "", 0, 0))
        'stm02 只清掉 fldid>1000000000 的列
        comDB.executeSql("create table stm02 (fldid bigint)")
        ' Values lie on both sides of 1000000000, and only 5 may remain after clearTempM02Proc.
        comDB.executeSql("insert into stm02 values (5),(1000000001),(2000000000)")
        ' gPgmId is swapped to d9t for the call and restored even on failure.
        Dim pgm As String = common.gPgmId
        common.gPgmId = "d9t"
        Try
            comDB.clearTempM02Proc()
        Finally
            common.gPgmId = pgm
        End Try
        Assert.Equal({5L}, Setup.Query("select fldid from stm02").Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
    End Sub

    <Fact>
    Public Sub D10_ServerClock()
        ' Against the local database, the server and local dates agree, and the stored tick offset
        ' is within 5 seconds of zero.
        Assert.Equal(common.getNowDate(), common.sDate)
        Assert.Equal(common.sDate, common.sServerDate)
        Dim keep As Long = comDB.gServerTicks
        Try
            Assert.InRange(TimeSpan.FromTicks(keep).TotalSeconds, -5, 5)
            ' Adding two hours of ticks shifts getServerDateTime, which returns HHmmss as an
            ' integer, to two hours past local time. The ±2 allows for seconds passing between the
            ' two reads.
            comDB.gServerTicks = keep + TimeSpan.FromHours(2).Ticks
            Dim expect As Integer = Format(Now.AddHours(2), "HHmmss")
            Assert.InRange(comDB.getServerDateTime(), expect - 2, expect + 2)
        Finally
            comDB.gServerTicks = keep
        End Try
    End Sub

    <Fact>
    Public Sub D16_WordPairStatistics()
        ' With gAIWordMark 1, the two identical pairs count once with cnt 2, and the APPLE/apple
        ' call adds no kinds 0 row. setAiSearchCnt stores "pear" under kinds 90 but not the
        ' all-digit "12".
        comDB.gAIWordMark = 1
        Try
            comDB.setAIWordCount("apple", "pie")
            comDB.setAIWordCount("apple", "pie")
            comDB.setAIWordCount("APPLE", "apple")
            comDB.setAiSearchCnt(90, "pear", "")
            comDB.setAiSearchCnt(90, "12", "")
            Assert.Equal(2L, Setup.Query("select cnt from stl29 where kinds=0 and word1='apple' and word2='pie'").Rows(0)(0))
            Assert.Equal(1, Setup.Query("select * from stl29 where kinds=0").Rows.Count)
            Assert.Equal(1, Setup.Query("select * from stl29 where kinds=90").Rows.Count)
            Dim rtn() As String = Nothing
            ' The third argument is compared with the pair's cnt of 2: 1 finds the pair, 5 finds
            ' nothing.
            Assert.Equal(1, comDB.getAIWord("apple", rtn, 1))
            Assert.Equal({"apple", "pie"}, rtn.Take(2).ToArray)
            Assert.Equal(0, comDB.getAIWord("apple", rtn, 5))
            Assert.Equal("apple,pie", comDB.getAISearch("apple", 1))
        Finally
            ' Once the mark is back to 0, getAISearch returns its input unchanged.
            comDB.gAIWordMark = 0
        End Try
        Assert.Equal("x,y", comDB.getAISearch("x,y"))
    End Sub

    <Fact>
    Public Sub D17_QueueReportJob()
        IO.File.WriteAllText(Setup.WorkFile("d17.ods"), "report body")
        ' Queues the report in stl13 under rptid 123456. The row holds kinds 1, the second month
        ' value 11312, today's date, the bare file name and the file's bytes.
        comDB.genODSFile(1, 2, 123456, 1, 11301, 11312, Setup.WorkFile("d17.ods"))
        Dim r As DataRow = Setup.Query("select * from stl13 where rptid=123456").Rows(0)
        Assert.Equal(1L, r("kinds"))
        Assert.Equal(11312L, r("ymt"))
        Assert.Equal(CLng(common.sDate), r("trsdate"))
        Assert.Equal("d17.ods", r("outfile"))
        Assert.Equal("report body", Encoding.ASCII.GetString(r("outcontent")))
        ' parm1 carries SMSG=2 and must not contain dbcon.
        Assert.Contains("SMSG=2", r("parm1"))
        Assert.DoesNotContain("dbcon", r("parm1"))
    End Sub

    <Fact>
    Public Sub D18_VersionWaitsRestore()
        ' getVer starts with the executable path followed by " :".
        Assert.StartsWith(Windows.Forms.Application.ExecutablePath & " :", comDB.getVer())
        Dim sw As Stopwatch = Stopwatch.StartNew
        comDB.setSleep(0.3)
        ' A bound of 290 instead of 300 allows for timer granularity.
        Assert.True(sw.ElapsedMilliseconds >= 290)
        sw.Restart()
        ' webQueryIdle(8, 5) returns in under 500 ms. The stopwatch is not restarted before (9,
        ' 1.5), so the next bound covers both calls together.
        comDB.webQueryIdle(8, 5)
        Assert.True(sw.ElapsedMilliseconds < 500)
        comDB.webQueryIdle(9, 1.5)
        Assert.True(sw.ElapsedMilliseconds >= 290)
        ' The first six returned bytes must decode as three UTF-16 characters, "abc".
        Assert.Equal("abc", Encoding.Unicode.GetString(comDB.restoreXml("0000000006abc"), 0, 6))
        Assert.Equal("prog", comDB.getReplaceID("prog.exe"))
    End Sub

    <Fact>
    Public Sub F3_QueryResultCache()
        comDB.executeSql("insert into stc01 (orgid,chiname,ipmail) values ('F3',N'舊名',' ')")
        Dim sql As String = "select orgid,chiname from stc01 where orgid='F3'"
        ' stc01 is subject to the result cache and std10 is not.
        Assert.Equal(-1, comIO.checkDupTable("stc01"))
        Assert.Equal(0, comIO.checkDupTable("std10"))
        comDB.tableOpen(1, 12, sql, "stc01")
        Assert.Equal("舊名", comDB.tableGetSource(12).Rows(0)("chiname"))
        ' The cache file path starts with WorkDir, "~tmp", the current two-digit month and "sl",
        ' and the file holds the earlier result.
        Assert.StartsWith(Setup.WorkDir & "\~tmp" & Format(Now, "MM") & "sl", comIO.getDataFileCer(sql))
        Assert.Contains("舊名", comIO.getDataFile(1, sql, "stc01"))
        comDB.executeSql("update stc01 set chiname=N'新名' where orgid='F3'")
        ' After the update, the reopen still shows the old name, because the cached result answers
        ' the same query.
        comDB.tableOpen(1, 12, sql, "stc01")
        Assert.Equal("舊名", comDB.tableGetSource(12).Rows(0)("chiname"))
        '錯誤回覆不存入快取
        Assert.Equal(0, comDB.tableOpenNoErr(1, 12, "select * from stc02", "stc02"))
        ' The earlier failing open of stc02 left nothing cached, which is why this open now
        ' returns rows.
        comDB.executeSql("create table stc02 (orgid nvarchar(20))")
        comDB.executeSql("insert into stc02 (orgid) values ('A')")
        Assert.NotEqual(0, comDB.tableOpen(1, 12, "select * from stc02", "stc02"))
        ' Listing stc01 in gNoCheckTable switches its caching off, so the reopen sees the new
        ' name. Finally clears the list for other tests.
        comIO.gNoCheckTable = ",stc01"
        Try
            Assert.Equal(0, comIO.checkDupTable("stc01"))
            comDB.tableOpen(1, 12, sql, "stc01")
            Assert.Equal("新名", comDB.tableGetSource(12).Rows(0)("chiname"))
        Finally
            comIO.gNoCheckTable = ""
        End Try
    End Sub

    <Fact>
    Public Sub F5_UploadFile()
        ' 70000 bytes of value x mod 251, so the pattern does not repeat every 256 bytes. The
        ' uploaded copy under FileDir\f5dir must match exactly, and a missing source file gives 0.
        Dim data() As Byte = Enumerable.Range(0, 70000).Select(Function(x) CByte(x Mod 251)).ToArray
        IO.File.WriteAllBytes(Setup.WorkFile("f5.bin"), data)
        Assert.Equal(-1, comIO.uploadFile(1, Setup.WorkFile("f5.bin"), "f5dir", "up.bin"))
        Assert.Equal(data, IO.File.ReadAllBytes(IO.Path.Combine(Setup.FileDir, "f5dir", "up.bin")))
        Assert.Equal(0, comIO.uploadFile(1, Setup.WorkFile("missing.bin"), "f5dir", "x.bin"))
    End Sub
End Class
