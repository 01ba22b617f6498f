Imports Xunit
Imports garvavan.com

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'程式啟動: 先起 XmlSvr 替身 (127.0.0.2, 空閒埠, 新資料庫檔), 再與 garvavancom.exe 相同, 由命令列參數執行 common.sysInit
Public Module Setup
    ''' <summary>
    ''' WorkDir sits in the temp folder, named with the test process id, so separate test runs do
    ''' not share files or the database file.
    ''' </summary>
    Public WorkDir As String
    Public DbFile As String
    Public FileDir As String
    Public DbCon As String
    Private server As Process

    Public Sub Start()
        ' Later callers return here and reuse the running server and the sysInit state.
        If server IsNot Nothing Then Return
        WorkDir = IO.Path.Combine(IO.Path.GetTempPath(), "garvtest" & Process.GetCurrentProcess.Id)
        IO.Directory.CreateDirectory(WorkDir)
        DbFile = WorkFile("xmlsvr.db")
        FileDir = WorkFile("files")
        Dim port As Integer = FreePort()
        DbCon = "http://127.0.0.2:" & port & "/XmlSvr.aspx"
        server = StartMono("xmlsvr.exe", "http://127.0.0.2:" & port & "/ " & DbFile & " " & FileDir)
        ' Start blocks until xmlsvr prints a line beginning "listening"; if its output ends first,
        ' startup fails.
        Do
            Dim line As String = server.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New Exception("xmlsvr did not start")
            If line.StartsWith("listening") Then Exit Do
        Loop
        ' Both events kill the server if it is still running when the test domain or process ends.
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf StopServer
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf StopServer
        ' These are RunProgram's arguments with uid=tester, so in-process calls act as user
        ' tester.
        common.sCommand = " dbmode=3 dbcon='" & DbCon & "' uid=tester SMSG=2 WRK=" & WorkDir
        common.sysInit()
    End Sub

    Private Sub StopServer(sender As Object, e As EventArgs)
        If Not server.HasExited Then server.Kill()
    End Sub

    '本機 127.0.0.2 上的空閒埠
    Public Function FreePort() As Integer
        ' Port 0 makes the system choose a free port, read back before the listener stops.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.2"), 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    '以 mono 執行測試目錄下的程式
    Public Function StartMono(exe As String, args As String) As Process
        ' The exe is looked up beside the test assembly, and output is redirected because Start
        ' reads the server's lines.
        Dim p As New ProcessStartInfo("mono", IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Setup).Assembly.CodeBase).LocalPath), exe) & " " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = WorkDir}
        Return Process.Start(p)
    End Function

    '工作目錄下的檔名
    Public Function WorkFile(name As String) As String
        Return IO.Path.Combine(WorkDir, name)
    End Function

    '讀回資料庫的查詢結果 (程式自己的 tableOpen)
    Public Function Query(sql As String) As DataTable
        ' Every Query uses slot 190 of comDB.tableOpen.
        comDB.tableOpen(1, 190, sql, "")
        Return comDB.tableGetSource(190)
    End Function
End Module
