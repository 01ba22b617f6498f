' Option Compare Text makes "=", "Like" and Select Case string tests in this file
' case-insensitive; the InStr calls that pass CompareMethod.Binary stay case-sensitive. The
' routines write a row field or a Base64 string to a file, pull tagged values out of XML-like text
' or count them, rewrite web text and filter strings, and queue SQL statements per database slot.
' Queued statements sit in shared StringBuilders, separated by gSqlBatMark. They are flushed by
' executeSqlCommit when the next statement would push a builder past DBSqlBatchLen, when sqlBatch
' switches mode, and before any direct or background execution, so earlier queued work always runs
' first.
Option Compare Text

Imports System.Text
Imports System.IO

Partial Public Class comDB


    ''' <summary>
    ''' Holds the statement last passed to executeSqlSelf; the worker thread receives its own
    ''' argument and does not read this field.
    ''' </summary>
    Public Shared gExecuteSelfSql As String

#Region "Image File Operator"
    ''' <summary>
    ''' Writes the field lFldid of lDataRow to lFile. When getDataKeyType gives a value below 20,
    ''' the field is written as Big5 text with any "#@" header removed. Otherwise it is treated as
    ''' bytes and may carry a "#" header that gives a length and a "$" flag for the byte shift
    ''' below.
    ''' </summary>
    Public Shared Sub imageFileGen(lDataRow As DataRow, lFldid As String, lFile As String)
        ' A failing step is skipped and the next one runs; the error stays in Err until the check
        ' near the end.
        On Error Resume Next
        Dim lHead4 As String
        Dim lStartPos As Integer
        Dim lBuff() As Byte
        Dim lCurPos As Integer, lMaxPos As Integer

        FreeFile()
        Dir(lFile)

        ' The late-bound Length works both for string fields and for byte-array fields.
        If lDataRow(lFldid).length > 0 Then
            ' Any existing target is deleted first, so the Write calls below replace the file
            ' rather than append to it.
            If Len(Dir(lFile)) > 0 Then Kill(lFile)

            lStartPos = 0
            If getDataKeyType(lDataRow(lFldid)) < 20 Then
                lHead4 = Mid(lDataRow(lFldid), 1, 4)
                ' Only a value that is exactly "#@" matches here, and it yields text from
                ' character 25 onward; values that merely begin with "#@" lose their first 12
                ' characters instead.
                If lHead4 = "#@" Then
                    lHead4 = Mid(lDataRow(lFldid), 25)
                ElseIf Mid(lHead4, 1, 2) = "#@" Then
                    lHead4 = Mid(lDataRow(lFldid), 13)
                Else
                    lHead4 = lDataRow(lFldid)
                End If
                My.Computer.FileSystem.WriteAllText(lFile, lHead4, False, System.Text.Encoding.GetEncoding("Big5"))

            Else
                lHead4 = Mid(System.Text.Encoding.Default.GetString(lDataRow(lFldid)), 1, 4)
                lMaxPos = lDataRow(lFldid).length
                ' With a "#" header, characters 5 to 24 hold a decimal length. Digits are
                ' collected, and spaces and NULs are skipped. The first other character ends the
                ' length and marks where the data starts.
                If Mid(lHead4, 1, 1) = "#" Then
                    lStartPos = 24
                    Dim lData As String
                    Dim lData2 As String
                    lData = Mid(System.Text.Encoding.Default.GetString(lDataRow(lFldid)), 5, 20)
                    lData2 = ""
                    For lCurPos = 1 To Len(lData)
                        Select Case Mid(lData, lCurPos, 1)
                            Case "0" To "9"
                                lData2 = lData2 + Mid(lData, lCurPos, 1)
                            Case " ", vbNullChar
                            Case Else
                                ' Converts the 1-based position 4+lCurPos to a 0-based byte
                                ' offset. For example, "1500" followed by "X" at character 9
                                ' (lCurPos 5) gives lMaxPos 1500 and a start offset of 8. If all
                                ' 20 characters are digits or padding, the start offset stays 24.
                                lStartPos = 4 + lCurPos - 1
                                Exit For
                        End Select
                    Next lCurPos
                    lMaxPos = Val(lData2)
                Else
                    lStartPos = 0
                    ' In database modes above 1, a single trailing zero byte is dropped from
                    ' headerless data.
                    If DBSet(1).mode > 1 Then
                        If lDataRow(lFldid)(lMaxPos - 1) = 0 Then lMaxPos = lMaxPos - 1
                    End If
                End If

                ' A length of 0 gives an empty buffer. A header length larger than the bytes
                ' present makes Array.Copy fail, and that failure ends up in the Err check.
                ReDim lBuff(lMaxPos - 1)
                Call Array.Copy(lDataRow(lFldid), lStartPos, lBuff, 0, lMaxPos)

                ' A "$" in the second header character shifts the bytes: values 3 to 127 go down
                ' by 2, 1 and 2 become 126 and 127, and anything else is unchanged. For example,
                ' 65 becomes 63 and 1 becomes 126.
                If Mid(lHead4, 2, 1) = "$" Then
                    For lCurPos = 0 To lBuff.Length - 1
                        Select Case lBuff(lCurPos)
                            Case 3 To 127
                                lBuff(lCurPos) = lBuff(lCurPos) - 2
                            Case 1, 2
                                lBuff(lCurPos) = lBuff(lCurPos) + 125
                        End Select
                Next lCurPos
            End If
            My.Computer.FileSystem.WriteAllBytes(lFile, lBuff, False)
            End If
        Else
            ' For an empty field, the file receives the text of lFldid itself, and the routine
            ' returns before the error check.
            My.Computer.FileSystem.WriteAllText(lFile, lFldid, False)
            Exit Sub
        End If

        ' Reached only for non-empty fields; any error left by the earlier skipped steps is shown
        ' through showDBMessage.
        If Err.Number <> 0 Then
            Call showDBMessage(Err.Description)
            Resume Next
        End If

    End Sub
    ''' <summary>
    ''' Reads the whole file and returns it as Base64. ReadBytes returns at most the bytes that
    ''' remain, so asking for twice the length still reads the file once. Errors skip the failing
    ''' steps, so the result can be empty.
    ''' </summary>
    Public Shared Function fileToBase64(lFile As String) As String
        Dim lstream As FileStream
        Dim lb As BinaryReader
        Dim bytes() As Byte

        On Error Resume Next
        lstream = New IO.FileStream(lFile, FileMode.Open, FileAccess.Read)
        lb = New IO.BinaryReader(lstream)
        bytes = lb.ReadBytes(lstream.Length * 2)
        fileToBase64 = Convert.ToBase64String(bytes)
        lb.Close()
        lstream.Close()
        lstream = Nothing
    End Function
    ''' <summary>
    ''' Kind 0 variant: on failure the alternate file name is not tried.
    ''' </summary>
    Public Shared Function base64ToFile(lSou As String, lFile As String) As String
        Return base64ToFile(0, lSou, lFile)
    End Function
    ''' <summary>
    ''' Deletes any existing lFile, then handles two cases. Input starting with "#" is taken as
    ''' plain text, gets the same "#@" header stripping as imageFileGen, is written as ASCII and is
    ''' returned. Any other input is Base64-decoded, written as bytes, and returned as text in the
    ''' default encoding.
    ''' </summary>
    Public Shared Function base64ToFile(lKind As Integer, lSou As String, lFile As String) As String
        Dim lbytes() As Byte
        Dim lHead4 As String
        Try
            If Len(Dir(lFile)) > 0 Then Kill(lFile)
            lHead4 = Mid(lSou, 1, 4)
            If Mid(lHead4, 1, 1) = "#" Then
                If lHead4 = "#@" Then
                    lHead4 = Mid(lSou, 25)
                ElseIf Mid(lHead4, 1, 2) = "#@" Then
                    lHead4 = Mid(lSou, 13)
                Else
                    lHead4 = lSou
                End If
                My.Computer.FileSystem.WriteAllText(lFile, lHead4, False, System.Text.Encoding.ASCII)
                Return lHead4

            Else
                lbytes = Convert.FromBase64String(lSou)
                My.Computer.FileSystem.WriteAllBytes(lFile, lbytes, False)
                Return System.Text.Encoding.Default.GetString(lbytes)
            End If
        Catch ex As Exception
            If lKind = 1 Then
                ' Kind 1 retries the decode under a new name, where getReplace places "(" +
                ' getRandom(10) + ")" before the dot. A decode failure at this point is not caught
                ' and reaches the caller.
                lFile = getReplace(lFile, ".", "(" & getRandom(10) & ").")

                lbytes = Convert.FromBase64String(lSou)
                My.Computer.FileSystem.WriteAllBytes(lFile, lbytes, False)

            End If
            ' Kind 0 with sshowMsg 0, or a failure before anything was decoded, returns an empty
            ' string.
            If lKind = 0 And sshowMsg = 0 OrElse IsNothing(lbytes) Then
                base64ToFile = ""
            Else
                Return System.Text.Encoding.Default.GetString(lbytes)
            End If
        End Try
    End Function
#End Region

#Region "String Encrypt"
    ''' <summary>
    ''' For lKind 1 or less, returns the text of the first tag at or after lPos1 and sets lRtnPos
    ''' just past it. For larger kinds, counts opening tags up to lPos2 and returns the count as
    ''' text. Three forms are tried in order: "&lt;tag&gt;...&lt;/tag&gt;", "&lt;tag .../&gt;", and
    ''' " tag=" as an attribute.
    ''' </summary>
    Public Shared Function sysGetXml(lKind As Integer, lOrgXml As String, lTag As String, lPos1 As Integer, lPos2 As Integer,
                                                ByRef lRtnPos As Integer) As String
        Dim lPosStart As Integer, lPosEnd As Integer, lTagLen As Integer, lCnt As Integer
        Dim lTagD As String, lTagE As String, lTagM As Integer
        Dim lItem As String, lItem1 As String


        ' A zero lPos1 means the start of the text; a zero or too-large lPos2 means its end.
        If lPos1 = 0 Then lPos1 = 1
        If lPos2 = 0 Or lPos2 > Len(lOrgXml) Then lPos2 = Len(lOrgXml)
        lTagD = "<" + lTag + ">"
        lTagE = "</" + lTag + ">"
        lTagM = 1

        lPosStart = InStr(lPos1, lOrgXml, lTagD, CompareMethod.Binary)
        If lPosStart <= 0 Then
            lTagM = 2
            lTagD = "<" + lTag + " "
            lTagE = " />"
            lPosStart = InStr(lPos1, lOrgXml, lTagD, CompareMethod.Binary)
            If lPosStart <= 0 Then
                lTagM = 3
                lTagD = " " & lTag & "="
                lTagE = " "
                ' Searching " " & lOrgXml lets an attribute at the very start match, but positions
                ' found this way are one past the matching place in lOrgXml.
                lPosStart = InStr(lPos1, " " & lOrgXml, lTagD, CompareMethod.Binary)
            End If
        End If

        Select Case lKind
            Case Is <= 1
                lTagLen = Len(lTag)
                lItem = ""

                If lPosStart > 0 Then
                    lRtnPos = lPosStart
                    Select Case lTagM
                        Case 1, 2
                            ' The closing search ignores case, while the opening search does not.
                            lPosEnd = InStr(lPosStart + 3, lOrgXml, lTagE, CompareMethod.Text)
                            If lPosEnd > 0 Then
                                ' A closing tag beyond lPos2 leaves the item empty and lRtnPos at
                                ' the opening tag.
                                If lPos2 = 0 Or lPos2 >= lPosEnd Then
                                    ' Skips "<tag>". For example, "<a>xy</a>" with tag "a" gives a
                                    ' start of 1 and an end of 6, so Mid(4, 2) is "xy" and lRtnPos
                                    ' is 10, just past "</a>". For "<a b=1 />", the end is 7, and
                                    ' the item is "b=1".
                                    lItem = Mid(lOrgXml, lPosStart + lTagLen + 2, lPosEnd - lPosStart - lTagLen - 2)
                                    ' A two-character sRtnMark is removed from either end, and a
                                    ' value starting with gXmlNull becomes empty.
                                    If Mid(lItem, 1, 2) = sRtnMark Then
                                        lItem = Mid(lItem, 3)
                                    End If
                                    If rightText(lItem, 2) = sRtnMark Then
                                        lItem = Mid(lItem, 1, Len(lItem) - 2)
                                    End If
                                    If Mid(lItem, 1, 3) = gXmlNull Then
                                        lItem = ""
                                    End If
                                    lRtnPos = lPosEnd + lTagLen + 3
                                    lItem = RTrim(lItem)
                                End If
                            End If
                        Case 3

                            lItem1 = getCmdItem(lTag, lOrgXml)
                            ' For the attribute form, the value comes from getCmdItem, and lRtnPos
                            ' is moved past the marker, the value and one more character.
                            lRtnPos = lPosStart + Len(lTagD) + Len(lItem1) + 1
                            lItem = lItem1
                    End Select
                Else
                    ' When no tag is found, lRtnPos points just past the end of the text.
                    lRtnPos = Len(lOrgXml) + 1
                End If
            Case Else
                ' Counting uses the form chosen above, falling back to the attribute marker when
                ' nothing matched. lTagLen is 0 in this branch, so each search resumes two
                ' characters after a hit.
                lCnt = 0
                lPosStart = lPos1
                Do
                    lPosEnd = InStr(lPosStart, lOrgXml, lTagD, CompareMethod.Binary)
                    If lPosEnd <= 0 Then Exit Do
                    If lPosEnd > lPos2 Then Exit Do
                    lPosStart = lPosEnd + lTagLen + 2
                    lCnt = lCnt + 1
                Loop
                lItem = Format(lCnt, "")

        End Select
        Return lItem
    End Function

#End Region

    ''' <summary>
    ''' Type 0 replaces "+", "&amp;", "&lt;" and "&gt;" with "#plus#", "#and#", "#gt#" and "#lt#",
    ''' type 1 returns the text unchanged, and other types return "". Empty input always returns "".
    ''' </summary>
    Public Shared Function SysWebConvertText(LType As Integer, lOrgText As String) As String
        Dim lTmp As String = ""

        If Len(lOrgText) = 0 Then
            Return ""
        End If

        Select Case LType
            Case 0 '' AspChr -> Normal Chr
                lTmp = lOrgText
                If InStr(lTmp, "+") > 0 Then lTmp = Replace(lTmp, "+", "#plus#")
                If InStr(lTmp, "&") > 0 Then lTmp = Replace(lTmp, "&", "#and#")

                If InStr(lTmp, "<") > 0 Then lTmp = Replace(lTmp, "<", "#gt#")
                If InStr(lTmp, ">") > 0 Then lTmp = Replace(lTmp, ">", "#lt#")


            Case 1
                lTmp = lOrgText
            Case Else
        End Select

        Return lTmp

    End Function
    ''' <summary>
    ''' Normalises a filter string before handing it to getDefSqlParseItem: quotes and semicolons
    ''' are removed, the words or/and/not become ",", "&amp;" and "!", and "--" is held as "@@" and
    ''' comes back as a single "-".
    ''' </summary>
    Public Shared Function getDefSqlParse(lType As Integer, lPre As String, lFld As String, lText As String) As String

        Dim lPos As Integer, lCPos As Integer
        Dim lText1 As String, lText2 As String
        Dim lText3 As String, lSql As String
        ' REMOVE OR (WRITE SQL COMMAND WILL ERROR , ORACLE SQL) 2008/11/18 (START)
        lText = getReplace(lText, " or ", ",")
        lText = getReplace(lText, " and ", " & ")
        lText = getReplace(lText, " not ", " ! ")
        lText = Replace(lText, "'", "")
        lText = Replace(lText, """", "")
        lText = Replace(lText, ";", "")
        lText = Replace(lText, "--", "@@")
        lText = getReplace(lText, ". ", ",")
        ' REMOVE OR (WRITE SQL COMMAND WILL ERROR , ORACLE SQL) 2008/11/18 (END)
        If InStr(lText, "&") > 0 And InStr(lText, ",") > 0 And InStr(lText, "!") = 0 And InStr(lText, "%") = 0 And
            InStr(lText, "*") = 0 And InStr(lText, "-") = 0 And lType <= 1 Then
            lPos = InStr(lText, "&")
            If InStr(lPos + 1, lText, "&") = 0 Then
                lPos = InStr(lText, "&")
                lText1 = Mid(lText, 1, lPos - 1) & ","
                lText2 = Mid(lText, lPos + 1) & ","

                lPos = 1
                lText2 = getReplace(lText2, "(", "")
                lText2 = getReplace(lText2, ")", "")

                Dim m, i As Integer
                Dim lValues(10) As Integer

                ' lValues is filled from index 1, and the array grows by ten each time m reaches a
                ' multiple of 10, so it always has room for the next value.
                Do While InStr(lPos, lText2, ",") > 0
                    m = m + 1
                    lCPos = InStr(lPos, lText2, ",")
                    lValues(m) = Val(Mid(lText2, lPos, lCPos - lPos))
                    lPos = lCPos + 1
                    If m Mod 10 = 0 Then
                        ReDim Preserve lValues(m + 10)
                    End If
                Loop
                lPos = 1
                lText3 = ""
                Do While InStr(lPos, lText1, ",") > 0
                    lCPos = InStr(lPos, lText1, ",")
                    Dim lValue1 As Integer
                    lValue1 = Val(Mid(lText1, lPos, lCPos - lPos))
                    lPos = lCPos + 1
                    Dim lFind As Integer
                    lFind = 0
                    For i = 1 To m
                        If lValue1 = lValues(i) Then
                            lFind = -1
                            Exit For
                        End If
                    Next
                    ' lFind is -1, which is True, when the left value is found on the right.
                    If lFind Then
                        lText3 = lText3 & "," & Format(lValue1, "0")
                    End If
                Loop
                If Len(lText3) > 0 Then
                    lText3 = Mid(lText3, 2)
                End If
            Else
                lText3 = lText
            End If
        Else
            lText3 = lText
        End If

        lSql = getDefSqlParseItem(lType, lPre, lFld, lText3)

        ' Each "#big#" becomes two Chr(255) characters.
        lSql = getReplace(lSql, "#big#", Chr(255) & Chr(255))
        lSql = getReplace(lSql, "@@", "-")

        Return lSql
    End Function

    Public Shared Function SysCheckTable(lType As Integer, lTable As String) As Integer

        Return 0


    End Function




#Region "native database exec batch sql command"

    ''' <summary>
    ''' The separator added after every queued statement.
    ''' </summary>
    Public Shared gSqlBatMark As String = ";"
    ''' <summary>
    ''' The batch size limit; at 100 or less, queued-mode statements run at once instead of being
    ''' queued.
    ''' </summary>
    Public Shared DBSqlBatchLen As Integer

    ''' <summary>
    ''' One builder per database slot, created lazily. The array itself is the lock shared by
    ''' queueing and flushing, because executeSqlSelf flushes from another thread.
    ''' </summary>
    Public Shared gSqlBat(5) As StringBuilder
    ''' <summary>
    ''' Flushes every slot first, so statements queued under the old setting run before batchOn
    ''' changes.
    ''' </summary>
    Public Shared Sub sqlBatch(lMark As Integer)
        executeSqlCommit()
        If lMark = 0 Then
            batchOn = 0
        Else
            batchOn = 1
        End If
    End Sub
    Public Shared Sub executeSqlBatch(lSql As String)
        Call executeSqlBatch(1, lSql)
    End Sub
    Public Shared Sub executeSqlBatch(lDB As Integer, lSql As String)
        On Error Resume Next

        ' Mode 2 flushes anything queued before running directly, which keeps the order; the
        ' other modes queue the statement.
        Select Case DBSet(lDB).mode
            Case 2
                Call executeSqlCommit(lDB)
                Call executeSql(lDB, lSql)
            Case 0, 1, 3

                If IsNothing(gSqlBat(lDB)) Then
                    gSqlBat(lDB) = New System.Text.StringBuilder
                End If
                ' Flushes before an append that would pass the limit. For example, with a limit of
                ' 4000 and 3900 queued, a 200-character statement triggers a flush first. A single
                ' statement longer than the limit is still queued whole, and separators are not
                ' counted.
                If gSqlBat(lDB).Length + Len(lSql) > DBSqlBatchLen Then
                    Call executeSqlCommit(lDB)
                End If


                If DBSqlBatchLen > 100 Then
                    SyncLock gSqlBat
                        gSqlBat(lDB).Append(lSql).Append(gSqlBatMark)
                    End SyncLock
                Else
                    Call executeSql(lDB, lSql)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Flushes slots 1 to 5 in order, after clearing ErrStr. Each slot catches its own failure, so
    ''' one bad batch does not stop the rest, and ErrStr keeps the last error.
    ''' </summary>
    Public Shared Sub executeSqlCommit()
        On Error Resume Next
        Dim lCnt As Integer
        ErrStr = ""
        For lCnt = 1 To 5
            Call executeSqlCommit(lCnt)
        Next
    End Sub

    ''' <summary>
    ''' Running total of rows affected per slot; above 1,000,000,000 it restarts from the latest
    ''' count to stay within Integer range.
    ''' </summary>
    Public Shared gBatSqlCnt(5) As Integer
    ''' <summary>
    ''' Sends the slot's whole batch through getSqlInjection and then runs it: mode 3 uses
    ''' executeCommand, other modes use executeSql. Returns the rows affected, or 0 when the batch
    ''' is empty or fails. The builder is cleared before execution, so a failed batch is recorded in
    ''' ErrStr and not retried.
    ''' </summary>
    Public Shared Function executeSqlCommit(lDB As Integer) As Integer

        If IsNothing(gSqlBat(lDB)) Then
            gSqlBat(lDB) = New System.Text.StringBuilder
        End If


        If gSqlBat(lDB).Length > 0 Then
            Dim rowAffect As Integer = 0
            Dim lSql As String
            Try
                ' executeSqlSelf's thread flushes too, so taking and clearing the batch is one step.
                SyncLock gSqlBat
                    lSql = getSqlInjection(gSqlBat(lDB).ToString())

                    gSqlBat(lDB).Clear()
                End SyncLock
                curExecSql = lSql & ""
                Select Case DBSet(lDB).mode
                    Case 3
                        rowAffect = executeCommand(lDB, lSql)
                    Case Else
                        rowAffect = executeSql(lDB, lSql)
                End Select
                gBatSqlCnt(lDB) += rowAffect
                If gBatSqlCnt(lDB) > 1000000000 Then gBatSqlCnt(lDB) = rowAffect
                Return rowAffect

            Catch ex As Exception
                ErrStr = ex.ToString & ":" & lSql
            End Try
        End If
        Return 0
    End Function
#End Region
#Region "Execute Sql"
    Public Shared Function executeSql(lSql As String) As Integer
        Return executeSql(1, lSql)
    End Function
    ''' <summary>
    ''' Flushes all queued batches, then runs lSql on a background thread at the lowest priority and
    ''' returns without waiting. Being a background thread, it does not keep the process alive.
    ''' </summary>
    Public Shared Sub executeSqlSelf(lSql As String)
        Call executeSqlCommit()

        gExecuteSelfSql = lSql
        Dim t As New Threading.Thread(AddressOf executeSqlSelfItem) With {
            .IsBackground = True,
            .Priority = Threading.ThreadPriority.Lowest
        }
        t.Start(lSql)
    End Sub
    ''' <summary>
    ''' Runs lSql (handed to the thread, so a later call cannot change it) on database 1, then
    ''' flushes any batch that run added.
    ''' </summary>
    Public Shared Sub executeSqlSelfItem(lSql As Object)
        executeSql(CStr(lSql))
        executeSqlCommit()

    End Sub

#End Region

End Class
