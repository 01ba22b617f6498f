' Turns DataTable rows into quote-delimited records or JSON text, with column names made key-safe
' through changeJson. It also normalizes loosely written date strings into integer date and time
' values, and queues report output requests by inserting a row into a shared, lazily loaded stl13
' table. It reads an XML source into a DataSet, downloading it first when given an http address,
' and rewrites SQL text around "and" keywords. gODSTable is filled once from a zero-row query and
' reused by every later genODSFile call, while gODSRow holds only the latest request row. Option
' Compare Text makes the InStr, Replace and string comparisons here case-insensitive.
Option Compare Text
Imports System.Text
Partial Public Class comDB
    ''' <summary>
    ''' Holds only the column layout of stl13, because the query that fills it has a filter that is
    ''' always false; table slot 71 must still refer to stl13 when tableInsert runs.
    ''' </summary>
    Public Shared gODSTable As DataTable
    Public Shared gODSRow As DataRow

    Public Shared Function getDBMsgIdx() As Integer
        ' setDBMsgIdx runs first, so the returned DBErrIdx reflects whatever that call sets.
        setDBMsgIdx()
        Return DBErrIdx
    End Function

    ''' <summary>
    ''' getDateToInt
    ''' </summary>
    ''' <param name="lKind">傳回種類 0-民國年月日 1-民國年月日6碼 2.時分秒 3-西元年月日 4-西元年月日時分秒 </param>
    ''' <param name="lSouDate">來源日期 8碼了西元年月日</param>
    ''' <returns></returns>
    Public Shared Function getDateToInt(ByVal lKind As Integer, ByVal lSouDate As String) As Long
        ' Errors never propagate; execution continues with the next statement and the result
        ' starts at 0.
        On Error Resume Next
        getDateToInt = 0
        Dim lDate, lTime As Long
        Dim lNum As Double = 0
        lDate = 0
        lTime = 0
        Dim lDate8 As DateTime
        Dim lLead As Integer
        If IsNumeric(lSouDate) Then
            lNum = Val(lSouDate)
        Else
            If IsDate(lSouDate) Then
                lDate8 = Convert.ToDateTime(lSouDate)
                ' Val reads only the leading digits, so "2024/03/05" gives 2024, which selects the
                ' 1911 offset below; a short leading number selects the 1900 offset instead.
                lLead = Val(lSouDate)
                If lDate8.Year > 1911 Then
                    If lLead > 1000 Then
                        lNum = (lDate8.Year - 1911) * 10000
                    Else
                        lNum = (lDate8.Year - 1900) * 10000
                    End If
                Else
                    lNum = lDate8.Year * 10000
                End If
                ' The ROC year, month and day are packed as yyymmdd; for example 2024-03-05 gives
                ' 1130000 + 300 + 5 = 1130305.
                lNum = lNum + lDate8.Month * 10 ^ 2 + lDate8.Day
                Select Case lKind
                    Case 0, 1, 3
                    Case Else
                        ' Kinds other than 0, 1 and 3 append hhmmss, so 14:30:15 on that date
                        ' gives 1130305143015, which lands in the last range below.
                        lNum = lNum * 10 ^ 6 + lDate8.Hour * 10 ^ 4 + lDate8.Minute * 10 ^ 2 + lDate8.Second
                End Select
            Else
                ' Non-date text has its separators and AM/PM markers stripped, so digits split by
                ' dashes, colons or spaces collapse into one number before Val.
                lSouDate = getReplace(lSouDate, "-", "")
                lSouDate = getReplace(lSouDate, "/", "")
                lSouDate = getReplace(lSouDate, ":", "")
                lSouDate = getReplace(lSouDate, "上午", "")
                lSouDate = getReplace(lSouDate, "下午", "")
                lSouDate = getReplace(lSouDate, "AM", "")
                lSouDate = getReplace(lSouDate, "PM", "")
                lSouDate = getReplace(lSouDate, " ", "")
                lNum = Val(lSouDate)
            End If
        End If
        ' The first matching range wins. Up to 1281231 is already an ROC yyymmdd. The 10–11 digit
        ' range is a date plus hhmm, for example 11303051430 gives 1130305 and 1430. Gregorian
        ' yyyymmdd loses 19110000, so 20240305 gives 1130305. Numbers outside every range leave
        ' date and time at 0.
        Select Case lNum
            Case 0 To 1281231
                lDate = lNum
            Case 1000000000 To 25612319999
                lDate = lNum \ 10000
                lTime = lNum Mod 10000
            Case 19110000 To 25990000
                lDate = lNum - 19110000
            ' Gregorian date plus hhmmss: 20240305143015 splits into 20240305, which becomes
            ' 1130305, and 143015.
            Case 19110000000000 To 25990000000000
                lDate = lNum \ 10 ^ 6
                If lDate > 19110000 Then
                    lDate = lDate - 19110000
                End If
                lTime = lNum Mod 10 ^ 6
            ' ROC date plus hhmmss, for example 1130305143015 gives 1130305 and 143015.
            Case 800000000000 To 2561231245959
                lDate = lNum \ 10 ^ 6
                lTime = lNum Mod 10 ^ 6
        End Select
        ' Kinds 0 and 1 both return the ROC date, and 2 returns only the time. Kind 3 adds
        ' 19110000 back, so 1130305 gives 20240305. Any other kind returns date × 10^6 + time.
        Select Case lKind
            Case 0, 1
                getDateToInt = lDate
            Case 2
                getDateToInt = lTime
            Case 3
                getDateToInt = lDate + 19110000
            Case Else
                getDateToInt = lDate * 10 ^ 6 + lTime
        End Select
    End Function

    ''' <summary>
    ''' Each row becomes {"col":"value",...} followed by " |$" as a record terminator, not a JSON
    ''' array. Every value is quoted whatever its type, and DBNull becomes an empty string.
    ''' </summary>
    Public Shared Function getJosin(ByVal lTable As DataTable) As String
        Dim lOut As New StringBuilder
        Dim lRow As DataRow
        Dim T As Integer
        Dim lSt As String
        For Each lRow In lTable.Rows
            lOut.Append("{")
            For T = 0 To lTable.Columns.Count - 1
                If T > 0 Then lOut.Append(",")
                If IsDBNull(lRow(T)) Then
                    lSt = ""
                Else
                    lSt = RTrim(lRow(T))
                End If
                ' Double quotes become single quotes and line breaks are dropped, so a value
                ' cannot break its quoted field or the record.
                lSt = getReplace(lSt, """", "'")
                lSt = getReplace(lSt, vbLf, "")
                lSt = getReplace(lSt, vbCr, "")
                lOut.Append(Chr(34)).Append(lTable.Columns(T).ColumnName).Append(Chr(34)).Append(Chr(58)).Append(Chr(34)).Append(lSt).Append(Chr(34))
            Next
            lOut.Append("} |$")
        Next
        getJosin = lOut.ToString
    End Function
    Public Shared Function getMemory(ByVal lDB As Integer) As String
        Dim T As Integer
        getMemory = ""
        Dim lTable As DataTable
        Dim lRow As DataRow
        ' Reads the SQL Server process-memory view into table slot 100. If the open fails the
        ' result stays an empty string; otherwise only positive, non-null columns are listed with
        ' thousands grouping.
        If tableOpenNoErr(lDB, 100, "select  * from sys.dm_os_process_memory", "") Then
            lTable = tableGetSource(100)
            getMemory = "記憶體:"
            For Each lRow In lTable.Rows
                For T = 0 To lTable.Columns.Count - 1
                    If Not IsDBNull(lRow(T)) Then
                        If lRow(T) > 0 Then
                            getMemory = getMemory & lTable.Columns(T).ColumnName & ":" & Format(lRow(T), "##,###,##0") & "   "
                        End If
                    End If
                Next
            Next
        End If
    End Function
    Public Shared Sub logMemory(ByVal lDB As Integer)
        common.writeLog(getMemory(lDB))
    End Sub

    '20220307 trans_ods
    Public Shared Sub genODSFile(ByVal lKind As Integer, ByVal lType As Integer, ByVal lRptId As Long, ByVal lCycle As Integer, ByVal lYMF As Integer, ByVal lYMT As Integer, ByVal lOutFile As String)
        ' The source parameter defaults to hideParm2 applied to sCommand.
        genODSFile(lKind, lType, lRptId, lCycle, lYMF, lYMT, lOutFile, hideParm2(sCommand))
    End Sub
    Public Shared Sub genODSFile(ByVal lKind As Integer, ByVal lType As Integer, ByVal lRptId As Long, ByVal lCycle As Integer, ByVal lYMF As Integer, ByVal lYMT As Integer, ByVal lOutFile As String, ByVal lSouParm As String)
        On Error GoTo L0
        ' The "1 = 0" filter returns no rows, so only the column schema is loaded, once per
        ' process.
        If IsNothing(gODSTable) Then
            tableOpen(1, 71, "select * from stl13 where kinds=0 and 1 = 0 ", "stl13")
            gODSTable = tableGetSource(71)
        End If
        ' A fresh row is built on each call, but the shared gODSRow is overwritten, so it only
        ' ever refers to the latest request.
        gODSRow = gODSTable.NewRow()
        gODSRow.Item("kinds") = lKind
        gODSRow.Item("types") = lType
        gODSRow.Item("rptid") = lRptId
        gODSRow.Item("cycle") = lCycle
        gODSRow.Item("ymf") = lYMF
        gODSRow.Item("ymt") = lYMT
        gODSRow.Item("outmode") = 1
        gODSRow.Item("trsdate") = sDate
        gODSRow.Item("trstime") = Format(Now(), "HHmmss")
        gODSRow.Item("procmk") = 0
        gODSRow.Item("fshtime") = 0
        gODSRow.Item("pages") = 0
        ' Single quotes become double quotes, then only the first 200 characters are kept in
        ' parm1.
        lSouParm = getReplace(lSouParm, "'", """")
        gODSRow.Item("parm1") = Mid(lSouParm, 1, 200)
        Dim lFname As String, lBName As String
        lFname = lOutFile
        Dim N As Integer
        ' The output name may carry a suffix after the first comma. For example "a.xls,Sales"
        ' keeps "a.xls" as the file and "Sales" apart, and they are rejoined after the file is
        ' handled.
        N = InStr(lFname, ",")
        If N > 0 Then
            lBName = Mid(lFname, N + 1)
            lFname = Mid(lFname, 1, N - 1)
        End If

        ' When the file exists, its content is stored in outcontent. The stored name is then cut
        ' to the bare file name that Dir returns, without its folder.
        If Len(Dir(lFname)) > 0 Then
            imageFileSave(2, gODSRow, "outcontent", lFname)
            lFname = Dir(lFname)
        End If
        If Len(lBName) > 0 Then lFname = lFname & "," & lBName
        gODSRow.Item("outfile") = lFname
        gODSRow.Item("locname") = sComputerName
        gODSRow.Item("sip") = sServerIP '20231108
        tableInsert(71, gODSRow)
        Exit Sub
' Shows the error, then resumes after the failing statement, so the remaining steps and the insert
' are still attempted.
L0:
        MsgBox(Err.Description)
        Resume Next
    End Sub
    ''' <summary>
    ''' 轉換Json 或 js 檔案
    ''' </summary>
    ''' <param name="lTable"></param>
    ''' <returns></returns>
    Public Shared Function getJson(ByVal lTable As DataTable) As String
        ' Mode 1 gives rows terminated by "  |$" with no surrounding brackets.
        Return getJson(1, lTable)
    End Function
    ''' <summary>
    ''' 輸出RUN頁面, 不含頁首檔需由web程式加入
    ''' </summary>
    ''' <param name="lKind"></param>
    ''' <param name="lTable"></param>
    ''' <returns></returns>
    Public Shared Function getJson(ByVal lKind As Integer, ByVal lTable As DataTable) As String
        On Error GoTo L0
        Dim lOut As New StringBuilder
        getJson = ""
        '轉json三種模式
        '   1-rpt  {"index":1,"name":"某欄位名稱"},{...}
        '   2-get  [{"index":1,"name":"某欄位名稱"},{...}]
        If IsNothing(lTable) Then
            writeLog("web:getJson null table 錯誤")
            Exit Function
        End If
        Dim lRow As DataRow
        Dim T As Integer
        Dim lSt As String
        Dim lNo As Integer = 0
        ' Type codes from getDataType decide formatting. Codes 0–9 are numeric and written
        ' unquoted, with null written as 0. Code 2 keeps up to 14 decimals, and the other numeric
        ' codes are formatted with no decimals.
        Dim lType(lTable.Columns.Count) As Integer
        For T = 0 To lTable.Columns.Count - 1
            lType(T) = getDataType(lTable.Columns(T).DataType)
        Next

        Dim nL As String, nR As String
        Select Case lKind
            Case 1, 11
                nL = "{"
                nR = "}  |$"
            ' Modes 2, 12 and 13 wrap the rows in brackets, put a comma between rows and a line
            ' break after each one.
            Case 2, 12, 13
                nL = "{"
                nR = "}"
                lOut.Append("[")
        End Select
        For Each lRow In lTable.Rows
            lNo = lNo + 1
            Select Case lKind
                Case 2, 12, 13
                    If lNo > 1 Then lOut.Append(",")
            End Select
            lOut.Append(nL)
            For T = 0 To lTable.Columns.Count - 1
                If T > 0 Then lOut.Append(",")
                If IsDBNull(lRow(T)) Then
                    Select Case lType(T)
                        Case 0 To 9
                            lSt = "0"
                        Case Else
                            lSt = ""
                    End Select
                Else
                    Select Case lType(T)
                        Case 2
                            lSt = Format(lRow(T), "#0.##############")
                        Case 0 To 9
                            lSt = Format(lRow(T), "#0")
                        Case Else
                            lSt = lRow(T)
                            ' With sUnitMode 10, double quotes are escaped with a backslash as
                            ' JSON expects; otherwise they become single quotes.
                            Select Case sUnitMode
                                Case 10
                                    lSt = getReplace(lSt, Chr(34), "\" & Chr(34))
                                Case Else
                                    lSt = getReplace(lSt, """", "'")
                            End Select
                            Select Case lKind
                                Case Is < 10
                                    lSt = getReplace(lSt, vbTab, "")
                                    lSt = getReplace(lSt, vbLf, "")
                                    lSt = getReplace(lSt, vbCr, "")
                                ' Modes 10 and above keep line breaks as <br>, with CR dropped so
                                ' CRLF yields one <br>. Mode 12 then turns "a<br>b" into
                                ' "<p>a</p><p>b</p>".
                                Case Is >= 10
                                    lSt = getReplace(lSt, vbTab, "")
                                    lSt = getReplace(lSt, vbLf, "<br>")
                                    lSt = getReplace(lSt, vbCr, "")
                                    Select Case lKind
                                        Case 12
                                            If InStr(1, lSt, "<br>") > 0 Then
                                                lSt = "<p>" & getReplace(lSt, "<br>", "</p><p>") & "</p>"
                                            End If
                                    End Select
                            End Select
                    End Select
                End If
                ' Keys go through changeJson mode 3 so they are identifier-like.
                lOut.Append(Chr(34)).Append(changeJson(3, lTable.Columns(T).ColumnName)).Append(Chr(34)).Append(Chr(58))
                Select Case lType(T)
                    Case 0 To 9
                        lOut.Append(lSt)
                    Case Else
                        lOut.Append(Chr(34)).Append(lSt).Append(Chr(34))
                End Select
            Next
            lOut.Append(nR)
            Select Case lKind
                Case 2, 12, 13
                    lOut.AppendLine()
            End Select
        Next
        Select Case lKind
            Case 2, 12, 13
                lOut.Append("]")
        End Select
        getJson = lOut.ToString
        Exit Function
L0:
        ' A failing statement is skipped and building continues with the next one.
        Resume Next
    End Function
    ''' <summary>
    ''' Modes 12 and 31 return early. Modes 2 and 3 first cut bracketed or letter-led parenthesized
    ''' suffixes. All remaining modes replace slashes, quotes and line breaks, modes 3 and 5 also
    ''' strip markup, and mode 3 reduces the text to an identifier-like key.
    ''' </summary>
    Public Shared Function changeJson(ByVal lKind As Integer, ByVal lSou As String) As String
        'col-欄位名稱轉為可接受的字串
        'body-表格內容
        Select Case lKind
            Case 12 '一般內容物, Lf轉為</br>  20230317
                ' CRLF is replaced before lone CR and LF, so a CRLF pair produces one <br> rather
                ' than two.
                lSou = getReplace(lSou, vbCrLf, "<br>")
                lSou = getReplace(lSou, vbCr, "<br>")
                lSou = getReplace(lSou, vbLf, "<br>")
                changeJson = lSou
                Exit Function
            Case 31
                lSou = getReplace(lSou, Chr(34), "")
                lSou = getReplace(lSou, vbTab, "")
                lSou = getReplace(lSou, vbLf, "")
                lSou = getReplace(lSou, vbCr, "")
                changeJson = lSou
                Exit Function
        End Select
        Select Case lKind
            Case 2, 3 '12-10-2181000-EXAA 縮短
                ' "Amount[USD]" becomes "Amount".
                If InStr(lSou, "[") > 0 Then
                    lSou = Mid(lSou, 1, InStr(lSou, "[") - 1)
                End If
                lSou = Replace(lSou, "-", "_")
                lSou = Replace(lSou, "—", "_")
                lSou = Replace(lSou, "、", "_")
                lSou = Replace(lSou, "＋", "┼") '20230714
                ' The suffix is dropped only when the first ")" is the last character and a letter
                ' follows the last "(": "Total(ACCT)" becomes "Total", while "Rate(1)" is kept.
                If InStr(lSou, "(") > 0 And InStr(lSou, ")") = Len(lSou) Then '20240408
                    '消除結尾('IBHF'ACCT) 20211008
                    Dim ln As String = Mid(lSou, InStrRev(lSou, "(") + 1, 1)
                    If ln >= "a" And ln <= "z" Or ln >= "A" And ln <= "Z" Then
                        lSou = Mid(lSou, 1, InStrRev(lSou, "(") - 1)
                    End If
                End If
        End Select
        ' The space-bearing forms are replaced first so "\ " or " /" yields one underscore instead
        ' of an underscore plus a space.
        lSou = getReplace(lSou, "\ ", "_")
        lSou = getReplace(lSou, "\", "_")
        lSou = getReplace(lSou, " /", "_")
        lSou = getReplace(lSou, "/ ", "_")
        lSou = getReplace(lSou, "/", "_")
        lSou = getReplace(lSou, """", "'")
        lSou = getReplace(lSou, "=", "")
        lSou = getReplace(lSou, "?", "")
        lSou = getReplace(lSou, vbCrLf, "<br>")
        lSou = getReplace(lSou, vbCr, "<br>")
        lSou = getReplace(lSou, vbLf, "<br>")
        Select Case lKind
            Case 3, 5
                lSou = getReplace(lSou, "&nbsp;", "")
                ' This removes the <br> markers just produced, so modes 3 and 5 keep no line-break
                ' trace.
                lSou = Replace(lSou, "<br>", "")
                lSou = Replace(lSou, ">", "")
                lSou = Replace(lSou, "<", "")
                lSou = Replace(lSou, vbCr, "")
                lSou = Replace(lSou, vbLf, "")
        End Select
        Select Case lKind
            Case 3
                lSou = Replace(lSou, " ", "")
                lSou = Replace(lSou, "、", "_")
                lSou = Replace(lSou, "%", "")
                lSou = getReplace(lSou, "‰", "")
                lSou = Replace(lSou, "％", "")
                ' Under mode 3, "Rate 1.5%" becomes "Rate1_5", and "(" becomes "_" while ")" is
                ' removed.
                lSou = Replace(lSou, ".", "_")
                lSou = Replace(lSou, ",", "")
                lSou = getReplace(lSou, "：", "_")
                lSou = getReplace(lSou, ":", "_")
                lSou = getReplace(lSou, ";", "_")
                lSou = getReplace(lSou, "、", "_")
                lSou = Replace(lSou, "~", "_")
                lSou = Replace(lSou, "～", "_")
                lSou = Replace(lSou, "(", "_")
                lSou = Replace(lSou, ")", "")
                lSou = Replace(lSou, ">", "")
                lSou = Replace(lSou, "<", "")
                Dim lnV As String = Mid(lSou, 1, 1)
                ' A key cannot start with a digit, so "3 Months" becomes "x3Months".
                If lnV >= "0" And lnV <= "9" Then
                    lSou = "x" & lSou
                End If
        End Select
        If Len(lSou) > 0 Then '消除結尾_ 20211217
            ' Trailing underscores left by the replacements are trimmed, so "Amount." ends as
            ' "Amount"; a string made only of underscores becomes empty.
            Do While Mid(lSou, Len(lSou), 1) = "_"
                lSou = Mid(lSou, 1, Len(lSou) - 1)
                If Len(lSou) = 0 Then Exit Do
            Loop
        End If
        changeJson = lSou
    End Function
    ''' <summary>
    ''' 傳回版號
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getVer() As String
        On Error GoTo L0
        ' The second version file is found by replacing the running file's name with garvavanCom.exe
        ' in the same folder. A failing read is skipped.
        getVer = Application.ExecutablePath & " :" & comIO.readFileText(Application.ExecutablePath & ".ver") _
            & "  garvavanCom :" & comIO.readFileText(getReplace(Application.ExecutablePath, Dir(Application.ExecutablePath), "garvavanCom.exe") & ".ver")
        Exit Function
L0:
        Resume Next
    End Function

    Public Shared Function getPreChangeSql(ByVal lSql As String) As String
        ' Only for statements without insert, update or create, the ",index=pkey" hints are
        ' removed in both spacing forms.
        If InStr(1, lSql, "insert") = 0 And InStr(1, lSql, "update") = 0 _
           And InStr(1, lSql, "create") = 0 Then '20180328
            If InStr(1, lSql, "index=") > 0 Then
                lSql = getReplace(lSql, ",index=pkey", "")
                lSql = getReplace(lSql, ", index=pkey", "")
            End If
        End If
        If InStr(1, lSql, "and") = 0 Then
            getPreChangeSql = lSql
        Else
            Dim lSql_bak As String
            lSql_bak = lSql
            Do While True
                ' Each pass shortens runs of spaces before "and", so the loop ends once no double
                ' space precedes "and".
                If InStr(1, lSql, "  and") = 0 Then Exit Do
                lSql = getReplace(lSql, "      and", " and")
                lSql = getReplace(lSql, "    and", " and")
                lSql = getReplace(lSql, "  and", " and")
            Loop
            lSql = getReplace(lSql, vbTab, " ")
            lSql = getReplace(lSql, vbCrLf & "and", vbCrLf & " and") '20210315
            lSql = getReplace(lSql, vbLf & "and", vbLf & " and")
            lSql = getReplace(lSql, vbCrLf & "on ", vbCrLf & " on ") '20220106
            lSql = getReplace(lSql, vbLf & "on ", vbLf & " on ")
            lSql = getReplace(lSql, vbCrLf & "when ", vbCrLf & " when ") '20220106
            lSql = getReplace(lSql, vbLf & "when ", vbLf & " when ")
            lSql = getReplace(lSql, vbCrLf & "where ", vbCrLf & " where ") '20220106
            lSql = getReplace(lSql, vbLf & "where ", vbLf & " where ")
            ' The normalized text is returned only when a doubled keyword is present. For example
            ' " where  and a=1" becomes " where  a=1". Otherwise the saved copy is returned, which
            ' discards the whitespace changes but keeps the earlier index hint removal.
            If InStr(1, lSql, " and and") > 0 _
                 Or InStr(1, lSql, " where and") > 0 Or InStr(1, lSql, " on and") > 0 _
                  Or InStr(1, lSql, " when and ") > 0 Then
                lSql = getReplace(lSql, "and and", "and ")
                lSql = getReplace(lSql, "where and", "where ")
                lSql = getReplace(lSql, " on and", " on ")
                lSql = getReplace(lSql, " when and", " when ")
                getPreChangeSql = lSql
            Else
                getPreChangeSql = lSql_bak
            End If
        End If
    End Function
    Public Shared Function getXmlDB(ByVal lXmlSouFile As String, ByVal lType As Integer) As DataSet
        On Error GoTo L0
        Dim lds As New DataSet
        Dim lFname As String = lXmlSouFile
        ' A source containing "http" is downloaded to a local file named by getRandom(6), through
        ' webQuery for type 1 or webQueryXml otherwise, and ReadXml then reads that local file.
        If InStr(1, lFname, "http") > 0 Then
            lFname = getRandom(6)
            Select Case lType
                Case 1
                    webQuery(lXmlSouFile, lFname)
                Case Else
                    webQueryXml(lXmlSouFile, lFname)
            End Select
        End If
        lds.ReadXml(lFname)
        Return lds
L0:
        ' Only the first error is kept in sErrStr. Every error is logged with gPgmFunid, the type
        ' and the source, and then execution resumes, so the DataSet is returned even when reading
        ' fails.
        If Len(sErrStr) = 0 Then sErrStr = Err.Description
        writeLog("getXmlDB 錯誤 :" & gPgmFunid & ":" & Err.Description & "  >" & Format(lType) & ":" & lXmlSouFile)

        Resume Next
    End Function
End Class
