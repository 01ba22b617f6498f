' Stand-in for SQL Server's bcp utility (not the real one): loads a data file into a table through a bcp format file.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports garvavan.com

' 用法: bcp TABLE in DATAFILE -f FMTFILE -S SERVER [-d DB] [-b BATCH] [-C CODEPAGE] [-o OUTFILE] [-e ERRFILE] [-k] [-T]
' SERVER 是 XmlSvr 替身的網址; 資料列經專案自己的 DB mode 3 用戶端 (comDB) 寫入
Module Bcp
    '格式檔的一個主檔欄位
    Class Fld
        Public hostType As String
        Public prefix As Integer
        Public len As Integer
        Public term() As Byte
        Public col As String    '伺服器欄名, Nothing = 不載入
        Public enc As Encoding
    End Class

    Dim gOut As TextWriter = Console.Out
    Dim gErr As TextWriter
    Dim gTot As Long = -1    '已寫入的筆數, -1 = 還沒開始載入

    Function Main(args() As String) As Integer
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf findAssembly
        Return run(args)
    End Function

    '以 Windows 路徑 (目錄\bcp.exe) 啟動時 mono 的程式目錄少一層: 專案的組件改從 bcp.exe 所在目錄載入
    Function findAssembly(sender As Object, e As ResolveEventArgs) As Reflection.Assembly
        Dim xFile As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location.Replace("\", "/")), New Reflection.AssemblyName(e.Name).Name & ".exe")
        Return If(File.Exists(xFile), Reflection.Assembly.LoadFrom(xFile), Nothing)
    End Function

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Function run(args() As String) As Integer
        Dim opt As New Dictionary(Of String, String)
        Dim pos As New List(Of String)
        Dim i As Integer = 0
        Do While i < args.Length
            If args(i).Length = 2 AndAlso args(i)(0) = "-"c Then
                '帶值的選項 (大小寫有別, 同 bcp)
                If "abCdefFhiKLmoPrStUV".IndexOf(args(i)(1)) >= 0 AndAlso i + 1 < args.Length Then
                    opt(args(i)(1)) = args(i + 1)
                    i += 1
                Else
                    opt(args(i)(1)) = ""
                End If
            Else
                pos.Add(args(i))
            End If
            i += 1
        Loop
        Try
            If opt.ContainsKey("o") Then gOut = New StreamWriter(opt("o"), False) With {.AutoFlush = True}
            ' Only the error message is written here; bcp itself writes the rows it could not copy
            ' to the -e file.
            If opt.ContainsKey("e") Then gErr = New StreamWriter(opt("e"), False) With {.AutoFlush = True}
            ' Only the in direction is accepted; bcp also supports out, queryout and format.
            If pos.Count < 3 OrElse LCase(pos(1)) <> "in" Then Throw New Exception("usage: bcp TABLE in DATAFILE -f FMTFILE -S SERVER [-d DB] [-b BATCH] [-C CODEPAGE] [-o OUTFILE] [-e ERRFILE]")
            ' bcp can load without a format file using -c, -n or -w; here those are parsed as
            ' flags and ignored, so -f is required.
            If Not opt.ContainsKey("f") Then Throw New Exception("a format file (-f) is required")
            If Not opt.ContainsKey("S") Then Throw New Exception("a server (-S) is required")
            common.sCommand = " dbmode=3 dbcon='" & opt("S") & "'"
            common.getDecodeCmd()    '同程式啟動時讀命令列
            ' This is set whether or not -T is given, and -U and -P are parsed but ignored, unlike
            ' bcp, which uses them for SQL Server authentication.
            common.gLoginMk = 1    '已信任的連線 (-T), 不另登入
            common.sshowMsg = 1    '主控台程式: 錯誤不開訊息窗
            comDB.dataBaseOpen(1)
            Dim xTable As String = pos(0).Split("."c).Last
            Dim xCp As Integer = 950
            If opt.ContainsKey("C") AndAlso IsNumeric(opt("C")) Then xCp = CInt(opt("C"))
            Dim xFlds As List(Of Fld) = readFormat(opt("f"), xTable, Encoding.GetEncoding(xCp))
            Dim xBatch As Integer = If(opt.ContainsKey("b"), Val(opt("b")), 0)
            Return load(xTable, pos(2), xFlds, xBatch, opt.ContainsKey("k"), xCp = 65001)
        Catch ex As Exception
            gOut.WriteLine("Error = [bcp stand-in]" & ex.Message)
            If gErr IsNot Nothing Then gErr.WriteLine(ex.Message)
            If gTot >= 0 Then copied()
            Return 1
        Finally
            gOut.Flush()
            If gErr IsNot Nothing Then gErr.Close()
        End Try
    End Function

    Sub copied()
        gOut.WriteLine()
        gOut.WriteLine(Format(gTot, "0") & " rows copied.")
    End Sub

    '非 XML 格式檔: 版本, 欄數, 每個主檔欄位一行 (順序 型態 前置長度 長度 "結束字元" 伺服器欄序 欄名 [定序])
    Function readFormat(lFile As String, lTable As String, lEnc As Encoding) As List(Of Fld)
        Dim xLines As New List(Of String)
        For Each xLine As String In File.ReadAllLines(lFile, Encoding.GetEncoding(950))
            If xLine.Trim.Length > 0 Then xLines.Add(xLine)
        Next
        If xLines.Count < 2 OrElse Val(xLines(0)) <= 0 Then Throw New Exception("invalid format file version: " & lFile)
        Dim xCnt As Integer = Val(xLines(1))
        If xCnt <= 0 OrElse xLines.Count < xCnt + 2 Then Throw New Exception("format file " & lFile & " lists " & xCnt & " fields but has " & (xLines.Count - 2) & " field lines")
        '伺服器欄序對應資料表的欄位
        Dim xCols As DataTable = comDB.tableOpenTable(1, "select * from " & lTable & " where 0=1", lTable).table
        If xCols Is Nothing OrElse xCols.Columns.Count = 0 Then Throw New Exception("invalid object name " & lTable & ": " & comDB.getDBMsg())
        Dim xList As New List(Of Fld)
        For i As Integer = 1 To xCnt
            Dim t As List(Of String) = Regex.Matches(xLines(i + 1), """(?:[^""\\]|\\.)*""|\S+").Cast(Of Match).Select(Function(m) m.Value).ToList
            If t.Count < 7 OrElse Val(t(0)) <> i OrElse Not t(4).StartsWith("""") Then Throw New Exception("format file line " & (i + 2) & " is not a field line: " & xLines(i + 1))
            Dim f As New Fld With {.hostType = UCase(t(1)), .prefix = Val(t(2)), .len = Val(t(3))}
            ' bcp also accepts native host types such as SQLINT or SQLDATETIME in a format file;
            ' here any type but SQLCHAR and SQLNCHAR ends the load.
            Select Case f.hostType
                Case "SQLCHAR"
                    f.enc = lEnc
                Case "SQLNCHAR"
                    f.enc = Encoding.Unicode
                Case Else
                    Throw New Exception("host data type " & t(1) & " is not supported")
            End Select
            f.term = f.enc.GetBytes(Regex.Replace(t(4).Substring(1, t(4).Length - 2), "\\(.)",
                Function(m) If(m.Groups(1).Value = "t", vbTab, If(m.Groups(1).Value = "n", vbLf, If(m.Groups(1).Value = "r", vbCr, If(m.Groups(1).Value = "0", ChrW(0), m.Groups(1).Value))))))
            Dim xOrd As Integer = Val(t(5))
            If xOrd > xCols.Columns.Count Then Throw New Exception("server column " & xOrd & " (" & t(6) & ") is past the columns of " & lTable)
            If xOrd > 0 Then f.col = xCols.Columns(xOrd - 1).ColumnName
            If f.prefix = 0 AndAlso f.term.Length = 0 AndAlso f.len <= 0 Then Throw New Exception("field " & i & " has no length, prefix or terminator")
            xList.Add(f)
        Next
        Return xList
    End Function

    '資料檔依各欄的前置長度 / 結束字元 / 固定長度切開, 每批 (-b) 一次寫入
    Function load(lTable As String, lFile As String, lFlds As List(Of Fld), lBatch As Integer, lKeepNull As Boolean, lUtf8 As Boolean) As Integer
        Dim b() As Byte = File.ReadAllBytes(lFile)
        Dim p As Integer = 0
        If lUtf8 AndAlso b.Length >= 3 AndAlso b(0) = &HEF AndAlso b(1) = &HBB AndAlso b(2) = &HBF Then p = 3
        Dim xRows As New List(Of String)
        gTot = 0
        gOut.WriteLine("Starting copy...")
        Dim xRowNo As Integer = 0
        Do While p < b.Length
            xRowNo += 1
            Dim xNames As New List(Of String), xVals As New List(Of String)
            For Each f As Fld In lFlds
                Dim xLen As Integer
                If f.prefix > 0 Then
                    If p + f.prefix > b.Length Then Throw New Exception("unexpected end of file in row " & xRowNo)
                    Dim xPre(7) As Byte
                    Array.Copy(b, p, xPre, 0, f.prefix)
                    xLen = BitConverter.ToInt64(xPre, 0)
                    If f.prefix < 8 AndAlso xLen = (1L << (8 * f.prefix)) - 1 Then xLen = -1    '全 FF = NULL
                    p += f.prefix
                ElseIf f.term.Length > 0 Then
                    xLen = indexOf(b, f.term, p) - p
                    If xLen < 0 Then Throw New Exception("unexpected end of file in row " & xRowNo)
                Else
                    xLen = f.len
                End If
                If p + Math.Max(xLen, 0) > b.Length Then Throw New Exception("unexpected end of file in row " & xRowNo)
                Dim xVal As String = If(xLen < 0, Nothing, f.enc.GetString(b, p, xLen))
                p += Math.Max(xLen, 0)
                If f.term.Length > 0 Then
                    If indexOf(b, f.term, p) <> p Then Throw New Exception("row " & xRowNo & ": no terminator after field " & (lFlds.IndexOf(f) + 1))
                    p += f.term.Length
                End If
                If f.col Is Nothing Then Continue For
                '空欄位: 用欄位預設值 (-k 則為 NULL)
                If xVal Is Nothing OrElse xVal.Length = 0 Then
                    If Not lKeepNull Then Continue For
                    xNames.Add(f.col) : xVals.Add("null")
                Else
                    ' Each row becomes an ordinary INSERT, while bcp by default skips insert
                    ' triggers and constraint checks; -h and -m are parsed but ignored, and the
                    ' first bad row stops the load, unlike bcp's default limit of ten errors.
                    xNames.Add(f.col) : xVals.Add("N'" & xVal.Replace("'", "''") & "'")
                End If
            Next
            xRows.Add("insert into " & lTable & If(xNames.Count = 0, " default values", " (" & String.Join(",", xNames) & ") values (" & String.Join(",", xVals) & ")"))
            If lBatch > 0 AndAlso xRows.Count >= lBatch Then send(xRows, True)
        Loop
        send(xRows, lBatch > 0)
        copied()
        Return 0
    End Function

    '一批資料列寫入資料庫, 筆數加入 gTot
    Sub send(lRows As List(Of String), lShow As Boolean)
        If lRows.Count = 0 Then Return
        Dim xCnt As Integer = comDB.executeCommand(1, String.Join(";" & vbCrLf, lRows))    '資料原樣送出 (executeSql 會改寫 SQL 文字)
        lRows.Clear()
        If xCnt < 0 Then Throw New Exception(common.ErrStr)
        gTot += xCnt
        If lShow Then gOut.WriteLine(Format(xCnt, "0") & " rows sent to SQL Server. Total sent: " & Format(gTot, "0"))
    End Sub

    Function indexOf(lBytes() As Byte, lFind() As Byte, lStart As Integer) As Integer
        For i As Integer = lStart To lBytes.Length - lFind.Length
            Dim j As Integer = 0
            Do While j < lFind.Length AndAlso lBytes(i + j) = lFind(j)
                j += 1
            Loop
            If j = lFind.Length Then Return i
        Next
        Return -1
    End Function
End Module
