' Stand-in for the XmlSvr database server (DB mode 3): answers the library's HTTP requests from a SQLite file. Not the real server.
Option Compare Text

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Mono.Data.Sqlite
Imports garvavan.com

' 啟動: mono xmlsvr.exe http://127.0.0.2:PORT/ DBFILE [FILEDIR]
' 逐一處理請求 (sys=N), 回覆一律 HTTP 200 UTF-8 文字, 錯誤回 #err#='...'
Module XmlSvr
    Dim gConn As SqliteConnection
    Dim gFileDir As String
    Dim gBuf As New Dictionary(Of String, StringBuilder)    'sys 12/13 的 SQL 暫存
    Const cRE As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    '查詢結果: 欄名, 型態代碼 (1,2,10,20,30), 每列的值 (Nothing = NULL)
    Class QRes
        Public names As New List(Of String)
        Public types As New List(Of Integer)
        Public rows As New List(Of String())
    End Class

    Sub Main(args() As String)
        If args.Length < 2 Then
            Console.WriteLine("usage: xmlsvr.exe http://127.0.0.2:PORT/ DBFILE [FILEDIR]")
            Environment.Exit(1)
        End If
        Dim xDbFile As String = Path.GetFullPath(args(1))
        If args.Length > 2 Then
            gFileDir = Path.GetFullPath(args(2))
        Else
            gFileDir = Path.Combine(Path.GetDirectoryName(xDbFile), Path.GetFileNameWithoutExtension(xDbFile) & "_files")
        End If
        Dim xNew As Boolean = Not File.Exists(xDbFile)
        gConn = New SqliteConnection("Data Source=" & xDbFile)
        gConn.Open()
        ' With synchronous off, SQLite does not wait for writes to reach disk, so a crash or power
        ' loss can lose committed changes or damage the file, whereas SQL Server commits durably.
        runNon("PRAGMA synchronous=OFF", Nothing)
        If xNew Then
            '新資料庫: 執行 schema.sql, 再建 sysobjects view
            Dim xSchema As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
            xSchema = Regex.Replace(xSchema, "--[^\r\n]*", "")
            For Each xStmt As String In xSchema.Split(";"c)
                If xStmt.Trim.Length > 0 Then runNon(xStmt, Nothing)
            Next
            ' SQL Server's sysobjects lists every kind of object with its own xtype; this view
            ' lists only tables, each as 'U'.
            runNon("create view sysobjects as select name, 'U' xtype, 'U' type from sqlite_master where type='table'", Nothing)
        End If
        Dim xListener As New HttpListener
        xListener.Prefixes.Add(args(0))
        xListener.Start()
        Console.WriteLine("listening " & args(0))
        Do
            Dim xCtx As HttpListenerContext = xListener.GetContext()
            Dim xReply As String
            Try
                xReply = answer(xCtx.Request)
            Catch ex As Exception
                xReply = errText(ex.Message)
                Console.Error.WriteLine(ex.ToString)
            End Try
            If Left(xReply, 6) = "#err#=" Then Console.Error.WriteLine(xCtx.Request.Url.Query & " " & xReply)
            Try
                Dim xByte() As Byte = New UTF8Encoding(False).GetBytes(xReply)
                xCtx.Response.StatusCode = 200
                xCtx.Response.ContentType = "text/plain; charset=utf-8"
                xCtx.Response.ContentLength64 = xByte.Length
                xCtx.Response.OutputStream.Write(xByte, 0, xByte.Length)
                xCtx.Response.Close()
            Catch ex As Exception
                Console.Error.WriteLine("reply failed: " & ex.Message)
            End Try
        Loop
    End Sub

    Function errText(lMsg As String) As String
        lMsg = (lMsg & "").Replace("'", """").Replace(vbCr, " ").Replace(vbLf, " ")
        Return "#err#='" & lMsg & "'"
    End Function

    '解開請求並依 sys 處理
    Function answer(lReq As HttpListenerRequest) As String
        Dim xSys As Integer = Val(lReq.QueryString("sys") & "")
        Dim xBody As String
        Using xReader As New StreamReader(lReq.InputStream, Encoding.ASCII)
            xBody = xReader.ReadToEnd()
        End Using
        If Val(lReq.QueryString("ver") & "") <= 1 Then xBody = comDB.changeParm(2, xBody)
        Dim p As New Dictionary(Of Integer, String)
        Dim c As New Dictionary(Of Integer, Byte())
        Dim xCer As Integer
        For Each xItem As String In xBody.Split(" "c)
            Dim k As Integer = InStr(xItem, "=")
            If k < 3 OrElse Left(xItem, 3) = "p0=" Then Continue For    'p0 是表頭, 不用
            Dim xIdx As Integer = Val(Mid(xItem, 2, k - 2))
            Dim xVal As String = Mid(xItem, k + 1)
            If Left(xItem, 1) = "p" Then
                p(xIdx) = If(xVal = "", "", common.decodeText(1, xVal, xCer))
            ElseIf Left(xItem, 1) = "c" Then
                Dim xByte() As Byte = Nothing
                If xVal <> "" Then xByte = common.decodeStream(1, xVal, xCer)
                c(xIdx) = If(xByte, New Byte() {})
            End If
        Next
        Dim p1 As String = If(p.ContainsKey(1), p(1), "")
        Dim p2 As String = If(p.ContainsKey(2), p(2), "")
        Dim p3 As String = If(p.ContainsKey(3), p(3), "")
        Dim c1() As Byte = If(c.ContainsKey(1), c(1), New Byte() {})

        Select Case xSys
            Case 1
                Return toXml(query(p1, True))
            Case 2
                Dim xRes As QRes = query(p1, True)
                If xRes.rows.Count = 0 OrElse xRes.names.Count = 0 Then Return ""
                Return If(xRes.rows(0)(0), "")
            Case 3
                Return toCsv(query(p1, True))
            Case 10
                Return Format(execSql(p1), "0")
            Case 12
                If Not gBuf.ContainsKey(p2) Then gBuf(p2) = New StringBuilder
                gBuf(p2).Append(p1)
                Return "1"
            Case 13
                If Not gBuf.ContainsKey(p2) Then Return errText("no buffer " & p2)
                Dim xSql As String = gBuf(p2).ToString
                gBuf.Remove(p2)
                Return Format(execSql(xSql), "0")
            Case 80, 81
                Dim xFile As String = upFile(p1, p3)
                Using xStream As New FileStream(xFile, If(xSys = 80, FileMode.Create, FileMode.Append))
                    xStream.Write(c1, 0, c1.Length)
                End Using
                Return "1"
            Case 11
                Dim xFile As String = upFile(p1, p3)
                Return Format(execSql(Encoding.Default.GetString(File.ReadAllBytes(xFile))), "0")
            Case 30
                Dim xLines As New List(Of String)
                For Each xRow As String() In helpIndex(p1).rows
                    xLines.Add(xRow(0) & ":+" & Replace(xRow(2), ", ", "+"))
                Next
                Return String.Join(vbCrLf, xLines)
            Case 96
                Return bulkCopy(p1)
            Case 120
                Return sendQueue()
            Case Else
                Return errText("unknown sys " & Format(xSys, "0"))
        End Select
    End Function

    '上傳檔案位置: FILEDIR/p3/p1
    Function upFile(lName As String, lDir As String) As String
        lDir = (lDir & "").Replace("\", "/").Replace("..", "").Trim("/"c)
        Dim xDir As String = Path.Combine(gFileDir, lDir)
        Directory.CreateDirectory(xDir)
        Return Path.Combine(xDir, Path.GetFileName((lName & "").Replace("\", "/")))
    End Function

    ' SQL Server 語法轉 SQLite: 回傳逐句的 SQL, lParm 收 |||@col@[base64 的參數
    ' lText = True 時參數為文字 (UTF-16), 否則為 bytes
    Function prepSql(lSql As String, lText As Boolean, lParm As Dictionary(Of String, Object)) As List(Of String)
        Dim xSql As String = RTrim(lSql & "")
        '去掉結尾的 /* ... */
        If xSql.EndsWith("*/") AndAlso xSql.LastIndexOf("/*") >= 0 Then xSql = xSql.Substring(0, xSql.LastIndexOf("/*"))
        '字串常數先收起來 (N'..' 去掉 N), 換成 \x01n\x01
        Dim xLit As New List(Of String)
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        Do While i < xSql.Length
            Dim ch As Char = xSql(i)
            If ch = "'"c Then
                Dim j As Integer = i + 1
                Do While j < xSql.Length
                    If xSql(j) = "'"c Then
                        If j + 1 < xSql.Length AndAlso xSql(j + 1) = "'"c Then
                            j += 2
                            Continue Do
                        End If
                        Exit Do
                    End If
                    j += 1
                Loop
                If j >= xSql.Length Then j = xSql.Length - 1
                Dim n As Integer = sb.Length
                ' Dropping N makes no difference here, since SQLite text is Unicode, while in SQL
                ' Server a literal without N is converted to the database code page and can lose
                ' characters.
                If n > 0 AndAlso (sb(n - 1) = "N"c OrElse sb(n - 1) = "n"c) AndAlso (n = 1 OrElse Not isIdChar(sb(n - 2))) Then sb.Length = n - 1
                sb.Append(ChrW(1)).Append(xLit.Count).Append(ChrW(1))
                xLit.Add(xSql.Substring(i, j - i + 1))
                i = j + 1
            Else
                sb.Append(ch)
                i += 1
            End If
        Loop
        xSql = sb.ToString
        '|||@col@[base64 參數
        Dim xPos As Integer = InStr(xSql, "|||")
        If xPos > 0 Then
            Dim xTail As String = Mid(xSql, xPos)
            xSql = Left(xSql, xPos - 1)
            For Each xPart As String In Split(xTail, "|||")
                Dim k As Integer = InStr(xPart, "[")
                If k < 2 Then Continue For
                Dim xName As String = Trim(Left(xPart, k - 1))
                Dim xB64 As String = Regex.Match(Mid(xPart, k + 1), "^[^\s]*").Value
                Dim xByte() As Byte = Convert.FromBase64String(xB64)
                Dim xNew As String = "@b" & Format(lParm.Count, "0") & "x"
                If lText Then
                    lParm(xNew) = Encoding.Unicode.GetString(xByte)
                Else
                    lParm(xNew) = xByte
                End If
                xSql = Replace(xSql, xName, xNew) & ""
            Next
        End If
        Dim xList As New List(Of String)
        For Each xStmt As String In xSql.Split(";"c)
            If xStmt.Trim.Length = 0 Then Continue For
            xStmt = Regex.Replace(xStmt, "\s*with\s*\(\s*nolock\s*\)", " ", cRE)
            ' SQL Server's getdate() returns a datetime with fractional seconds; this yields local
            ' time as text, to the whole second, in yyyy/MM/dd HH:mm:ss form.
            xStmt = Regex.Replace(xStmt, "\bgetdate\s*\(\s*\)", "strftime('%Y/%m/%d %H:%M:%S','now','localtime')", cRE)
            'top n / top (n) -> limit n
            Dim xTop As Match = Regex.Match(xStmt, "\bselect(\s+distinct)?\s+top\s*(?:\(\s*(\d+)\s*\)|(\d+))", cRE)
            ' Every top is removed but only the first count is appended, as one limit at the end
            ' of the statement, so a top inside a subquery or union limits the whole result
            ' instead, unlike SQL Server.
            If xTop.Success Then
                xStmt = Regex.Replace(xStmt, "\bselect(\s+distinct)?\s+top\s*(?:\(\s*(\d+)\s*\)|(\d+))", "select$1", cRE)
                xStmt = RTrim(xStmt) & " limit " & xTop.Groups(2).Value & xTop.Groups(3).Value
            End If
            'delete top (n) from T where ... -> rowid 取前 n 筆
            xStmt = Regex.Replace(xStmt, "^\s*delete\s+top\s*\(\s*(\d+)\s*\)\s+from\s+(\S+)(.*)$", "delete from $2 where rowid in (select rowid from $2$3 limit $1)", cRE)
            xStmt = Regex.Replace(xStmt, "^\s*delete\s+(?!from\b)", "delete from ", cRE)
            'like 'st[mw]02' 的字元集合: SQLite 的 like 沒有, 改用 glob
            xStmt = Regex.Replace(xStmt, "\blike\s+" & ChrW(1) & "(\d+)" & ChrW(1), Function(m) If(xLit(CInt(m.Groups(1).Value)).Contains("["), "glob " & xLit(CInt(m.Groups(1).Value)).Replace("%", "*").Replace("_", "?"), m.Value), cRE)
            xStmt = Regex.Replace(xStmt, "^\s*insert\s+(?!into\b)", "insert into ", cRE)
            ' Unlike SQL Server's TRUNCATE TABLE, this delete does not reset an identity seed.
            xStmt = Regex.Replace(xStmt, "^\s*truncate\s+table\s+", "delete from ", cRE)
            ' SQL Server's SELECT INTO copies column types and the identity property; SQLite's
            ' CREATE TABLE AS keeps only affinity types, with no keys or constraints.
            xStmt = Regex.Replace(xStmt, "^\s*select\s+(.*?)\s+into\s+(\S+)\s+from\s", "create table $2 as select $1 from ", cRE)
            'update T set T.a=b.a, ... from X b where ...: SQLite 的 set 欄名不帶表名
            xStmt = Regex.Replace(xStmt, "^(\s*update\s+(\w+)\s+set\s)(.*?)(\sfrom\s)", Function(m) m.Groups(1).Value & Regex.Replace(m.Groups(3).Value, "\b" & m.Groups(2).Value & "\.", "", cRE) & m.Groups(4).Value, cRE)
            '放回字串常數
            xStmt = Regex.Replace(xStmt, ChrW(1) & "(\d+)" & ChrW(1), Function(m) xLit(CInt(m.Groups(1).Value)))
            xList.Add(xStmt)
        Next
        Return xList
    End Function

    Function isIdChar(lChar As Char) As Boolean
        Return Char.IsLetterOrDigit(lChar) OrElse lChar = "_"c OrElse lChar = "@"c OrElse lChar = "#"c OrElse lChar = "$"c
    End Function

    Function newCmd(lSql As String, lParm As Dictionary(Of String, Object)) As SqliteCommand
        Dim xCmd As New SqliteCommand(lSql, gConn)
        If lParm IsNot Nothing Then
            For Each xKey As String In lParm.Keys
                If InStr(lSql, xKey) > 0 Then xCmd.Parameters.Add(New SqliteParameter(xKey, lParm(xKey)))
            Next
        End If
        Return xCmd
    End Function

    Function runNon(lSql As String, lParm As Dictionary(Of String, Object)) As Integer
        Using xCmd As SqliteCommand = newCmd(lSql, lParm)
            Return xCmd.ExecuteNonQuery()
        End Using
    End Function

    '執行 (sys 10/11/13): 回傳異動筆數合計
    Function execSql(lSql As String) As Integer
        Dim xParm As New Dictionary(Of String, Object)
        Dim xCnt As Integer = 0
        For Each xStmt As String In prepSql(lSql, False, xParm)
            Dim xRc As Integer = runNon(xStmt, xParm)
            If xRc > 0 Then xCnt += xRc
        Next
        Return xCnt
    End Function

    '查詢 (sys 1/2/3): 前面的敘述照執行, 最後一句讀出結果
    Function query(lSql As String, lText As Boolean, Optional lParm As Dictionary(Of String, Object) = Nothing) As QRes
        Dim xParm As New Dictionary(Of String, Object)(If(lParm, New Dictionary(Of String, Object)))
        Dim xList As List(Of String) = prepSql(lSql, lText, xParm)
        Dim xRes As New QRes
        If xList.Count = 0 Then Return xRes
        For i As Integer = 0 To xList.Count - 2
            runNon(xList(i), xParm)
        Next
        Dim xLast As String = xList(xList.Count - 1)
        Dim xHelp As Match = Regex.Match(xLast, "^\s*(exec\s+)?sp_helpindex\s+'(.*)'\s*$", cRE)
        If xHelp.Success Then Return helpIndex(Replace(xHelp.Groups(2).Value, "''", "'"))
        Using xCmd As SqliteCommand = newCmd(xLast, xParm)
            Using xReader As SqliteDataReader = xCmd.ExecuteReader()
                For i As Integer = 0 To xReader.FieldCount - 1
                    xRes.names.Add(xReader.GetName(i))
                    Dim xType As String = ""
                    Try
                        xType = xReader.GetDataTypeName(i)
                    Catch ex As Exception
                    End Try
                    xRes.types.Add(typeCode(xType))
                Next
                Do While xReader.Read()
                    Dim xRow(xReader.FieldCount - 1) As String
                    For i As Integer = 0 To xReader.FieldCount - 1
                        xRow(i) = valText(xReader, i, xRes.types(i))
                    Next
                    xRes.rows.Add(xRow)
                Loop
            End Using
        End Using
        For i As Integer = 0 To xRes.types.Count - 1
            If xRes.types(i) = 0 Then xRes.types(i) = 10
        Next
        Return xRes
    End Function

    '宣告型態 -> 代碼 (同 comDB.getDataType); 0 = 未宣告, 依值決定
    Function typeCode(lType As String) As Integer
        lType = LCase(lType & "")
        If lType Like "*int*" Then Return 1
        If lType Like "*float*" OrElse lType Like "*real*" OrElse lType Like "*money*" OrElse lType Like "*dec*" OrElse lType Like "*numeric*" OrElse lType Like "*double*" Then Return 2
        If lType Like "*char*" OrElse lType Like "*text*" OrElse lType Like "*string*" Then Return 10
        If lType Like "*image*" OrElse lType Like "*binary*" OrElse lType Like "*blob*" OrElse lType Like "*byte*" Then Return 20
        If lType Like "*date*" OrElse lType Like "*time*" Then Return 30
        Return 0
    End Function

    '一個欄位值的文字; 未宣告型態的欄位, 以第一個非 NULL 值決定代碼
    Function valText(lReader As SqliteDataReader, i As Integer, ByRef lType As Integer) As String
        If lReader.IsDBNull(i) Then Return Nothing
        Dim xVal As Object
        Try
            xVal = lReader.GetValue(i)
        Catch ex As Exception
            xVal = lReader.GetString(i)    '日期格式不合時取原文字
        End Try
        If lType = 0 Then
            If TypeOf xVal Is Long OrElse TypeOf xVal Is Integer Then
                lType = 1
            ElseIf TypeOf xVal Is Double OrElse TypeOf xVal Is Decimal Then
                lType = 2
            ElseIf TypeOf xVal Is Byte() Then
                lType = 20
            Else
                lType = 10
            End If
        End If
        If TypeOf xVal Is Byte() Then Return Convert.ToBase64String(xVal)
        If TypeOf xVal Is Date Then Return Format(xVal, "yyyy/MM/dd HH:mm:ss")
        If TypeOf xVal Is String Then Return xVal
        Return Convert.ToString(xVal, CultureInfo.InvariantCulture)
    End Function

    ' sys 1 的 XML: fld (name,type) 依欄位順序, 每列 row, 子元素 c0,c1... 依欄位順序全寫
    Function toXml(lRes As QRes) As String
        Dim sb As New StringBuilder
        Using xw As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            xw.WriteStartElement("data")
            For i As Integer = 0 To lRes.names.Count - 1
                xw.WriteStartElement("fld")
                xw.WriteElementString("name", lRes.names(i))
                xw.WriteElementString("type", Format(lRes.types(i), "0"))
                xw.WriteEndElement()
            Next
            For Each xRow As String() In lRes.rows
                xw.WriteStartElement("row")
                For i As Integer = 0 To xRow.Length - 1
                    Dim xVal As String = xRow(i)
                    If xVal Is Nothing Then
                        xVal = If(lRes.types(i) < 10, "0", "")
                    ElseIf lRes.types(i) = 10 Then
                        xVal = xVal.Replace(vbCrLf, "@23@").Replace(vbCr, "@13@").Replace(vbLf, "@10@")
                        xVal = Regex.Replace(xVal, "[\x00-\x1F]", " ")
                    End If
                    xw.WriteStartElement("c" & Format(i, "0"))
                    xw.WriteString(xVal)
                    xw.WriteFullEndElement()
                Next
                xw.WriteEndElement()
            Next
            xw.WriteEndElement()
        End Using
        Return sb.ToString
    End Function

    ' sys 3 的 CSV
    Function toCsv(lRes As QRes) As String
        Dim sb As New StringBuilder
        Dim xLine As New List(Of String)
        For Each xName As String In lRes.names
            xLine.Add(csvItem(xName))
        Next
        sb.Append(String.Join(",", xLine)).Append(vbCrLf)
        For Each xRow As String() In lRes.rows
            xLine.Clear()
            For Each xVal As String In xRow
                xLine.Add(csvItem(If(xVal, "")))
            Next
            sb.Append(String.Join(",", xLine)).Append(vbCrLf)
        Next
        Return sb.ToString
    End Function

    Function csvItem(lVal As String) As String
        If lVal.IndexOfAny(New Char() {","c, """"c, ChrW(13), ChrW(10)}) >= 0 Then Return """" & Replace(lVal, """", """""") & """"
        Return lVal
    End Function

    ' sp_helpindex: index_name, index_description, index_keys ("a, b"); 主鍵名稱含 pkey
    Function helpIndex(lTable As String) As QRes
        Dim xRes As New QRes
        xRes.names.AddRange(New String() {"index_name", "index_description", "index_keys"})
        xRes.types.AddRange(New Integer() {10, 10, 10})
        Dim xParm As New Dictionary(Of String, Object) From {{"@t", Trim(lTable)}}
        If colList("select count(*) from sqlite_master where name=@t collate nocase", xParm)(0) = "0" Then
            Throw New Exception("The object " & lTable & " does not exist")
        End If
        Dim xKeys As List(Of String) = colList("select name from pragma_table_info(@t) where pk>0 order by pk", xParm)
        If xKeys.Count > 0 Then
            ' SQL Server reports the primary key under its constraint name, and as nonclustered
            ' when it is; here it is always pkey_ plus the table name and always described as
            ' clustered.
            xRes.rows.Add(New String() {"pkey_" & Trim(lTable), "clustered, unique, primary key located on PRIMARY", String.Join(", ", xKeys)})
        End If
        Dim xIdx As New List(Of String())
        Using xCmd As SqliteCommand = newCmd("select name, ""unique"" from pragma_index_list(@t) where origin<>'pk' order by name", xParm)
            Using xReader As SqliteDataReader = xCmd.ExecuteReader()
                Do While xReader.Read()
                    xIdx.Add(New String() {xReader.GetString(0), Convert.ToString(xReader.GetValue(1))})
                Loop
            End Using
        End Using
        For Each xItem As String() In xIdx
            Dim xCols As List(Of String) = colList("select name from pragma_index_info(@i) order by seqno", New Dictionary(Of String, Object) From {{"@i", xItem(0)}})
            xRes.rows.Add(New String() {xItem(0), "nonclustered" & If(xItem(1) = "1", ", unique", "") & " located on PRIMARY", String.Join(", ", xCols)})
        Next
        ' A table without keys or indexes gives an empty result here, whereas SQL Server's
        ' sp_helpindex returns no result set and prints that the object has no indexes.
        Return xRes
    End Function

    '第一欄的所有值
    Function colList(lSql As String, lParm As Dictionary(Of String, Object)) As List(Of String)
        Dim xList As New List(Of String)
        Using xCmd As SqliteCommand = newCmd(lSql, lParm)
            Using xReader As SqliteDataReader = xCmd.ExecuteReader()
                Do While xReader.Read()
                    xList.Add(Convert.ToString(xReader.GetValue(0), CultureInfo.InvariantCulture))
                Loop
            End Using
        End Using
        Return xList
    End Function

    ' sys 120: 寄出 stn11 佇列 (sendkind=1, retdt=0) 與 stn12 附件, SMTP 主機取自 std10 sys0 (addr|host[:port])
    Function sendQueue() As String
        Dim xSys0 As String = String.Join("", colList("select email from std10 where userid='sys0'", Nothing))
        Dim xHost As String = Trim(Mid(xSys0, InStr(xSys0, "|") + 1))
        Dim xSmtp As New Net.Mail.SmtpClient(Split(xHost, ":")(0), If(InStr(xHost, ":") > 0, Val(Split(xHost, ":")(1)), 25))
        Dim xCnt As Integer = 0
        For Each r As String() In query("select senddt,sendtime,sendseq,sendmail,sendnm,recmail,recnm,subject,msgtext from stn11 where sendkind=1 and retdt=0", True).rows
            Dim xKey As New Dictionary(Of String, Object) From {{"@dt", r(0)}, {"@tm", r(1)}, {"@sq", r(2)}}
            Dim xRet As String = "OK"
            Try
                Dim xMsg As New Net.Mail.MailMessage With {.Subject = r(7), .Body = Replace(r(8), vbCrLf, "<br>"), .IsBodyHtml = True,
                    .From = New Net.Mail.MailAddress(If(InStr(r(3), "@") > 0, Trim(r(3)), Trim(Split(xSys0, "|")(0))), Trim(r(4)))}
                For Each xTo As String In Split(r(5), ";")
                    If InStr(xTo, "#bcc#") > 0 Then
                        xMsg.Bcc.Add(Trim(Replace(xTo, "#bcc#", "")))
                    ElseIf InStr(xTo, "#cc#") > 0 Then
                        xMsg.CC.Add(Trim(Replace(xTo, "#cc#", "")))
                    ElseIf InStr(xTo, "@") > 0 Then
                        xMsg.To.Add(Trim(xTo))
                    End If
                Next
                For Each f As String() In query("select filname,content from stn12 where senddt=@dt and sendtime=@tm and sendseq=@sq order by attachseq", True, xKey).rows
                    xMsg.Attachments.Add(New Net.Mail.Attachment(New MemoryStream(Convert.FromBase64String(f(1))), Trim(f(0))))
                Next
                xSmtp.Send(xMsg)
                xCnt += 1
            Catch ex As Exception
                xRet = ex.Message
            End Try
            xKey("@rd") = Format(Now, "yyyyMMdd") - 19110000
            xKey("@rt") = Format(Now, "HHmmss")
            xKey("@rx") = Left(xRet, 2000)
            runNon("update stn11 set retdt=@rd, rettime=@rt, rettext=@rx where senddt=@dt and sendtime=@tm and sendseq=@sq", xKey)
        Next
        Return Format(xCnt, "0")
    End Function

    ' sys 96: kind=K table=[T] sql=[S]; S 的結果依欄位位置加入 T
    Function bulkCopy(lParm As String) As String
        Try
            Dim xKind As Integer = Val(common.getCmdItem("kind", lParm))
            Dim xTable As String = Trim(common.getCmdItem("table", lParm))
            Dim xSql As String = (common.getCmdItem("sql", lParm) & "").Replace("$cr$", " ")
            Dim xParm As New Dictionary(Of String, Object)
            Dim xList As List(Of String) = prepSql(xSql, True, xParm)
            Dim xSel As String = xList(xList.Count - 1)
            Dim xCnt As Integer
            Using xCmd As SqliteCommand = newCmd(xSel, xParm)
                Using xReader As SqliteDataReader = xCmd.ExecuteReader()
                    xCnt = xReader.FieldCount
                End Using
            End Using
            Dim xCols As List(Of String) = colList("select name from pragma_table_info(@t) order by cid", New Dictionary(Of String, Object) From {{"@t", xTable}})
            If xCols.Count < xCnt Then Throw New Exception("too many columns for " & xTable)
            Select Case xKind
                Case 1
                    runNon("delete from " & xTable, Nothing)
                Case 2
                    '同 client 的 mode 0: where 到 order / group 之前
                    Dim K1 As String = ""
                    If InStr(xSql, " where ") > 0 Then K1 = Mid(xSql, InStr(xSql, " where "))
                    If InStr(K1, " order ") > 0 Then K1 = Left(K1, InStr(K1, " order ") - 1)
                    If InStr(K1, " group ") > 0 Then K1 = Left(K1, InStr(K1, " group ") - 1)
                    execSql("delete from " & xTable & " " & K1)
            End Select
            runNon("insert into " & xTable & " (" & String.Join(",", xCols.GetRange(0, xCnt)) & ") select * from (" & xSel & ")", xParm)
            Return "-1"
        Catch ex As Exception
            Return errText(ex.Message)
        End Try
    End Function
End Module
