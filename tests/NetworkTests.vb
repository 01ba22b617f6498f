Imports System.Net
Imports System.Text
Imports Xunit
Imports garvavan.com

'郵件 (M1-M4), FTP (F4), 網頁 (W1), 執行程式 (C13): 本機的 aiosmtpd, pyftpdlib 與測試自己的網站
Public Class NetworkTests
    ''' <summary>
    ''' These fields are shared, so the servers and the site start once per test run. site being set
    ''' marks the setup as done.
    ''' </summary>
    Private Shared maildir, ftpDir, site As String
    Private Shared ftpUrl As String
    Private Shared servers As New List(Of Process)

    Public Sub New()
        Setup.Start()
        If site IsNot Nothing Then Return
        maildir = Setup.WorkFile("maildir")
        ' The tmp, new and cur folders make a maildir, and each delivered message is read from its
        ' new folder.
        For Each d As String In {"tmp", "new", "cur"}
            IO.Directory.CreateDirectory(IO.Path.Combine(maildir, d))
        Next
        ftpDir = Setup.WorkFile("ftproot")
        IO.Directory.CreateDirectory(ftpDir)
        Dim port As Integer = Setup.FreePort()
        ftpUrl = "ftp://127.0.0.1:" & port
        ' SMTP runs on the fixed port 25. FTP gets a free port, user fu with password fp, write
        ' access, and ftpDir as its root.
        Python("aiosmtpd -n -c aiosmtpd.handlers.Mailbox -l 127.0.0.1:25 " & maildir, 25)
        Python("pyftpdlib -i 127.0.0.1 -p " & port & " -u fu -P fp -w -d " & ftpDir, port)
        ' Kills the child servers when the app domain unloads.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() servers.ForEach(Sub(p) If Not p.HasExited Then p.Kill())
        ' sys0's email field carries the sender address and, after "|", the SMTP host. M1 expects
        ' mailInit to split it that way.
        comDB.executeSql("insert into std10 (userid,username,email) values ('sys0',N'郵件','mailer@test.example|127.0.0.1')")
        comDB.executeSql("insert into std10 (userid,username,email) values ('sys1',N'通知','notice@test.example')")
        comDB.executeSql("insert into std10 (userid,username,email) values ('bob',N'Bob','bob@test.example')")
        comDB.executeSql("insert into stc01 (orgid,chiname,ipmail) values ('ORG1',N'單位','org@test.example')")
        site = "http://127.0.0.2:" & Setup.FreePort() & "/"
        Dim web As New HttpListener
        web.Prefixes.Add(site)
        web.Start()
        Dim t As New Threading.Thread(Sub() Serve(web)) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Shared Sub Python(args As String, port As Integer)
        ' Starts the Python module and then tries a TCP connect up to 100 times at 100 ms. If the
        ' port never opens, it returns quietly and the dependent tests fail later.
        servers.Add(Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m " & args) With {.UseShellExecute = False}))
        For i As Integer = 1 To 100
            Try
                Using c As New Sockets.TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    '測試網站: /text, /echo (POST 內容), /bin, /data.xml, /page.xml
    Private Shared Sub Serve(web As HttpListener)
        ' Serves one request at a time. /chunk sends the same 256 bytes with chunked encoding, so
        ' no Content-Length is set, and unknown paths get 404 with an empty body.
        Do
            Dim c As HttpListenerContext = web.GetContext()
            Dim body() As Byte
            Select Case c.Request.Url.AbsolutePath
                Case "/text"
                    body = Encoding.UTF8.GetBytes(c.Request.HttpMethod & " hello 中文")
                Case "/echo"
                    body = Encoding.UTF8.GetBytes(New IO.StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd())
                Case "/bin"
                    body = Enumerable.Range(0, 256).Select(Function(x) CByte(x)).ToArray
                Case "/chunk"
                    c.Response.SendChunked = True
                    body = Enumerable.Range(0, 256).Select(Function(x) CByte(x)).ToArray
                Case "/data.xml"
                    body = Encoding.UTF8.GetBytes("<root><item><a>1</a><b>x</b></item><item><a>2</a><b>y</b></item></root>")
                Case "/page.xml"
                    body = Encoding.UTF8.GetBytes("<root><ul class=""k""><li>one<br>two</li></ul><p>a &amp; b</p></root>")
                Case Else
                    c.Response.StatusCode = 404
                    body = New Byte() {}
            End Select
            If Not c.Response.SendChunked Then c.Response.ContentLength64 = body.Length
            c.Response.OutputStream.Write(body, 0, body.Length)
            c.Response.Close()
        Loop
    End Sub

    '收到的信 (含 marker 的那封)
    Private Shared Function Mail(marker As String) As String
        ' Scans the new folder up to 50 times at 100 ms for a message containing marker, and
        ' returns "" if none turns up.
        For i As Integer = 1 To 50
            For Each f As String In IO.Directory.GetFiles(IO.Path.Combine(maildir, "new"))
                Dim m As String = IO.File.ReadAllText(f)
                If m.Contains(marker) Then Return m
            Next
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub M1_SmtpSettings()
        ' The expected values show that mailInit takes the sender, name and host from sys0 (port
        ' 0) and both system addresses from sys1.
        comMail.mailInit()
        Assert.Equal("mailer@test.example", common.sSmtpMail)
        Assert.Equal("郵件", common.sSmtpName)
        Assert.Equal("127.0.0.1", common.sSmtpId)
        Assert.Equal(0, common.sSmtpPort)
        Assert.Equal("notice@test.example", comMail.sysMail)
        Assert.Equal("notice@test.example", comMail.sysMail2)
    End Sub

    <Fact>
    Public Sub M2_QueueMailAndSend()
        IO.File.WriteAllText(Setup.WorkFile("m2a.txt"), "first attachment")
        IO.File.WriteAllText(Setup.WorkFile("m2b.txt"), "second attachment")
        ' The user id is resolved to an address through std10, and the missing third attachment is
        ' skipped, so attachcnt is 2. CRLF in the body becomes <br>.
        Assert.Equal(-1, comMail.insertMail(0, "bob", "M2 subject", "M2 body" & vbCrLf & "line 2", Setup.WorkFile("m2a.txt") & ";" & Setup.WorkFile("m2b.txt") & ";" & Setup.WorkFile("none.txt")))
        Dim m As String = Mail("M2 subject")
        Assert.Contains("To: bob@test.example", m)
        Assert.Contains("M2 body<br>line 2", m)
        Assert.Contains("filename=m2a.txt", m)
        Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("second attachment")), m)
        Dim r As DataRow = Setup.Query("select * from stn11 where subject='M2 subject'").Rows(0)
        ' The queue row is marked sent (sendmark 1) with today's date and "OK". stn12 holds one
        ' row per attachment under the same senddt, sendtime and sendseq.
        Assert.Equal({1L, 2L, CLng(common.sDate)}, {r("sendmark"), r("attachcnt"), r("retdt")})
        Assert.Equal("OK", r("rettext"))
        Assert.Equal(2, Setup.Query("select * from stn12 where senddt=" & r("senddt") & " and sendtime=" & r("sendtime") & " and sendseq=" & r("sendseq")).Rows.Count)
        '其他寫法: 單位代號, 直接位址, 使用者代號, 查不到的代號
        comMail.insertMail(0, "ORG1", "M2 org", "x", "", 1)
        Assert.Contains("To: org@test.example", Mail("M2 org"))
        Assert.Equal(1L, Setup.Query("select impmark from stn11 where subject='M2 org'").Rows(0)(0))
        comMail.insertMail(0, "", "", "carol@test.example", "Carol", "M2 direct", "x", "")
        Assert.Contains("To: carol@test.example", Mail("M2 direct"))
        comMail.insertMailUid(0, "bob", "M2 uid", "x", "", 0)
        Assert.Contains("To: bob@test.example", Mail("M2 uid"))
        ' An id not found but containing @ is used directly as the address.
        comMail.insertMailUid(0, "dave@test.example", "M2 unknown", "x", "", 0)
        Assert.Contains("To: dave@test.example", Mail("M2 unknown"))
        ' An id that resolves to nothing still gets today's retdt, but with rettext other than OK.
        comMail.insertMail(0, "noone", "M2 wrong", "x", "")
        Dim w As DataRow = Setup.Query("select * from stn11 where subject='M2 wrong'").Rows(0)
        Assert.Equal(CLng(common.sDate), w("retdt"))
        Assert.NotEqual("OK", w("rettext"))
    End Sub

    <Fact>
    Public Sub M3_SendMailNow()
        Dim no(1) As String
        ' Recipients are split on ";" and tagged #cc# or #bcc#, with names matched by position.
        ' X-RcptTo lists all three envelope recipients while no Bcc header is written.
        Assert.Equal(-1, comMail.sendMail3("me@test.example", "Me", "a@test.example;b@test.example#cc#;c@test.example#bcc#", "A;B;C", "M3 three", "body", 0, no))
        Dim m As String = Mail("M3 three")
        Assert.Contains("To: ""A"" <a@test.example>", m)
        Assert.Contains("Cc: ""B"" <b@test.example>", m)
        Assert.Contains("X-RcptTo: a@test.example, b@test.example, c@test.example", m)
        Assert.DoesNotContain("Bcc:", m)
        IO.File.WriteAllText(Setup.WorkFile("m3.txt"), "m3 attachment")
        ' getMailIP(1, ...) gives the cc form. An empty sender falls back to the sys0 mailer, and
        ' of the attachments only the existing m3.txt is sent.
        Assert.Equal(-1, comMail.sendMail2("", "", comMail.getMailIP(1, "d@test.example;e@test.example"), "", "M3 cc", "body", 2, {"", Setup.WorkFile("m3.txt"), Setup.WorkFile("none.txt")}))
        m = Mail("M3 cc")
        Assert.Contains("<mailer@test.example>", m)
        Assert.Contains("Cc: d@test.example, e@test.example", m)
        Assert.Contains("filename=m3.txt", m)
        ' An unusable address makes sendMail3 return 0.
        Assert.Equal(0, comMail.sendMail3("me@test.example", "Me", "bad address@", "", "M3 bad", "body", 0, no))
        '模式 3: 6 及 8 個參數的 sendMail 送出佇列
        comDB.executeSql("insert into stn11 (sendkind,senddt,sendtime,sendseq,sendmail,recmail,subject,msgtext) values (1," & common.sDate & ",1,31,'q@test.example','r@test.example','M3 queued six','q')")
        ' The six-argument call ignores its own text and sends the queued stn11 row. The
        ' eight-argument call with mode 0 returns 0.
        Assert.Equal(-1, comMail.sendMail("", "", "", "", "ignored", "ignored"))
        Assert.Contains("To: r@test.example", Mail("M3 queued six"))
        Assert.Equal(0, comMail.sendMail("s@test.example", "S", "t@test.example", "T", "M3 nothing queued", "x", 0, no))
    End Sub

    <Fact>
    Public Sub M4_FlushQueue()
        comDB.executeSql("insert into stn11 (sendkind,senddt,sendtime,sendseq,sendmail,recmail,subject,msgtext) values (1," & common.sDate & ",2,41,'q@test.example','u@test.example','M4 remote','q')")
        ' The call without arguments sends the row queued above.
        Assert.Equal(-1, comMail.sendMail())
        Assert.Contains("To: u@test.example", Mail("M4 remote"))
        comDB.executeSql("insert into stn11 (sendkind,sendmark,senddt,sendtime,sendseq,sendmail,recmail,subject,msgtext) values (1,0," & common.sDate & ",2,42,'q@test.example','v@test.example','M4 local','q')")
        comDB.executeSql("insert into stn11 (sendkind,sendmark,senddt,sendtime,sendseq,sendmail,recmail,subject,msgtext) values (1,0," & common.sDate & ",2,43,'q@test.example','nomail','M4 no at','q')")
        ' sendMail(1) handles rows with sendmark 0. The row with an address is sent and marked 1,
        ' while "nomail", which has no @, stays 0.
        Assert.Equal(-1, comMail.sendMail(1))
        Assert.Contains("To: v@test.example", Mail("M4 local"))
        Assert.Equal(1L, Setup.Query("select sendmark from stn11 where sendtime=2 and sendseq=42").Rows(0)(0))
        Assert.Equal(0L, Setup.Query("select sendmark from stn11 where sendtime=2 and sendseq=43").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub F4_Ftp()
        Dim f As String = Setup.WorkFile("f4.txt")
        IO.File.WriteAllText(f, "ftp text 中文")
        ' ftpUpload stores the file at the root under its own name and returns -1. ftpDownLoadFile
        ' returns the target folder and name joined with "\".
        Assert.Equal(-1, comIO.ftpUpload(ftpUrl, f, "fu", "fp"))
        Assert.Equal("ftp text 中文", IO.File.ReadAllText(IO.Path.Combine(ftpDir, "f4.txt")))
        Dim dl As String = Setup.WorkFile("f4dl")
        Assert.Equal(dl & "\got.txt", comIO.ftpDownLoadFile(ftpUrl, "f4.txt", dl, "got.txt", "fu", "fp", 0))
        Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(IO.Path.Combine(dl, "got.txt")))
        ' An empty remote folder downloads every listed file and returns the names.
        Dim all() As String = comIO.ftpDownLoad(ftpUrl, "", Setup.WorkFile("f4all"), "fu", "fp")
        Assert.Contains("f4.txt", all)
        Assert.Equal(IO.File.ReadAllBytes(f), IO.File.ReadAllBytes(Setup.WorkFile("f4all/f4.txt")))
        '子目錄: 列出的是檔名, 由該目錄下載
        IO.Directory.CreateDirectory(IO.Path.Combine(ftpDir, "f4sub"))
        IO.File.WriteAllText(IO.Path.Combine(ftpDir, "f4sub", "f4in.txt"), "in sub")
        ' A subfolder listing gives bare file names, and each file is fetched from that folder.
        Assert.Contains("f4in.txt", comIO.ftpDownLoad(ftpUrl, "f4sub", Setup.WorkFile("f4sub"), "fu", "fp"))
        Assert.Equal("in sub", IO.File.ReadAllText(Setup.WorkFile("f4sub/f4in.txt")))
        ' A wrong password returns 0, and gFptMsg names the URL and file but never the password.
        Assert.Equal(0, comIO.ftpUpload(ftpUrl, f, "fu", "wrong"))
        Assert.StartsWith("無法上傳檔案(" & ftpUrl & "/:" & f & ")", comIO.gFptMsg)
        Assert.DoesNotContain("wrong", comIO.gFptMsg)
    End Sub

    <Fact>
    Public Sub W1_HttpFetch()
        ' webQuery(url) sends POST, while mode 2 and webQueryText send GET; the echo shows UTF-8
        ' form text coming back unchanged.
        Assert.Equal("POST hello 中文", comDB.webQuery(site & "text"))
        Assert.Equal("GET hello 中文", comDB.webQuery(2, site & "text"))
        Assert.Equal("GET hello 中文", comDB.webQueryText(site & "text", "text/plain"))
        Assert.Equal("a=1&b=中", comDB.webQueryPost(site & "echo", "a=1&b=中", "application/x-www-form-urlencoded"))
        ' Given a file path, webQuery saves the text as UTF-16 and returns -1.
        Assert.Equal(-1, comDB.webQuery(site & "text", Setup.WorkFile("w1.txt")))
        Assert.Equal("GET hello 中文", Encoding.Unicode.GetString(IO.File.ReadAllBytes(Setup.WorkFile("w1.txt"))))
        ' webQueryData saves the bytes exactly for both the plain and the chunked reply. A 404
        ' gives 0 from all three file-saving calls.
        Assert.Equal(-1, comDB.webQueryData(site & "bin", Setup.WorkFile("w1.bin")))
        Assert.Equal(Enumerable.Range(0, 256).Select(Function(x) CByte(x)).ToArray, IO.File.ReadAllBytes(Setup.WorkFile("w1.bin")))
        Assert.Equal(-1, comDB.webQueryData(site & "chunk", Setup.WorkFile("w1c.bin")))
        Assert.Equal(Enumerable.Range(0, 256).Select(Function(x) CByte(x)).ToArray, IO.File.ReadAllBytes(Setup.WorkFile("w1c.bin")))
        Assert.Equal(0, comDB.webQueryData(site & "missing", Setup.WorkFile("w1m.bin")))
        Assert.Equal(0, comDB.webQuery(site & "missing", Setup.WorkFile("w1m.txt")))
        Assert.Equal(0, comDB.webQueryXml(site & "missing", Setup.WorkFile("w1m.xml")))
        Assert.Equal(-1, comDB.webQueryXml(site & "page.xml", Setup.WorkFile("w1.xml")))
        ' In the saved page, the ul and li tags are gone, <br> becomes $cr$, and the & of &amp; is
        ' written as $$.
        Assert.Equal("<root>one$cr$two$cr$<p>a $$amp; b</p></root>", IO.File.ReadAllText(Setup.WorkFile("w1.xml")))
        ' The repeated item elements become an "item" table of 2 rows, and row 1's b is y.
        Assert.Equal(2, comDB.getXmlDB(site & "data.xml", 1).Tables("item").Rows.Count)
        Assert.Equal("y", comDB.getXmlDB(site & "data.xml", 2).Tables("item").Rows(1)("b"))
        ' A closed port gives "" from webQuery, and a 404 gives Nothing from webQueryText.
        Assert.Equal("", comDB.webQuery("http://127.0.0.2:9/text"))
        Assert.Null(comDB.webQueryText(site & "missing", "text/plain"))
    End Sub

    <Fact>
    Public Sub C13_RunProgramOrPage()
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' With wait set to True, apShell returns only after the program ends, reporting -1 on
        ' success and 0 for an empty command.
        Assert.Equal(-1, common.apShell("/bin/sleep 1", True))
        Assert.True(sw.ElapsedMilliseconds >= 1000)
        Assert.Equal(-1, common.apShell("/usr/bin/touch " & Setup.WorkFile("c13flag"), True))
        Assert.True(IO.File.Exists(Setup.WorkFile("c13flag")))
        Assert.Equal(-1, common.apShell("/usr/bin/curl -s -o " & Setup.WorkFile("c13.txt") & " " & site & "text", True))
        Assert.Equal("GET hello 中文", IO.File.ReadAllText(Setup.WorkFile("c13.txt")))
        Assert.Equal(0, common.apShell("", True))
        '網頁: 以 dbcon 的位置開啟 (mono 無法以 shell 開啟網址, 錯誤訊息記下該位址)
        comDB.runWeb("c13page.html")
        ' runWeb builds the address by removing XmlSvr.aspx from DbCon and appending the page. The
        ' stl07 log row must contain that address after "程式:".
        Assert.Equal(1, Setup.Query("select * from stl07 where content1 like '%程式:" & Setup.DbCon.Replace("XmlSvr.aspx", "") & "c13page.html%'").Rows.Count)
    End Sub
End Class
