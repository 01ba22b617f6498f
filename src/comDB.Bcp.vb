Option Compare Text
Imports System.Text
Partial Public Class comDB
    '--------------------------------------------------------------------------------
    Public Shared gTmpPreP As String
    Public Shared gTmpPre As String
    ''' <summary>
    ''' These two markers separate fields and end each row in the .txt data file. bcpGenFile sets
    ''' them to [!] and {!} when empty and writes the same markers into the .fmt file, so the data
    ''' file and the format file always agree.
    ''' </summary>
    Public Shared gBcpFldMk As String
    Public Shared gBcpEndMk As String
    Public Shared gBcpAmt() As String
    Public Shared gBcpFile As String
    Public Shared gBcpMapIdx() As Integer
    ''' <summary>
    ''' Holds the getDataType code of each column. The Select statements treat 0-9 as numeric, 10-19
    ''' or 10-29 as text and 30 as date; any other code gets the prefix-length branch in bcpGenFile.
    ''' </summary>
    Public Shared gBcpType() As Integer
    Public Shared gBcpFldCnt As Integer
    Public Shared gBcpUniCnt As Integer
    ''' <summary>
    ''' When this is nonzero, bcpGenFile adds an extra sysseq1 integer column to the staging table.
    ''' </summary>
    Public Shared gBcpSeqFld As Integer 'bcp 要放序號 
    Public Shared gBcpFmtText As String
    Public Shared gBcpDs As DataTable
    ''' <summary>
    ''' This is the table that bcp and bcpInsert write into. It is gBCPTable itself, or a staging
    ''' table from getTmpTable when gBCPDup &gt; 0, and in that case bcpShell merges the staging
    ''' table into gBCPTable.
    ''' </summary>
    Public Shared gBcpTableTmp As String
    '  in procedure tmptable
    Public Shared gBcpTableTmpKey As Integer
    Public Shared gBcpRow As DataRow
    ''' <summary>
    ''' bcpGenFile sets this to Big5 once. checkUnicode needs it set before it can compare text.
    ''' </summary>
    Public Shared gBigEncode As Encoding
    ''' <summary>
    ''' restoreXml fills both tables on its first call. gPreVal(0) = 0 means they have not been
    ''' filled yet.
    ''' </summary>
    Public Shared gPreVal(9) As Byte
    Public Shared gPostVal(62) As Byte
    ''' <summary>
    ''' checkUnicode tests this with Not, so only -1 enables the check.
    ''' </summary>
    Public Shared gCheckUnicode As Integer
    ''' <summary>
    ''' bcpGenFile sets this from the BCPINS command option on every call.
    ''' </summary>
    Public Shared gBcpInsert As Integer 'bcp 改為 insert sql
    Public Shared gBcpPreSql2 As New StringBuilder
    '---------------------------------------------------------
    '--------------------------------------------------------------------------------
    Public Shared Function bcpGenFile(ByVal lTable As DataTable, ByVal lTableId As String,
            Optional ByVal lSouFile As String = "") As String
        ' Prepares one bcp load for lTable. It writes the .fmt format file from the table's
        ' columns, resets the counters and row buffer, optionally creates a staging table, and
        ' returns the base file name that bcpWrite and bcpShell then use. Because of On Error
        ' Resume Next, a failing step is skipped; for example, Kill on a .fmt or .txt file that
        ' does not exist simply continues.
        On Error Resume Next
        '---------------------------------------------------------------------------
        Dim I As Integer
        Dim lSqlVer As String
        Dim lSqlChar As String
        Dim lFmtText As String
        Dim lSqlVerN As Integer
        Dim lFile As String
        Dim lColName As String

        bcpInit()
        If IsNothing(gBigEncode) Then gBigEncode = Encoding.GetEncoding("Big5")
        gBcpKey = "" : gBcpPreSql2.Clear()
        gBcpDs = lTable
        gBCPTable = lTableId : gBCPLen = 0
        gBcpInsert = Val(common.getCmdAssign("BCPINS")) '1 sql 方式 
        lSqlVer = common.getCmdAssign("SQLVER")
        lSqlChar = common.getCmdAssign("SQLCHAR")
        ' If SQLVER is not given or is zero, the format version is 10.0. It becomes 11.0 when the
        ' first connection string contains either of the two marker texts.
        If Val(lSqlVer) = 0 Then
            lSqlVer = "10.0"
            If InStr(1, DBSet(1).connect, "fenrobex", vbTextCompare) > 0 OrElse
                   InStr(1, DBSet(1).connect, "=sou", vbTextCompare) > 0 Then
                lSqlVer = "11.0"
            End If
        End If
        ' The numeric version controls each column line. Version 10 or above gives binary-type
        ' columns a 4-byte prefix and adds an empty collation field.
        lSqlVerN = Val(lSqlVer)
        If Len(lSqlChar) = 0 Then lSqlChar = "SQLCHAR"

        lFile = lSouFile
        ' The default name is 6 random characters plus the first 10 characters of the table id,
        ' trimmed. For example, table id "customer_master" gives random text followed by
        ' "customer_m".
        If Len(lFile) = 0 Then lFile = common.getRandom(6) & Trim(Mid(lTableId & " ", 1, 10))
        gBcpFile = lFile : Kill(lFile & ".fmt") : Kill(lFile & ".txt")
        ' The format file starts with a version line, then a column-count line, then one line per
        ' column.
        lFmtText = lSqlVer & common.sRtnMark
        lFmtText &= Format(gBcpDs.Columns.Count, "") & common.sRtnMark

        If Len(gBcpFldMk) = 0 Then gBcpFldMk = "[!]"
        If Len(gBcpEndMk) = 0 Then gBcpEndMk = "{!}"
        ' With BCPBAT the batch size is passed to bcp, and CRLF is appended to the end marker so
        ' that every row ends its own line.
        If Val(common.getCmdAssign("BCPBAT")) > 0 Then 'bcp batchsize
            gBcpBatchSize = Val(common.getCmdAssign("BCPBAT"))
            If InStr(gBcpEndMk, vbCrLf, vbTextCompare) = 0 Then gBcpEndMk &= vbCrLf
        End If
        gBcpFldCnt = gBcpDs.Columns.Count : ReDim gBcpMapIdx(gBcpFldCnt), gBcpType(gBcpFldCnt)
        ' Collects ",table.col=b.col" for every column whose name lacks "sysseq". bcpShell drops
        ' the leading comma and uses the result to update gBCPTable from staging alias b.
        gBcpUpdateSql = ""
        For I = 0 To gBcpDs.Columns.Count - 1 : gBcpMapIdx(I) = I
            ' Each column line holds: host field number, type SQLCHAR, prefix length, data length,
            ' terminator, server column number, column name and, from version 10 on, a collation.
            lFmtText &= Format(I + 1, "") & vbTab & "SQLCHAR   " & vbTab
            lColName = LCase(gBcpDs.Columns(I).ColumnName)
            gBcpType(I) = getDataType(gBcpDs.Columns(I).DataType)
            If InStr(lColName, "sysseq", vbTextCompare) = 0 Then
                gBcpUpdateSql &= "," & gBCPTable & "." & lColName & "=b." & lColName
            End If
            Select Case gBcpType(I)
                ' Numbers and dates are written as plain text, so they use prefix 0 and length 30,
                ' and each adds 5 to gBCPLen.
                Case 0 To 9, 30 '日期也寫成文字 (bcpWriteRow), 不用前置長度
                    lFmtText &= "0" & vbTab & "30" : gBCPLen += 5
                Case 10 To 19
                    ' Text columns use their declared MaxLength. When it is 0 or less, the length
                    ' is 4000 if the name contains remark, rmk, reason, desc, content or text, and
                    ' 255 otherwise.
                    If gBcpDs.Columns(I).MaxLength > 0 Then
                        lFmtText &= "0" & vbTab & Format(gBcpDs.Columns(I).MaxLength, "0")
                    Else
                        If InStr(lColName, "remark", vbTextCompare) > 0 OrElse
                                InStr(lColName, "rmk", vbTextCompare) > 0 OrElse
                                InStr(lColName, "reason", vbTextCompare) > 0 OrElse
                                InStr(lColName, "desc", vbTextCompare) > 0 OrElse
                                InStr(lColName, "content", vbTextCompare) > 0 OrElse
                                InStr(lColName, "text", vbTextCompare) > 0 Then
                            lFmtText &= "0" & vbTab & "4000"
                        Else
                            lFmtText &= "0" & vbTab & "255"
                        End If
                    End If
                    gBCPLen += 30
                Case Else
                    ' Any other type gets length 0, prefix 0 below version 10 and prefix 4 from
                    ' version 10 on, and adds 500 to gBCPLen.
                    Select Case lSqlVerN
                        Case Is < 10
                            lFmtText &= "0" & vbTab & "0"
                        Case Else
                            lFmtText &= "4" & vbTab & "0"
                    End Select
                    gBCPLen += 500
            End Select

            If I = gBcpDs.Columns.Count - 1 Then
                ' Only the last column's terminator is the row end marker. CR and LF are written
                ' as \r and \n, so "{!}" & vbCrLf becomes "{!}\r\n" in the format file.
                lFmtText &= vbTab & """" & Replace(Replace(gBcpEndMk, vbCr, "\r"), vbLf, "\n") & """" '格式檔中的換行寫成 \r\n
            Else
                lFmtText &= vbTab & """" & gBcpFldMk & """"
            End If

            lFmtText &= vbTab & Format(I + 1, "") & vbTab & gBcpDs.Columns(I).ColumnName
            If lSqlVerN >= 10 Then lFmtText &= vbTab & """"""

            lFmtText &= common.sRtnMark
        Next
        gBcpFmtText = lFmtText
        ' The format file is written before any data is buffered.
        comIO.writeFileText(1, lFile & ".fmt", lFmtText, 0)
        gBcpTableTmp = gBCPTable : gBcpTableTmpKey = 0 : gBcpUniCode = 0
        ' In duplicate mode an empty copy of the target's columns is created (top (0), where 1=2).
        ' bcp then loads into this copy, and bcpShell merges it into gBCPTable by key.
        If gBCPDup > 0 Then
            gBcpTableTmp = getTmpTable(gBCPTable)
            If gBcpSeqFld = 0 Then
                executeSql(gBcpDb, "select top (0) * into " & gBcpTableTmp & " from " & gBCPTable & " with(nolock) where 1= 2")
            Else
                executeSql(gBcpDb, "select top (0) *,1000000000 sysseq1 into " & gBcpTableTmp & " from " & gBCPTable & " with(nolock) where 1= 2")
            End If
        End If

        ' Clears all per-load counters and starts a new buffer before any row is written.
        ReDim gBcpAmt(gBcpFldCnt) : gBcpUniCnt = 0 : gBcpTotCnt = 0 : gBcpErrCnt = 0 : gBcpBlockCnt = 0
        gBcpBuf = New StringBuilder
        If Len(gBcpPreSql) > 0 Then executeSql(gBcpPreSql)
        Return gBcpFile
    End Function
    Public Shared Sub bcpClear()
        ' Rows of gBcpDs are cleared only while gBcpWrite is nonzero. setBcpKeep sets it to 0 so
        ' the rows are kept. checkBcpShell and the runBcpShell variants set it back to -1.
        On Error Resume Next
        If gBcpWrite <> 0 Then
            If Not IsNothing(gBcpDs) Then gBcpDs.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Turns one DataRow into a delimited text line for the bcp file when gBcpMark is 1. It sends
    ''' the row as an INSERT instead when a text value fails the Big5 round trip, or when gBcpMark
    ''' is not 1. Null fields are overwritten in the caller's row: numeric codes become 0 and all
    ''' others become a space.
    ''' </summary>
    Public Shared Sub bcpWriteRow(ByVal lRow As DataRow)
        Dim I As Integer
        Dim lTmp As String
        Dim lRowTxt As New StringBuilder

        ' Any error skips to the next statement, so one bad value does not abort the row.
        On Error GoTo L0
        Dim lUniCnt As Integer


        lUniCnt = 0
        For I = 0 To gBcpFldCnt - 1
            If IsDBNull(lRow(I)) OrElse IsNothing(lRow(I)) Then
                Select Case gBcpType(I)
                    Case 0 To 9
                        lRow(I) = 0
                    Case Else
                        lRow(I) = " "
                End Select
            End If
            ' Once a field fails checkUnicode, lUniCnt = 1 stops building text, because that row
            ' will go out as an INSERT.
            If gBcpMark > 0 AndAlso lUniCnt = 0 Then
                Select Case gBcpType(I)
                    Case 0 To 9
                        ' Formats with up to 18 decimals and drops trailing zeros. For example,
                        ' 12.50 becomes "12.5" and 3 becomes "3".
                        lRowTxt.Append(Trim(Format(lRow(I), "0.##################")))
                    Case 30      '日期  
                        If IsDBNull(lRow(I)) Then
                            lRowTxt.Append("1911/1/1")
                        Else
                            lRowTxt.Append(Format(lRow(I), "yyyy/MM/dd"))
                        End If
                    Case Else
                        lTmp = RTrim(lRow(I))
                        If Len(lTmp) = 0 Then
                            lRowTxt.Append(" ")
                        Else
                            ' Single quotes are removed from text before it goes to the bcp file.
                            ' A value that changes under the Big5 round trip marks the row for
                            ' INSERT.
                            lTmp = common.getReplace(lTmp, "'", "")
                            lRowTxt.Append(lTmp)
                            If checkUnicode(lTmp) <> 0 Then lUniCnt = 1
                        End If
                End Select
                If I = gBcpFldCnt - 1 Then
                    lRowTxt.Append(gBcpEndMk)
                Else
                    lRowTxt.Append(gBcpFldMk)
                End If
            End If
        Next
        If gBcpMark = 1 AndAlso lUniCnt = 0 Then
            ' In duplicate mode the row is also queued as INSERT text in gBcpSqlBuf (kind 2).
            ' bcpShell runs that text only when bcp copied no rows.
            If gBCPDup > 0 Then bcpInsert(2, lRow)
            bcpWrite(lRowTxt.ToString)
            Return
        Else  '有unicode 字串
            If lUniCnt = 1 Then
                ' Before inserting, the existing row that matches the key condition from
                ' getKeyWhere is deleted from gBCPTable. gBcpMark = 2 runs the delete at once;
                ' other values send it through executeSqlBatch.
                If gBCPDup > 0 Then  'bcpins=2 duplate
                    lTmp = getKeyWhere(gBCPTable, lRow)
                    If Len(lTmp) > 0 Then
                        If gBcpMark = 2 Then
                            executeSqlNoMsg(gBcpDb, "delete " & gBCPTable & " where  " & lTmp)
                        Else
                            executeSqlBatch(gBcpDb, "delete " & gBCPTable & " where  " & lTmp)
                        End If
                    End If
                End If
            End If
            ' Besides Unicode rows, this also runs for every row when gBcpMark is 0 or 2, since no
            ' text line is used then.
            bcpInsert(lRow)
        End If
        Return
L0:
        Resume Next
    End Sub
    Public Shared Sub bcpWriteFile()
        Dim I As Integer
        Dim lTmp As String
        Dim lUniCnt As Integer
        Dim lRowTxt As New StringBuilder
        ' Works like bcpWriteRow, but reads values from gBcpAmt through gBcpMapIdx and does not
        ' check gBcpMark. Afterwards gBcpAmt is re-dimensioned empty, so the caller must fill
        ' every slot again for the next row.
        On Error GoTo L0
        lUniCnt = 0
        For I = 0 To gBcpFldCnt - 1
            If IsDBNull(gBcpAmt(gBcpMapIdx(I))) OrElse IsNothing(gBcpAmt(gBcpMapIdx(I))) Then
                Select Case gBcpType(I)
                    Case 0 To 9
                        gBcpAmt(gBcpMapIdx(I)) = 0
                    Case Else
                        gBcpAmt(gBcpMapIdx(I)) = ""
                End Select
            End If
            If lUniCnt = 0 Then
                Select Case gBcpType(I)
                    Case 0 To 9
                        lRowTxt.Append(Trim(common.setFormat(gBcpAmt(gBcpMapIdx(I)), "0.#################")))
                    Case Else
                        lTmp = RTrim(gBcpAmt(gBcpMapIdx(I)))
                        ' Empty text is written as a single space rather than an empty field.
                        If Len(lTmp) = 0 Then lTmp = " "
                        lRowTxt.Append(lTmp)
                        If checkUnicode(lTmp) <> 0 Then lUniCnt = 1
                End Select
                If I = gBcpFldCnt - 1 Then
                    lRowTxt.Append(gBcpEndMk)
                Else
                    lRowTxt.Append(gBcpFldMk)
                End If
            End If
        Next
        If lUniCnt = 0 Then
            bcpWrite(lRowTxt.ToString)
        Else  '有unicode 字串
            ' bcpInsert() builds a DataRow from the same gBcpAmt values, so this runs before
            ' gBcpAmt is cleared below.
            bcpInsert()
        End If
        ReDim gBcpAmt(gBcpFldCnt)
        Return
L0:
        Resume Next
    End Sub
    Public Shared Sub bcpInsert()
        ' Copies gBcpAmt into a new row of gBcpDs's schema. Numeric codes go through getDouble and
        ' every other code is right-trimmed text. The row is then inserted at once as kind 1.
        Dim I As Integer
        gBcpRow = gBcpDs.NewRow
        For I = 0 To gBcpFldCnt - 1
            Select Case gBcpType(I)
                Case 0 To 9
                    gBcpRow(gBcpDs.Columns(I).ColumnName) =
                            common.getDouble(gBcpAmt(gBcpMapIdx(I)))
                Case Else
                    gBcpRow(gBcpDs.Columns(I).ColumnName) =
                            RTrim(gBcpAmt(gBcpMapIdx(I)))
            End Select
        Next
        bcpInsert(gBcpRow)
    End Sub

    Public Shared Sub bcpInsert(ByVal lRow As DataRow)
        bcpInsert(1, lRow)
    End Sub
    Public Shared Sub bcpInsert(ByVal lKind As Integer, ByVal lRow As DataRow)
        ' Builds "insert into <gBcpTableTmp> values (...)" in column order, so the table's column
        ' order must match gBcpDs. Numeric null or 0 becomes 0. Text becomes N'...' with quotes
        ' doubled, or ' ' when blank. Dates become 'yyyy/MM/dd', or '1911/1/1' when null.
        Dim I As Integer
        Dim lTmp As String
        Dim lBuf2 As New StringBuilder
        ' Both counters grow here, so gBcpTotCnt counts rows sent by INSERT as well as rows
        ' written to the file.
        gBcpUniCnt += 1 : gBcpTotCnt += 1
        For I = 0 To gBcpDs.Columns.Count - 1
            Select Case gBcpType(I)
                Case 0 To 9
                    If IsDBNull(lRow(I)) OrElse Val(lRow(I)) = 0 Then
                        lBuf2.Append(",0")
                    Else
                        lBuf2.Append(",").Append(Format(common.getValue(lRow(I)), ""))
                    End If
                Case 10 To 29
                    If IsDBNull(lRow(I)) OrElse Len(Trim(lRow(I))) = 0 Then
                        lBuf2.Append(",' '")
                    Else
                        ' The doubled-quote value is written back into the caller's row.
                        lRow(I) = Replace(lRow(I), "'", "''")
                        lBuf2.Append(",N'").Append(Trim(lRow(I))).Append("'")
                    End If
                Case 30
                    If IsDBNull(lRow(I)) Then
                        lBuf2.Append(",'1911/1/1'")
                    Else
                        lBuf2.Append(",'").Append(Format(lRow(I), "yyyy/MM/dd")).Append("'")
                    End If
            End Select
        Next
        ' If "tmpmoj" appears at or after position 12 of the staging name, an alert mail is
        ' queued. The name is then cut so that it starts at that text.
        If InStr(12, gBcpTableTmp, "tmpmoj", vbTextCompare) > 0 Then
            comMail.insertMail(0, common.sSmtpMail, common.sSmtpName, "bcp.alert@mail.example", "", "bcpinsert Err",
                    gBcpTableTmp & " >>" & Mid(gBcpTableTmp, InStr(10, gBcpTableTmp,
                    "tmpmoj", vbTextCompare)) & " >>" & gTmpPre & " >>" & gTmpPreP, "")
            gBcpTableTmp = Mid(gBcpTableTmp, InStr(12, gBcpTableTmp, "tmpmoj", vbTextCompare))
        End If
        lTmp = "insert into " & gBcpTableTmp & " values (" & Mid(lBuf2.ToString, 2) & ")"
        ' Kind 0 or 1 runs now: directly when gBcpMark = 2, otherwise through executeSqlBatch.
        ' Kind 2 only appends the statement and gSqlBatMark to gBcpSqlBuf.
        If lKind <= 1 Then
            If gBcpMark = 2 Then
                executeSql(gBcpDb, lTmp)
            Else
                executeSqlBatch(gBcpDb, lTmp)
            End If
        Else
            gBcpSqlBuf.Append(lTmp).Append(gSqlBatMark).AppendLine()
        End If
    End Sub
    '判斷unicode
    Public Shared Function checkUnicode(ByVal lText As String) As Integer
        ' Returns -1 when the text changes after converting Unicode to Big5 and back, as happens
        ' for a character that Big5 lacks. Returns 0 when the text is unchanged.
        Dim lBig5 As String
        ' Not on an Integer is bitwise. Not 0 and Not 1 are both nonzero, so only gCheckUnicode =
        ' -1 lets the check run.
        If Not gCheckUnicode Then Return 0
        If InStr(lText, "‧", vbTextCompare) > 0 Then Return -1 '與unicode不同
        lBig5 = gBigEncode.GetString(Encoding.Convert(Encoding.Unicode,
            gBigEncode, Encoding.Unicode.GetBytes(lText)))
        If lText <> lBig5 Then
            Return -1
        Else
            Return 0
        End If
    End Function
    Public Shared Sub setBcpKeep()
        gBcpWrite = 0
    End Sub
    Public Shared Sub bcpWrite(ByVal lRowText As String)
        ' Every 200th row calls bcpClear. When the buffer passes gBcpBufLen, its text is written
        ' to the .txt file as one block. Once gBcpWrite is nonzero, checkBcpShell may then load
        ' the file.
        gBcpTotCnt += 1 : If gBcpTotCnt Mod 200 = 0 Then bcpClear()
        gBcpBuf.Append(lRowText)
        If gBcpBuf.Length > gBcpBufLen Then
            gBcpBlockCnt += 1 : comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", gBcpBuf.ToString, -1)
            gBcpBuf.Clear()
            If gBcpWrite <> 0 Then checkBcpShell()
        End If
    End Sub
    Public Shared Sub checkBcpShell()
        ' Only after gBcpBlockMax blocks does this run bcp. It then rewrites the .txt with empty
        ' text so the loaded rows are not loaded again; bcpShell resets gBcpBlockCnt to 0.
        If gBcpBlockCnt >= gBcpBlockMax Then
            bcpShell() : comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", "", 0)
            gBcpBuf.Clear()
        End If
        gBcpWrite = -1
    End Sub
    Public Shared Sub runBcpShell()
        ' Always flushes what is buffered, but loads only when the block limit has been reached.
        comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", gBcpBuf.ToString, -1) : gBcpBuf.Clear()
        If gBcpBlockCnt >= gBcpBlockMax Then
            bcpShell() : comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", "", 0)
        End If
        gBcpWrite = -1
    End Sub
    Public Shared Sub runBcpShell2()
        ' Loads whenever rows are still buffered. bcpShell writes the buffer to the file itself
        ' before loading.
        If gBcpBuf.Length > 0 Then
            bcpShell() : comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", "", 0)
        End If
        gBcpWrite = -1
    End Sub
    Public Shared Sub bcpShell(ByVal lTable As String, ByVal lBcpFile As String, ByVal lLen As Integer)
        On Error Resume Next
        ' Loads an existing data file directly. The row count is estimated as file size / (lLen +
        ' 1); for example, 1010 bytes with lLen 100 gives 10. Setting gBcpTableTmp = lTable means
        ' no staging merge takes place afterwards.
        gBCPLen = lLen : gBcpTotCnt = FileLen(lBcpFile & ".txt") / (lLen + 1) : gBCPTable = lTable : gBcpFile = lBcpFile : gBcpTableTmp = lTable
        bcpShell()
    End Sub
    'bcp 將 gBcpFile.txt 依 gBcpFile.fmt 載入 gBcpTableTmp, 由 .out 讀出筆數; BCPDUP 時再由暫存表換入 gBCPTable
    Public Shared Sub bcpShell()
        ' xCnt stays -1 unless the .out file reports a row count.
        On Error Resume Next
        Dim xCmd As String, xLine As String, xCnt As Long = -1
        If gBcpBuf.Length > 0 Then comIO.writeFileText(gBcpFileType, gBcpFile & ".txt", gBcpBuf.ToString, -1) : gBcpBuf.Clear()
        gBcpBlockCnt = 0
        If comIO.getFileLen(gBcpFile & ".txt") > IIf(gBcpFileType = 8, 3, 0) Then  'UTF-8 檔頭不算資料
            ' -f names the format file, -T uses a trusted connection, -o captures the output that
            ' is parsed below, and -e collects rejected rows.
            xCmd = gBcpPath & "bcp.exe " & gBcpTableTmp & " in " & gBcpFile & ".txt -f " & gBcpFile & ".fmt -T -o " & gBcpFile & ".out -e " & gBcpFile & ".err"
            If Len(gBcpSvrName) > 0 Then xCmd &= " -S " & gBcpSvrName
            If Len(gBcpDBName) > 0 Then xCmd &= " -d " & gBcpDBName
            If gBcpBatchSize > 0 Then xCmd &= " -b " & Format(gBcpBatchSize, "0")
            ' Code page 65001 makes bcp read the file as UTF-8.
            If gBcpFileType = 8 Then xCmd &= " -C 65001"
            ' The old .out file is removed so that a count from an earlier run is not read again.
            comIO.killFile(gBcpFile & ".out")
            If common.apShell(xCmd, True) = 0 Then writeLog("無法執行BCP指令 " & xCmd)
            xLine = comIO.readFileText(gBcpFile & ".out")   '"N rows copied."
            ' Finds " rows copied", steps back to the preceding line feed, and reads the number
            ' after it. For example, a line "1500 rows copied." gives 1500.
            If InStr(xLine, " rows copied") > 0 Then xCnt = Val(Mid(xLine, InStrRev(xLine, vbLf, InStr(xLine, " rows copied")) + 1))
            ' A missing count or any "Error" text in the output counts as one failed load and is
            ' logged.
            If xCnt < 0 OrElse InStr(xLine, "Error") > 0 Then gBcpErrCnt += 1 : writeLog("BCP沒有正常完成 " & xCmd & " " & xLine)
            writeLog("bcp: " & Format(xCnt, "0") & " > " & gBcpTableTmp)
        End If
        If gBCPDup > 0 AndAlso gBcpTableTmp <> gBCPTable Then
            '沒有載入時改以留下的 insert 寫入暫存表
            If xCnt < 0 AndAlso gBcpSqlBuf.Length > 0 Then executeSql(gBcpDb, gBcpSqlBuf.ToString)
            ' executeSqlCommit runs before the merge statements.
            gBcpSqlBuf.Clear() : executeSqlCommit(gBcpDb)
            ' getKeyWhere gives the key join condition against alias b. Matching target rows are
            ' updated from staging, and the update count is added to gBcpDelCnt. Rows without a
            ' match are inserted, and staging is emptied for the next load.
            xLine = getKeyWhere(10, gBCPTable)
            gBcpDelCnt += executeSql(gBcpDb, "update " & gBCPTable & " set " & Mid(gBcpUpdateSql, 2) & " from " & gBcpTableTmp & " b where " & xLine)
            executeSql(gBcpDb, "insert into " & gBCPTable & " select * from " & gBcpTableTmp & " b where not exists (select * from " & gBCPTable & " where " & xLine & ")")
            executeSql(gBcpDb, "delete " & gBcpTableTmp)
        End If
    End Sub
    '------------------------------------------------------------------------------
    Public Shared Sub bcpFinish()
        ' Call this after the last row: it flushes the buffer and runs the final load and merge.
        bcpShell()
    End Sub
    '----------------------------------------------------------------------------------------
    'sendBcp 英數替換成特殊符號 unicode 來做
    '----------------------------------------------------------------------------------------
    Public Shared Function restoreXml(ByVal lOrgText As String) As Byte()
        ' The header is decoded first. If the first character is a digit n from 1 to 9, the next n
        ' characters give the byte length and the data starts after them; otherwise the first 10
        ' characters give the length and the data starts at position 11. For example, "3120..."
        ' gives length 120 and data from position 5. The result has lLen + 1 bytes, or 2 bytes
        ' when the length is 0.
        Dim I As Integer
        Dim lBytes() As Byte : Dim lLen As Integer
        Dim lbyteNo As Integer
        Dim lIdx As Integer
        Dim j As Integer
        Dim lStartPos As Long
        Dim lInt As Integer
        Dim lChr As Byte
        Dim lFound As Boolean

        ' gPreVal gets the ten prefix characters, and gPostVal gets the codes of 0-9, A-Z and a-z
        ' in that order.
        If gPreVal(0) = 0 Then  '特殊字元
            gPreVal(0) = Asc("!") : gPreVal(1) = Asc("#") : gPreVal(2) = Asc("(")
            gPreVal(3) = Asc(")") : gPreVal(4) = Asc("*") : gPreVal(5) = Asc("@")
            gPreVal(6) = Asc("^") : gPreVal(7) = Asc("{") : gPreVal(8) = Asc("}")
            gPreVal(9) = Asc("~")

            For I = 0 To 62
                Select Case I
                    Case 0 To 9
                        gPostVal(I) = 48 + I
                    Case 10 To 35
                        gPostVal(I) = 65 + I - 10
                    Case Else
                        gPostVal(I) = 97 + I - 36
                End Select
            Next
        End If

        lIdx = Val(Mid(lOrgText, 1, 1))
        If lIdx = 0 Then  '文字為第0筆第3 - 12byte  不處理
            lLen = Val(Mid(lOrgText, 1, 10)) : lStartPos = 11
        Else  '文字為第0筆第3,length
            lLen = Val(Mid(lOrgText, 2, lIdx)) : lStartPos = lIdx + 2
        End If

        lIdx = Len(lOrgText)
        If lLen = 0 Then
            ReDim lBytes(1) : Return lBytes
        Else
            ReDim lBytes(lLen) : lbyteNo = 0
            For I = lStartPos To lIdx

                lChr = Asc(Mid(lOrgText, I, 1))
                Select Case lChr
                    ' A digit or letter is stored as its own code, and the following byte is left
                    ' 0.
                    Case 48 To 57, 65 To 90, 97 To 122 ' 數字 0 --9 65-90 97-122 a-z
                        lBytes(lbyteNo) = lChr : lbyteNo += 2
                    Case Else
                        lFound = False
                        ' Prefix character j, followed by a character c, gives (j Mod 5) * 62 +
                        ' value(c), where 0-9 are 0-9, A-Z are 10-35 and a-z are 36-61. For
                        ' example, "#B" gives j = 1 and 62 + 11 = 73.
                        For j = 0 To 9
                            If lChr = gPreVal(j) Then
                                I += 1 : lChr = Asc(Mid(lOrgText, I, 1))
                                lInt = (j Mod 5) * 62 + lChr
                                Select Case lChr
                                    Case 48 To 57 ' 數字 0 --9 65-90 97-122 a-z
                                        lInt -= 48
                                    Case 65 To 90
                                        lInt -= 55
                                    Case 97 To 122
                                        lInt -= 61
                                End Select
                                lBytes(lbyteNo) = lInt
                                ' Prefixes 0-4 fill one byte. Prefixes 5-9 set lFound, so the next
                                ' prefix pair fills the following byte using (k Mod 6) * 62 +
                                ' value.
                                If j <= 4 Then
                                    Exit For
                                Else
                                    lFound = True : Exit For
                                End If
                            End If
                        Next
                        lbyteNo += 1
                        If lFound Then  ''超過 unicode 範圍
                            I += 1 : lChr = Asc(Mid(lOrgText, I, 1))
                            For j = 0 To 9
                                If lChr = gPreVal(j) Then
                                    I += 1 : lChr = Asc(Mid(lOrgText, I, 1))
                                    lInt = (j Mod 6) * 62 + lChr
                                    Select Case lChr
                                        Case 48 To 57 ' 數字 0 --9 65-90 97-122 a-z
                                            lInt -= 48
                                        Case 65 To 90
                                            lInt -= 55
                                        Case 97 To 122
                                            lInt -= 61
                                    End Select
                                    lBytes(lbyteNo) = lInt
                                    Exit For
                                End If
                            Next
                        End If
                        lbyteNo += 1
                End Select

            Next
            Return lBytes
        End If
    End Function
    '----------------------------------------------------------------------------------------
    Public Shared Function getReplaceID(ByVal lPgmid As String) As String
        ' Removes .exe, .dll, .ocx and .msi wherever they appear; for example, "report.exe"
        ' becomes "report".
        lPgmid = common.getReplace(lPgmid, ".exe", "")
        lPgmid = common.getReplace(lPgmid, ".dll", "")
        lPgmid = common.getReplace(lPgmid, ".ocx", "")
        lPgmid = common.getReplace(lPgmid, ".msi", "")
        Return lPgmid
    End Function
End Class
