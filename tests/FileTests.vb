Imports System.Text
Imports Xunit
Imports garvavan.com

'comIO 檔案 (F1, F2) 與 comDB 檔案/二進位欄位 (D12)
Public Class FileTests
    Public Sub New()
        Setup.Start()
    End Sub

    <Fact>
    Public Sub F1_TextFilesAndFacts()
        Dim f As String = Setup.WorkFile("f1.txt")
        Assert.Equal(-1, comIO.writeFileText(f, "中文abc"))
        Assert.Equal(7, comIO.getFileLen(f))
        Assert.Equal(7L, comIO.getFileLenB(f))
        Assert.Equal("中文abc", comIO.readFileTextBig(f, ""))
        Assert.Equal("中文abc", comIO.readFileTextAuto(f, "中文"))
        Assert.StartsWith(Format(Now, "yyyyMMdd"), CStr(comIO.getFileTime(f)))
        Dim u As String = Setup.WorkFile("f1u.txt")
        comIO.writeFileTextUTF(u, "中文")
        comIO.writeFileText(8, u, "+", -1)
        Assert.Equal("中文+", comIO.readFileText(u))
        Assert.Equal(10L, comIO.getFileLenB(u))
        comIO.writeFileText(3, u, "x中", -1)
        Assert.Equal("x中", comIO.readFileTextBig(u, ""))
        Dim c As String = Setup.WorkFile("f1copy.txt")
        comIO.fileCopy2(f, c)
        Assert.Equal("中文abc", comIO.readFileTextBig(c, ""))
        comIO.killFile(c)
        Assert.False(IO.File.Exists(c))
        Assert.Equal(0, comIO.getFileLen(c))
        Assert.Equal(0L, comIO.getFileTime(c))
        Assert.Equal("", comIO.readFileText(c))
        Assert.Equal(0, comIO.writeFileText(Setup.WorkFile("no/such/dir.txt"), "x"))
        Dim e As String = Setup.WorkFile("f1err.log")
        comIO.writeErrLog(e, "10.1.2.3", "first")
        comIO.writeErrLog(e, "", "second")
        Dim lines() As String = IO.File.ReadAllLines(e)
        Assert.Equal(2, lines.Length)
        Assert.Matches("^[0-9]{8} [0-9:]{8} \(10\.1\.2\.3\) first$", lines(0))
        Assert.Matches("^[0-9]{8} [0-9:]{8} second$", lines(1))
    End Sub

    <Fact>
    Public Sub F2_NumberedReadWriteSlots()
        Dim f As String = Setup.WorkFile("f2.txt")
        Assert.Equal(-1, comIO.writeFileOpen(3, f))
        comIO.writeFileLine(3, "line 1")
        comIO.writeFile(3, "line")
        comIO.writeFile(3, " 2" & ChrW(31))
        comIO.writeFileClose(3)
        Dim x As String = ""
        Assert.Equal(-1, comIO.readFileOpen(4, f))
        Assert.Equal(-1, comIO.readFileLine(4, x))
        Assert.Equal("line 1", x)
        Assert.Equal(-1, comIO.readFileLine(4, x))
        Assert.Equal("line 2", x)
        Assert.Equal(0, comIO.readFileLine(4, x))
        comIO.readFileClose(4)
        comIO.writeFileTextBig5(f, "中文" & vbCrLf & "b")
        Assert.Equal(-1, comIO.readFileOpenBig(5, f))
        Assert.Equal(-1, comIO.readFileLine(5, x))
        Assert.Equal("中文", x)
        comIO.readFileClose(5)
        comIO.writeFileTextUTF(f, New String("z"c, 9000))
        Assert.Equal(-1, comIO.readFileOpenUTF(6, f))
        Assert.Equal(-1, comIO.readFileData(6, x))
        Assert.Equal(8000, x.Length)
        Assert.Equal(-1, comIO.readFileData(6, x))
        Assert.Equal(1000, x.Length)
        comIO.readFileClose(6)
        Assert.Equal(0, comIO.readFileLine(99, x))
    End Sub

    <Fact>
    Public Sub D12_FilesAndBlobs()
        Dim f As String = Setup.WorkFile("d12.bin")
        IO.File.WriteAllBytes(f, Encoding.ASCII.GetBytes("hello world"))
        Dim b64 As String = comDB.fileToBase64(f)
        Assert.Equal(Convert.ToBase64String(Encoding.ASCII.GetBytes("hello world")), b64)
        Assert.Null(comDB.fileToBase64(Setup.WorkFile("missing.bin")))
        Assert.Equal("hello world", comDB.base64ToFile(b64, Setup.WorkFile("d12b.bin")))
        Assert.Equal("hello world", IO.File.ReadAllText(Setup.WorkFile("d12b.bin")))
        Assert.Equal("plain", comDB.base64ToFile("#@0000000005plain", Setup.WorkFile("d12c.txt")))
        Dim tb As New DataTable
        tb.Columns.Add("blob", GetType(Byte()))
        Dim r As DataRow = tb.NewRow
        comDB.imageFileSave(r, "blob", f)
        Assert.Equal("#@0000000011hello world", Encoding.ASCII.GetString(r("blob")))
        comDB.imageFileGen(r, "blob", Setup.WorkFile("d12d.bin"))
        Assert.Equal("hello world", IO.File.ReadAllText(Setup.WorkFile("d12d.bin")))
        comDB.imageFileSave(2, r, "blob", f)
        Assert.Equal("hello world", Encoding.ASCII.GetString(r("blob")))
        comDB.imageFileGen(Encoding.ASCII.GetBytes("raw"), "blob", Setup.WorkFile("d12e.bin"))
        Assert.Equal("raw", IO.File.ReadAllText(Setup.WorkFile("d12e.bin")))
    End Sub
End Class
