Imports System.Text.RegularExpressions
Imports Xunit
Imports garvavan.com

'大量載入 (D7 bulkCopy, D8 bcp 檔案) 經 DB mode 3 到 XmlSvr 替身; bcp 是 stubs/bcp 替身
Public Class BulkTests
    ''' <summary>
    ''' Runs Setup.Start before every test, since xUnit creates a new instance of the class for each
    ''' Fact.
    ''' </summary>
    Public Sub New()
        Setup.Start()
    End Sub

    '命令列加上 bcp 的設定 (bcp.exe 在測試目錄), 測完還原被改的全域值
    Private Shared Sub WithBcp(keys As String, body As Action)
        ' Saves only the command line so the Finally block can put it back even if body throws.
        ' The caller's keys come after the default BCPPATH, and C1 shows getCmdItem returns the
        ' last of repeated keys, so a caller's own BCPPATH (as in the missing-bcp case below)
        ' takes effect.
        Dim keep As String = common.sCommand
        ' The default BCPPATH is the folder of the test assembly, taken from its CodeBase URI
        ' turned into a local path.
        common.sCommand &= " BCPPATH=" & IO.Path.GetDirectoryName(New Uri(GetType(Setup).Assembly.CodeBase).LocalPath) & " " & keys
        Try
            body()
        Finally
            common.sCommand = keep
            ' These four comDB globals are reset to empty or zero rather than to saved values,
            ' because bodies change them, as gCheckUnicode is set in D8_RowsByInsert.
            comDB.gBcpEndMk = "" : comDB.gBcpBatchSize = 0 : comDB.gBCPDup = 0 : comDB.gCheckUnicode = 0
        End Try
    End Sub

    ''' <summary>
    ''' Values go into a row of source table 91 by position through ItemArray, so their count and
    ''' order must match that table's columns; the tests pass three values for d8date and four for
    ''' stl29.
    ''' </summary>
    Private Shared Sub Write(ParamArray vals() As Object)
        Dim r As DataRow = comDB.tableGetSource(91).NewRow
        r.ItemArray = vals
        comDB.bcpWriteRow(r)
    End Sub

    ''' <summary>
    ''' Flattens each row to its values joined by '|', so the row (77, 甲, a, 1) compares as
    ''' 77|甲|a|1; order follows the query, so checks that depend on order use order by.
    ''' </summary>
    Private Shared Function Rows(sql As String) As String()
        Return Setup.Query(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    <Fact>
    Public Sub D7_BulkCopy()
        ' Three kinds 77 source rows, plus one unrelated kinds 78 row in d7copy, let the row
        ' counts below show what each bulkCopy mode does.
        For Each w As String In {"a", "b", "c"}
            comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (77,N'甲',N'" & w & "',1)")
        Next
        comDB.executeSql("create table d7copy (kinds int, word1 nvarchar(100), word2 nvarchar(100), cnt int)")
        comDB.executeSql("insert into d7copy values (78,N'keep',N'x',9)")
        Dim sql As String = "select kinds,word1,word2,cnt from stl29 where kinds=77"
        ' Mode 0 appends and returns -1 on success: after two copies d7copy holds 1 + 3 + 3 = 7
        ' rows.
        Assert.Equal(-1, comDB.bulkCopy(0, 1, 1, "d7copy", sql))
        Assert.Equal(-1, comDB.bulkCopy(0, 1, 1, "d7copy", sql))
        Assert.Equal(7, Rows("select * from d7copy").Length)
        ' After mode 2 the kinds 78 row is still there with only one copy of each source row, so
        ' the six earlier copies were not added to.
        Assert.Equal(-1, comDB.bulkCopy(2, 1, 1, "d7copy", sql))
        Assert.Equal({"77|甲|a|1", "77|甲|b|1", "77|甲|c|1", "78|keep|x|9"}, Rows("select * from d7copy order by kinds,word2"))
        ' With mode 1 and a filter only the two selected rows are left and even the kinds 78 row
        ' is gone, so the whole table content is replaced.
        Assert.Equal(-1, comDB.bulkCopy(1, 1, 1, "d7copy", sql & " and word2<>'b'"))
        Assert.Equal({"77|甲|a|1", "77|甲|c|1"}, Rows("select * from d7copy order by word2"))
        ' A failing query makes bulkCopy return 0, and getDBMsg then carries the database error
        ' naming the missing table.
        Assert.Equal(0, comDB.bulkCopy(0, 1, 1, "d7copy", "select * from nosuchtable"))
        Assert.Contains("nosuchtable", comDB.getDBMsg())
    End Sub

    <Fact>
    Public Sub D8_BcpRoute()
        ' Seven rows are written with BCPBAT=2; the checks below expect five already loaded into
        ' stl29 and the last two still in the data file until bcpFinish.
        WithBcp("BCPSVR=" & Setup.DbCon & " BCPBAT=2",
            Sub()
                '第一次的 bcp 呼叫 (gBcpDb 還是 0) 也讀到設定
                comDB.gBcpDb = 0
                ' bcpInit reads the BCP keys from the command line, so gBcpSvrName takes the
                ' BCPSVR value.
                comDB.bcpInit()
                Assert.Equal(Setup.DbCon, comDB.gBcpSvrName)
                ' bcpGenFile returns the base path it was given; the format and data files sit
                ' beside it with .fmt and .txt extensions.
                Dim f As String = comDB.bcpGenFile("stl29", Setup.WorkFile("d8"), "")
                Assert.Equal(Setup.WorkFile("d8"), f)
                '格式檔: 版本, 欄數, 每欄一行 (順序 型態 前置長度 長度 "結束字元" 伺服器欄序 欄名 定序)
                Assert.Equal({"10.0", "4",
                    "1 SQLCHAR 0 30 ""[!]"" 1 kinds """"", "2 SQLCHAR 0 255 ""[!]"" 2 word1 """"",
                    "3 SQLCHAR 0 255 ""[!]"" 3 word2 """"", "4 SQLCHAR 0 30 ""{!}\r\n"" 4 cnt """""},
                    IO.File.ReadAllLines(f & ".fmt").Select(Function(x) Regex.Replace(x.Trim, "\s+", " ")).ToArray)
                For i As Integer = 1 To 7
                    Write(81, "甲", "w" & i, i)
                Next
                '5 個區塊時已由 bcp 載入, 其餘在資料檔
                Assert.Equal(5, Rows("select * from stl29 where kinds=81").Length)
                ' The data file uses [!] between fields and {!} plus CRLF after each row, the same
                ' terminators the format file declares.
                Assert.Equal("81[!]甲[!]w6[!]6{!}" & vbCrLf & "81[!]甲[!]w7[!]7{!}" & vbCrLf, IO.File.ReadAllText(f & ".txt"))
                ' bcpFinish loads what remains in the data file, giving all seven rows in stl29,
                ' and gBcpErrCnt stays 0.
                comDB.bcpFinish()
                Assert.Equal(Enumerable.Range(1, 7).Select(Function(i) "81|甲|w" & i & "|" & i).ToArray, Rows("select * from stl29 where kinds=81 order by cnt"))
                Assert.Equal(0, comDB.gBcpErrCnt)
                '指定表格的 bcpShell 載入該表格
                f = comDB.bcpGenFile("stl29", Setup.WorkFile("d8c"), "")
                Write(81, "乙", "t2", 8)
                comDB.executeSql("create table d8copy (kinds int, word1 nvarchar(100), word2 nvarchar(100), cnt int)")
                ' The data file was generated for stl29, but naming d8copy loads the row there and
                ' nothing with cnt 8 reaches stl29.
                comDB.bcpShell("d8copy", f, 0)
                Assert.Equal({"81|乙|t2|8"}, Rows("select * from d8copy"))
                Assert.Empty(Rows("select * from stl29 where kinds=81 and cnt=8"))
                '前置 SQL 建的表格, 格式檔就有它的欄位
                f = comDB.bcpGenFile("d8new", Setup.WorkFile("d8n"), "create table d8new (id int, nm nvarchar(10))")
                ' The second format-file line is the column count: id and nm give 2.
                Assert.Equal("2", IO.File.ReadAllLines(f & ".fmt")(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub D8_RowsByInsert()
        '字在 Big5 之外的列 (呼叫端開啟 gCheckUnicode) 不進資料檔, 直接 insert
        WithBcp("BCPSVR=" & Setup.DbCon,
            Sub()
                comDB.gCheckUnicode = True
                ' With an empty path argument bcpGenFile still returns a usable base path; its
                ' .txt file is read below.
                Dim f As String = comDB.bcpGenFile("stl29", "", "").Replace("\", "/")
                Write(82, "甲", "big5", 1)
                Write(82, "한국", "uni", 2)
                ' The Hangul row is in stl29 at once, while the Big5 row waits in the data file
                ' until bcpFinish.
                Assert.Equal({"82|한국|uni|2"}, Rows("select * from stl29 where kinds=82"))
                Assert.Equal("82[!]甲[!]big5[!]1{!}", IO.File.ReadAllText(f & ".txt"))
                comDB.bcpFinish()
                Assert.Equal({"82|甲|big5|1", "82|한국|uni|2"}, Rows("select * from stl29 where kinds=82 order by cnt"))
            End Sub)
        'BCPMK=2 (沒有 BCPSVR): 每列寫入時就 insert, 沒有資料檔
        WithBcp("BCPMK=2",
            Sub()
                Dim f As String = comDB.bcpGenFile("stl29", Setup.WorkFile("d8m"), "")
                Write(83, "a", "x", 1)
                Assert.Equal({"83|a|x|1"}, Rows("select * from stl29 where kinds=83"))
                Write(83, "b", "y", 2)
                comDB.bcpFinish()
                Assert.Equal({"83|a|x|1", "83|b|y|2"}, Rows("select * from stl29 where kinds=83 order by cnt"))
                Assert.False(IO.File.Exists(f & ".txt"))
            End Sub)
    End Sub

    <Fact>
    Public Sub D8_BcpDupReplacesKeyRows()
        ' Of these two existing kinds 84 rows, (a,x) will be matched by a new row and (c,z) will
        ' not.
        comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (84,N'a',N'x',1)")
        comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (84,N'c',N'z',1)")
        WithBcp("BCPSVR=" & Setup.DbCon & " BCPDUP=1",
            Sub()
                comDB.bcpGenFile("stl29", Setup.WorkFile("d8d"), "")
                ' With BCPDUP=1 rows are staged in a separate table named by gBcpTableTmp instead
                ' of going straight into stl29.
                Assert.NotEqual("stl29", comDB.gBcpTableTmp)
                Write(84, "a", "x", 2)
                Write(84, "b", "y", 3)
                comDB.bcpFinish()
                ' After bcpFinish the (a,x) row carries the new cnt 2 instead of 1, b is added, c
                ' is untouched, and the staging table is left empty.
                Assert.Equal({"84|a|x|2", "84|b|y|3", "84|c|z|1"}, Rows("select * from stl29 where kinds=84 order by word1"))
                Assert.Empty(Rows("select * from " & comDB.gBcpTableTmp))
            End Sub)
        '找不到 bcp 時, 留下的 insert 寫入暫存表
        WithBcp("BCPSVR=" & Setup.DbCon & " BCPDUP=1 BCPPATH=/nonexistent",
            Sub()
                ' The later BCPPATH points at a folder that does not exist, so running bcp fails.
                comDB.bcpGenFile("stl29", Setup.WorkFile("d8e"), "")
                Write(84, "a", "x", 7)
                Write(84, "e", "y", 3)
                comDB.bcpFinish()
                ' One bcp failure is counted, and one existing row is deleted: the (a,x) row now
                ' has cnt 7, b and c from the first block stay, and e is added.
                Assert.Equal(1, comDB.gBcpErrCnt)
                Assert.Equal(1, comDB.gBcpDelCnt)
                Assert.Equal({"84|a|x|7", "84|b|y|3", "84|c|z|1", "84|e|y|3"}, Rows("select * from stl29 where kinds=84 order by word1"))
            End Sub)
    End Sub

    <Fact>
    Public Sub D8_DateColumnThroughFile()
        ' A datetime and a decimal column check that non-text values survive the character data
        ' file.
        comDB.executeSql("create table d8date (id int not null default 0, d datetime, amt decimal(10,2))")
        WithBcp("BCPSVR=" & Setup.DbCon,
            Sub()
                Dim f As String = comDB.bcpGenFile("d8date", Setup.WorkFile("d8t"), "")
                ' Column d is declared as SQLCHAR, length 30, with the [!] terminator, the same
                ' way as the number columns of stl29.
                Assert.Contains("2" & vbTab & "SQLCHAR   " & vbTab & "0" & vbTab & "30" & vbTab & """[!]""" & vbTab & "2" & vbTab & "d", IO.File.ReadAllText(f & ".fmt"))
                Write(1, New Date(2024, 1, 2), 3.5)
                ' The second row skips Write: one text per column goes straight into gBcpAmt,
                ' bcpWriteFile adds it to the data file and runBcpShell loads the file.
                comDB.gBcpAmt(0) = "2" : comDB.gBcpAmt(1) = "2024/01/03" : comDB.gBcpAmt(2) = "4"
                comDB.bcpWriteFile()
                comDB.runBcpShell()
                comDB.bcpFinish()
                Dim t As DataTable = Setup.Query("select * from d8date order by id")
                ' Both the Date passed to Write and the slash-separated text in gBcpAmt come back
                ' as datetime values, and the amounts as 3.5 and 4.0.
                Assert.Equal({New Date(2024, 1, 2), New Date(2024, 1, 3)}, t.Rows.Cast(Of DataRow).Select(Function(r) CDate(r("d"))).ToArray)
                Assert.Equal({3.5, 4.0}, t.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("amt"))).ToArray)
            End Sub)
    End Sub
End Class
