Imports Xunit
Imports garvavan.com

'程式的開始與結束 (P1, P2) 以及記錄、設定、下載 (C12, C14-C18)
Public Class ProgramTests
    ''' <summary>
    ''' Each test instance calls Setup.Start, but Start returns at once after its first call, so
    ''' every test in the process shares one xmlsvr process, one database file and one sysInit
    ''' state.
    ''' </summary>
    Public Sub New()
        Setup.Start()
    End Sub

    '以 garvavancom.exe 執行一次; 有 keys 時在登入畫面上依序按鍵, 再等它結束
    Private Shared Function RunProgram(args As String, ParamArray keys() As String) As Integer
        ' The child program gets the same dbmode, dbcon, SMSG and WRK arguments that Setup gives
        ' sysInit, so rows it writes are visible through Setup.Query; extra arguments such as uid=
        ' follow them.
        Dim p As Process = Setup.StartMono("garvavancom.exe", "dbmode=3 dbcon='" & Setup.DbCon & "' SMSG=2 WRK=" & Setup.WorkDir & " " & args)
        ' xdotool first waits for a visible top-level window and focuses it, so the keystrokes go
        ' to the program's window; with no keys the program is expected to reach its exit without
        ' input.
        If keys.Length > 0 Then Xdo("search --sync --maxdepth 1 --onlyvisible --name . windowfocus --sync")
        For Each k As String In keys
            Xdo(k)
        Next
        ' A program left waiting on a screen fails the test after 60 seconds instead of hanging
        ' the run, and the exit code is read only after it has exited.
        Assert.True(p.WaitForExit(60000))
        Return p.ExitCode
    End Function

    ''' <summary>
    ''' Each xdotool step must end within 30 seconds before the next starts, which keeps the keys in
    ''' RunProgram strictly in order.
    ''' </summary>
    Private Shared Sub Xdo(args As String)
        Dim x As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
        Assert.True(x.WaitForExit(30000))
    End Sub

    <Fact>
    Public Sub P1_StartAndEnd()
        ' Given uid=, no key is sent and the run must leave exactly one stl06 row for that user,
        ' dated common.sDate, with a positive intimes, an outtimes not earlier than intimes and a
        ' pgmver starting "DB:3".
        Assert.Equal(0, RunProgram("uid=p1user"))
        Dim t As DataTable = Setup.Query("select * from stl06 where userid='p1user'")
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(CLng(common.sDate), t.Rows(0)("indates"))
        Assert.True(t.Rows(0)("intimes") > 0)
        Assert.True(t.Rows(0)("outtimes") >= t.Rows(0)("intimes"))
        Assert.StartsWith("DB:3", t.Rows(0)("pgmver"))
    End Sub

    <Fact>
    Public Sub P2_LoginScreen()
        ' Without uid= the login screen opens; End then 30 BackSpace presses clear up to 30
        ' characters already in the name field before p2user is typed and Return is pressed.
        Assert.Equal(0, RunProgram("", "key End " & String.Join(" ", Enumerable.Repeat("BackSpace", 30)), "type p2user", "key Return"))
        Assert.Equal(1, Setup.Query("select * from stl06 where userid='p2user'").Rows.Count)
        ' Escaping from the login screen must still exit with 0 and must write no stl06 row for
        ' Environment.UserName.
        Assert.Equal(0, RunProgram("", "key Escape"))
        Assert.Equal(0, Setup.Query("select * from stl06 where userid='" & Environment.UserName & "'").Rows.Count)
    End Sub

    <Fact>
    Public Sub C12_ProgramSettings()
        ' Each read-back zeroes the sPgmValueMark entry of the kind it uses; the kinds 1/2/3, 5/5
        ' and 6/7 are paired as writer and reader.
        common.setPgmValue(1, "c12pgm", " w=100 h=200")
        common.sPgmValueMark(2) = 0
        Assert.Equal("100", common.getPgmValue(2, "c12pgm", "w"))
        ' The second save replaces the whole string, so h reads back empty, and stl25 keeps one
        ' row for tester and c12pgm rather than gaining another.
        common.setPgmValue(1, "c12pgm", " w=150")
        common.sPgmValueMark(3) = 0
        Assert.Equal("150", common.getPgmValue(3, "c12pgm", "w"))
        Assert.Equal("", common.getPgmValue(3, "c12pgm", "h"))
        Assert.Equal(1, Setup.Query("select * from stl25 where userid='tester' and funid='c12pgm'").Rows.Count)
        ' After a blank save, kind 1 is still expected to read w as 150.
        common.setPgmValue(1, "c12pgm", " ")
        Assert.Equal("150", common.getPgmValue(1, "c12pgm", "w"))
        ' Kind 6 takes a second name and writes the text unchanged to a work file named
        ' id_name.wrk, here c12_file.wrk; kind 7 reads it back with the same two names.
        common.setPgmValue(6, "c12", "file", " k=v")
        Assert.Equal(" k=v", IO.File.ReadAllText(Setup.WorkFile("c12_file.wrk")))
        common.sPgmValueMark(7) = 0
        Assert.Equal("v", common.getPgmValue(7, "c12", "file", "k"))
        common.setPgmValue(5, "c12five", " s=5")
        common.sPgmValueMark(5) = 0
        Assert.Equal("5", common.getPgmValue(5, "c12five", "s"))
    End Sub

    <Fact>
    Public Sub C14_DownloadProgramFile()
        ' Byte values run 1 to 200 and repeat (index 199 gives 200, index 200 gives 1), so the
        ' 6000-byte payload holds no zero byte.
        Dim exe() As Byte = Enumerable.Range(0, 6000).Select(Function(x) CByte(x Mod 200 + 1)).ToArray
        IO.File.WriteAllBytes(Setup.WorkFile("c14src.bin"), exe)
        ' The "where 0=1" query opens stv01 in slot 13 with no rows, only so NewRow can build a
        ' row with the table's columns.
        comDB.tableOpen(1, 13, "select * from stv01 where 0=1", "stv01")
        Dim r As DataRow = comDB.tableGetSource(13).NewRow
        r("pgmid") = "c14tool.exe"
        r("ver") = "2"
        ' The file bytes are put into content1 before the insert, so the inserted row already
        ' carries the program.
        comDB.imageFileSave(2, r, "content1", Setup.WorkFile("c14src.bin"))
        comDB.tableInsert(13, r)
        ' The expected result is the full path of pgmid plus .exe, the bytes written there, a .ver
        ' file holding "2" in Big5, and downFileMark 1; a second call sets it to 2 and an unknown
        ' id returns "".
        Dim got As String = common.downLoadFile(common.getWorkPath(), "c14tool")
        Assert.Equal(common.getWorkPath() & "c14tool.exe", got)
        Assert.Equal(1, common.downFileMark)
        Assert.Equal(exe, IO.File.ReadAllBytes(Setup.WorkFile("c14tool.exe")))
        Assert.Equal("2", IO.File.ReadAllText(Setup.WorkFile("c14tool.exe.ver"), Text.Encoding.GetEncoding("Big5")))
        common.downLoadFile(common.getWorkPath(), "c14tool")
        Assert.Equal(2, common.downFileMark)
        Assert.Equal("", common.downLoadFile(common.getWorkPath(), "nosuchtool"))
    End Sub

    <Fact>
    Public Sub C15_Logging()
        ' Two identical writeLog calls must leave gSPLogMark at 0 and only one matching stl07 row
        ' for tester.
        common.writeLog("c15 text")
        common.writeLog("c15 text")
        Assert.Equal(0, common.gSPLogMark)
        Assert.Equal(1, Setup.Query("select * from stl07 where userid='tester' and content1 like '%c15 text%'").Rows.Count)
        common.writeLogItem(1, "c15 item", "u15", "p15")
        Assert.Equal(1, Setup.Query("select * from stl07 where userid='u15' and pgmid='p15' and content1='c15 item'").Rows.Count)
        ' A 4500-character item is expected to give two stl07 rows beginning "yyy".
        common.writeLogItem(1, New String("y"c, 4500), "u15", "p15")
        Assert.Equal(2, Setup.Query("select * from stl07 where userid='u15' and content1 like 'yyy%'").Rows.Count)
        ' The row's pgmid joins program and function with "#"; the expected text shows 70 written
        ' as 70.0, the spaces inside the SQL reduced to one, and both the 大量千筆 and 超時分 markers for
        ' a count of 1500 and a time of 70.
        common.writeSqlLog("p15", "u15", "f1", 1500, 70, "select   1")
        Assert.Equal(" 功能=f1 筆數=1500 時間=70.0 大量千筆  超時分  指令=[select 1] ",
                     Setup.Query("select content1 from stl07 where pgmid='p15#f1'").Rows(0)(0))
        Dim unit As Integer = common.sUnitMode
        ' common is shared by every test in the process, so sUnitMode is put back in Finally even
        ' if writeLogItem throws.
        common.sUnitMode = 1 : common.curSql = "" : common.gPrvLogSql = Nothing
        Try
            common.writeLogItem("err: c15 alert")
        Finally
            common.sUnitMode = unit
        End Try
        Assert.Equal(1, Setup.Query("select * from stl07 where content1 like '%c15 alert%'").Rows.Count)
        ' sysStdMsg with code E000 is expected to log the bare message text.
        common.sysStdMsg("E000", "c15 message")
        Assert.Equal(1, Setup.Query("select * from stl07 where content1='c15 message'").Rows.Count)
        ' Kind 0 returns the label, ">", eight digits or colons, a space and three digits; kind 2
        ' adds " : b>" with a new time and a decimal figure in parentheses.
        Assert.Matches("^a>[0-9:]{8} [0-9]{3}$", common.timeCounter(0, "a"))
        Assert.Matches("^a>.* : b>[0-9:]{8} [0-9]{3} \( *[0-9.]+ \)$", common.timeCounter(2, "b"))
    End Sub

    <Fact>
    Public Sub C16_LoginAndLogoutRecords()
        ' This is the row for the test process's own login, found by empty pgmid and intimes equal
        ' to sLoginTime; its outtimes must be 0 until setLogout.
        Dim inRow As String = "select * from stl06 where userid='tester' and pgmid='' and intimes=" & common.sLoginTime
        Assert.Equal(0L, Setup.Query(inRow).Rows(0)("outtimes"))
        ' setLogout must close tester's row even when sorgUserid holds another name; Finally
        ' restores "tester" for the other tests.
        common.sorgUserid = "boss"
        Try
            common.setLogout()
        Finally
            common.sorgUserid = "tester"
        End Try
        Assert.True(Setup.Query(inRow).Rows(0)("outtimes") > 0)
        ' updateLog kind 2 is expected to replace date, login time and logout time of the c16pgm
        ' row while pgmver stays "v1".
        common.insertLog("c16pgm", 1130307, 90000, 0, "v1")
        common.updateLog(2, "c16pgm", 1130308, 100000, 110000)
        Dim r As DataRow = Setup.Query("select * from stl06 where pgmid='c16pgm'").Rows(0)
        Assert.Equal({1130308L, 100000L, 110000L}, {r("indates"), r("intimes"), r("outtimes")})
        Assert.Equal("v1", r("pgmver"))
    End Sub

    <Fact>
    Public Sub C17_BatchJobProgress()
        ' insertProclog returns the new seq1, and a second call with the same program, function,
        ' value and parameter returns -1 instead.
        Dim seq As Long = common.insertProclog("c17pgm", "f1", 11312, " p=1")
        Assert.True(seq > 0)
        Assert.Equal(-1L, common.insertProclog("c17pgm", "f1", 11312, " p=1"))
        ' After kind 1 and kind 2, procmk is 2, begindt and enddt are both sDate, procmsg comes
        ' from the kind 2 call, and procparm has lost its leading space.
        common.updateProclog(1, seq, "")
        common.updateProclog(2, seq, "done")
        Dim r As DataRow = Setup.Query("select * from stl26 where seq1=" & seq).Rows(0)
        Assert.Equal({2L, CLng(common.sDate), CLng(common.sDate)}, {r("procmk"), r("begindt"), r("enddt")})
        Assert.Equal("done", r("procmsg"))
        Assert.Equal("p=1", r("procparm"))
        Assert.Equal("tester", r("userid"))
    End Sub

    <Fact>
    Public Sub C18_MessageCounts()
        ' Before gMessageMk is set, readMessageCnt returns an empty string.
        Assert.Equal("", common.readMessageCnt())
        common.gMessageMk = 1
        Try
            For i As Integer = 1 To 2
                ' Two stn11 mails to tester, with sendtime 10001 and 10002 and sendseq 1 and 2.
                comDB.executeSql("insert into stn11 (sendkind,senddt,sendtime,sendseq,recmail,subject) values (2," & common.sDate & ",1000" & i & "," & i & ",'tester',N'hello " & i & "')")
            Next
            ' Group 5 has an empty content1, so it is expected to count for tester, while group 6
            ' is not; gGrpList later lists 0 and 5 only.
            comDB.executeSql("insert into stl12 (msgkind,grpid,content1) values (99,5,'')")
            '只限 1001-1009 的群組, tester 不在其中
            comDB.executeSql("insert into std10 (userid,username) values ('1002',N'c18')")
            comDB.executeSql("insert into stl12 (msgkind,grpid,content1) values (99,6,'1001-1009')")
            common.sD10Grpid = 1
            For i As Integer = 1 To 2
                ' Two notices for group 5; with the two mails readMessageCnt gives 4 and writes
                ' one stl06 row with pgmid msglog.
                comDB.executeSql("insert into stl12 (msgkind,grpid,msgdt,msgtime,senduser,rmk1,vlddt,vldtime) values (1,5," & common.sDate & ",90" & i & ",'adm',N'notice',1991231,2359)")
            Next
            Assert.Equal("訊息(4)", common.readMessageCnt())
            Assert.Equal("0,5", common.gGrpList)
            Assert.Equal(1, Setup.Query("select * from stl06 where pgmid='msglog'").Rows.Count)
            Dim msg As String = common.readMessage()
            Assert.StartsWith("公告(2 件), 訊息(2 件)", msg)
            Assert.Contains("hello 2", msg)
            Assert.Contains("notice", msg)
        Finally
            ' The flags return to 0 for the other tests sharing common.
            common.gMessageMk = 0 : common.sD10Grpid = 0
        End Try
    End Sub
End Class
