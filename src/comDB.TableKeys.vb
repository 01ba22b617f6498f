' Prepares SQL text before it runs, and finds and caches the key columns of tables so that WHERE,
' ORDER BY and join clauses can be built for them. getSqlselfVar inlines marked SET variables and
' then calls getFunConvert, which turns literal dbo.gtMonAdd calls into plain numbers.
' clearSqlInjection also calls getFunConvert, after it strips comments and marker spans. Key
' lookup goes through getKeyWhere with a mode: when a table is not cached, it queries sp_helpindex
' on up to five DBSet slots and stores the result through addKeyList in the shared DBKeyHash
' collection, which getKeyFld and the row-based getKeyWhere then read. Option Compare Text makes
' the InStr searches, Split and string equality tests here case-insensitive.
Option Compare Text

Imports System.Text
Imports System.Data
Imports garvavan.web
Imports System.Data.SqlClient
Imports System.Resources


Partial Public Class comDB

    ''' <summary>
    ''' Time, in tickBase units, of the last forced key lookup retry in the row-based getKeyWhere;
    ''' it allows one such retry per 600 units across all callers.
    ''' </summary>
    Public Shared DBIdxTick As Long

    Public Shared Function getSqlselfVar(ByVal lSql As String, ByRef lParm() As String, ByRef lVal() As String, ByRef lParmCnt As Integer) As String
        getSqlselfVar = lSql
        Dim lStr() As String
        Dim i, p As Integer
        Dim lStrNew, lStr2 As New StringBuilder()
        ReDim lParm(100)
        ReDim lVal(100)
        lParmCnt = 0
        lStr = Split(lSql, vbLf)
        For i = 0 To lStr.Length - 1
            lStr(i) = Trim(lStr(i))
            If LCase(Mid(lStr(i), 1, 4)) = "set " AndAlso InStr(lStr(i), "=") > 0 Then
                If InStr(lStr(i), "#") > 0 OrElse InStr(lStr(i), "%") > 0 OrElse InStr(lStr(i), "&") > 0 Then
                    lStr(i) = Trim(Mid(lStr(i), 5))
                    lParm(lParmCnt) = Trim(Mid(lStr(i), 1, InStr(lStr(i), "=") - 1))
                    lVal(lParmCnt) = Trim(Mid(lStr(i), InStr(lStr(i), "=") + 1))
                    lStr2.Clear()
                    ' A set line whose marker appears only in its value is skipped here: it is
                    ' neither recorded nor copied to the output, and its slot is reused by the
                    ' next capture.
                    If InStr(lParm(lParmCnt), "#") < 1 AndAlso InStr(lParm(lParmCnt), "%") < 1 AndAlso InStr(lParm(lParmCnt), "&") < 1 Then
                        Continue For
                    End If

                    ' A quoted value is taken up to the closing quote, without the quotes, so 'ab
                    ' c' yields ab c. An unquoted value stops at the first space or semicolon, so
                    ' 5; yields 5.
                    If Mid(lVal(lParmCnt), 1, 1) = "'" Then
                        For p = 2 To Len(lVal(lParmCnt))
                            If Mid(lVal(lParmCnt), p, 1) = "'" Then
                                Exit For
                            End If
                            lStr2.Append(Mid(lVal(lParmCnt), p, 1))
                        Next
                    Else
                        For p = 1 To Len(lVal(lParmCnt))
                            Select Case Mid(lVal(lParmCnt), p, 1)
                                Case " ", ";"
                                    Exit For
                                Case Else
                                    lStr2.Append(Mid(lVal(lParmCnt), p, 1))
                            End Select
                        Next
                    End If
                    lVal(lParmCnt) = lStr2.ToString()
                    lParmCnt += 1
                    Continue For
                End If

            End If
            ' Declare lines that name a marked variable are dropped because those variables are
            ' inlined. Every other line, including ordinary set lines, is kept in its trimmed
            ' form.
            If LCase(Mid(lStr(i), 1, 8)) <> "declare " OrElse (InStr(lStr(i), "#") = 0 AndAlso InStr(lStr(i), "%") = 0 AndAlso InStr(lStr(i), "&") = 0) Then
                lStrNew.AppendLine(lStr(i))
            End If

        Next

        getSqlselfVar = lStrNew.ToString()
        For i = 0 To lParmCnt - 1
            getSqlselfVar = getReplace(getSqlselfVar, lParm(i), lVal(i))
        Next
        getSqlselfVar = getFunConvert(getSqlselfVar)
    End Function
    ''' <summary>
    ''' Replaces each literal call dbo.gtMonAdd(yyyymm, n) with its yyyymm result by adding n months
    ''' to the month part and carrying the overflow into the year. For example, a first argument
    ''' ending in 11 with n = 3 gives month 14, which the first loop turns into month 2 with the
    ''' year raised by one. A negative n that takes the month to 0 or below borrows years in the
    ''' same way. Work stops at the first call whose two arguments are not both numeric, and that
    ''' call and any later ones stay as written.
    ''' </summary>
    Public Shared Function getFunConvert(ByVal lOrgSql As String) As String
        Dim lStart As Integer
        Dim lArgs() As String
        Dim lStrDate, lCallText As String
        Dim lYear, lMonth As Integer

        If InStr(1, lOrgSql, "dbo.gtMonAdd(") > 0 Then
            ' The shared gString and gString2 receive the input SQL and the call currently being
            ' replaced.
            gString = lOrgSql
            Do While InStr(1, lOrgSql, "dbo.gtMonAdd(") > 0
                lStart = InStr(1, lOrgSql, "dbo.gtMonAdd(")
                ' The call text runs to the first ")" after the name, so each argument must be a
                ' plain literal without parentheses.
                Dim lTo = InStr(lStart + 10, lOrgSql, ")")
                lCallText = Mid(lOrgSql, lStart, lTo - lStart + 1)
                lArgs = Split(Mid(lCallText, InStr(lCallText, "(") + 1), ",")
                lArgs(0) = Trim(lArgs(0))
                gString2 = lCallText
                ' The last argument still carries the closing parenthesis, so it is cut there and
                ' trimmed.
                If InStr(lArgs(1), ")") > 0 Then lArgs(1) = Trim(Mid(lArgs(1), 1, InStr(lArgs(1), ")") - 1))
                If IsNumeric(lArgs(0)) AndAlso IsNumeric(lArgs(1)) Then
                    lYear = getInt(Val(lArgs(0)) / 100)
                    lMonth = Val(lArgs(0)) Mod 100 + Val(lArgs(1))
                    Do While lMonth > 12
                        lMonth -= 12
                        lYear += 1
                    Loop
                    Do While lMonth <= 0
                        lMonth += 12
                        lYear -= 1
                    Loop

                    ' Format with "0" writes the number without separators, so year 1001 and month
                    ' 2 become 100102.
                    lStrDate = Format(lYear * 100 + lMonth, "0")
                    lOrgSql = getReplace(lOrgSql, lCallText, lStrDate)
                Else

                    Exit Do
                End If
            Loop
        End If

        Return lOrgSql
    End Function

    Public Shared Function clearSqlInjection(ByVal lKind As Integer, ByVal lSql As String) As String
        Dim lComment As String
        Dim lID As Integer
        Dim lid2, lIsDdl As Integer
        Dim lSqlOut As String
        lIsDdl = 0

        If InStr(1, lSql, "function") > 0 OrElse InStr(1, lSql, "procedure") > 0 OrElse InStr(1, lSql, " view ") > 0 Then lIsDdl = 1
        If lIsDdl = 0 Then

            lSql = getSqlInjection(lSql)
            lID = 1

            Do
                lID = InStr(lID, lSql, "/*")
                If lID <= 0 Then Exit Do
                lid2 = InStr(lID + 2, lSql, "*/")
                If lid2 <= lID Then Exit Do

                If lIsDdl = 0 Then
                    ' A block that is not at the start is replaced by one space so the words on
                    ' either side stay apart.
                    If lID <= 1 Then
                        lSql = Mid(lSql, lid2 + 2)
                    Else
                        lSql = Mid(lSql, 1, lID - 1) + " " + Mid(lSql, lid2 + 2)
                    End If
                Else
                    lSqlOut = Mid(lSql, lID, lid2 - lID)
                    lComment = getReplace(lSqlOut, ";", ",")
                    If lID <= 1 Then
                        lSql = lComment + Mid(lSql, lid2 + 2)
                    Else
                        lSql = Mid(lSql, 1, lID - 1) + lComment + Mid(lSql, lid2 + 2)
                    End If

                End If
                If lIsDdl <> 0 Then lID = lID + 2

            Loop
        End If


        If lKind = 2 Then
            Return lSql
        End If
        lID = 1

        ' Each pass removes the first pair of ampersands and everything between them, so "a&x&b"
        ' becomes "ab". A single remaining & ends the loop.
        Do
            lID = 0
            lID = InStr(lSql, "&")
            If lID <= 0 Then Exit Do
            lid2 = InStr(lID + 1, lSql, "&")
            If lid2 <= lID Then Exit Do
            lSql = Mid(lSql, 1, lID - 1) + Mid(lSql, lid2 + 1)
        Loop

        ' A pair of # characters less than 15 positions apart is replaced by the single character
        ' 0, so "id=#k#" becomes "id=0". A wider pair is kept, and the search resumes after its
        ' second #.
        lID = 1
        Do
            lID = InStr(lID, lSql, "#")
            If lID <= 0 Then Exit Do
            lid2 = InStr(lID + 1, lSql, "#")
            If lid2 <= 0 Then Exit Do
            If lid2 > lID AndAlso lid2 < lID + 15 Then
                lSql = Mid(lSql, 1, lID - 1) + "0" + Mid(lSql, lid2 + 1)
            Else
                lID = lid2 + 1
            End If

        Loop
        lSql = getFunConvert(lSql)
        Return lSql
    End Function
    ''' <summary>
    ''' TblSet supplies the DBSet index and the table name; the DataTable comes from that set's
    ''' DataSet.
    ''' </summary>
    Public Shared Function tableGetSource(ByVal lDsIdx As Integer) As DataTable

        tableGetSource = DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid)

    End Function

    ''' <summary>
    ''' Any failure in the lookup, such as an unset slot or a missing DataSet, gives False instead
    ''' of an exception.
    ''' </summary>
    Public Shared Function tableExists(ByVal lDsIdx As Integer) As Boolean

        Try

            tableExists = Not IsNothing(DBSet(TblSet(lDsIdx).dbidx).DS.Tables(TblSet(lDsIdx).tableid))
            Return tableExists
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shorthand that always passes database 1.
    ''' </summary>
    Public Shared Function getKeyWhere(ByVal lMode As Integer, ByVal lTableid As String) As String
        Return getKeyWhere(1, lMode, lTableid)
    End Function

    ''' <summary>
    ''' Returns key information for a table in the form chosen by lMode, first filling the DBKeyHash
    ''' cache when the lowercased table name is absent. Mode 2 gives
    ''' "&lt;key&gt;&lt;f&gt;col&lt;/f&gt;&lt;/key&gt;" per key, mode 3 gives " order by a,b", mode
    ''' 10 gives a join condition against alias b, mode 11 gives the lookup slot, mode 15 the first
    ''' key field and mode 20 the stored key name. Any other mode gives "". Under On Error GoTo L4,
    ''' a failing statement is skipped rather than raised.
    ''' </summary>
    Public Shared Function getKeyWhere(ByVal lDB As Integer, ByVal lMode As Integer, ByVal lTableid As String) As String
        Dim lSql As String
        Dim lSlot As Integer
        Dim lKeyCols, lFile, lTriedConn As String
        Dim i, lTest As Integer
        Dim lKeyInfo As DBIdxCls
        Dim ltable As DataTable
        Dim lRow As DataRow
        lSql = ""
        lTableid = LCase(lTableid)
        On Error GoTo L4

        '可以自動判斷是否有主Key
        If Not DBKeyHash.Contains(lTableid) Then

            ' Quotes in the name are doubled so that it stays a single string literal in the
            ' sp_helpindex call.
            lSql = "sp_helpindex '" + Replace(lTableid, "'", "''") + "'"
            For lSlot = 1 To 5

                If Not IsNothing(DBSet(lSlot)) Then

                    ' Slot 1 is always queried. A later slot is queried only when its connection
                    ' string has not been tried and no key has been found. A later slot whose
                    ' connection was already tried caches an empty key list, so later calls do not
                    ' query again.
                    If lSlot = 1 OrElse (InStr(lTriedConn, DBSet(lSlot).connect) = 0 AndAlso Len(lKeyCols) = 0) Then
                        lTriedConn += DBSet(lSlot).connect
                        ' Results go into the scratch table slot 91; a failed query moves on to
                        ' the next slot.
                        If tableOpenNoErr(lSlot, 91, lSql, "") = 0 Then Continue For
                        ltable = tableGetSource(91)
                        For Each lRow In ltable.Rows
                            ' Key choice, in order: the first index whose name contains pkey, else
                            ' the first whose description contains unique, else the first index
                            ' listed. The third column of sp_helpindex holds the comma-separated
                            ' key columns.
                            If InStr(1, lRow(0), "pkey") > 0 Then
                                lKeyCols = Trim(lRow(2))
                                Exit For
                            End If
                        Next
                        If Len(lKeyCols) = 0 Then
                            For Each lRow In ltable.Rows
                                If InStr(1, lRow(1), "unique") > 0 Then
                                    lKeyCols = Trim(lRow(2))
                                    Exit For
                                End If
                            Next
                        End If


                        If Len(lKeyCols) = 0 Then
                            For Each lRow In ltable.Rows
                                lKeyCols = Trim(lRow(2))
                                Exit For
                            Next
                        End If
                        ' An empty list is cached as well when the table has no indexes, so the
                        ' lookup is not repeated.
                        Call addKeyList(lTableid, lKeyCols)
                        Exit For
                    Else
                        Call addKeyList(lTableid, "")
                    End If
                End If

            Next


        End If
        Select Case lMode
            Case 2
                Dim lSb As New StringBuilder()
                If DBKeyHash.Contains(lTableid) Then

                    lKeyInfo = DBKeyHash(lTableid)
                    With lKeyInfo
                        For i = 0 To .count - 1
                            lSb.Append("<key><f>").Append(.keyfld(i)).Append("</f></key>")
                        Next
                    End With
                End If
                Return lSb.ToString
            Case 3
                Dim lSb As New StringBuilder()
                If DBKeyHash.Contains(lTableid) Then

                    lKeyInfo = DBKeyHash(lTableid)
                    With lKeyInfo
                        For i = 0 To .count - 1
                            If i = 0 Then
                                lSb.Append(" order by ")
                            Else
                                lSb.Append(",")
                            End If
                            lSb.Append(.keyfld(i))
                        Next
                    End With
                End If
                Return lSb.ToString
            Case 10, 11
                Dim lSb As New StringBuilder()
                If DBKeyHash.Contains(lTableid) Then

                    lKeyInfo = DBKeyHash(lTableid)
                    With lKeyInfo
                        If lMode = 11 Then
                            ' Returns the value lSlot holds after this call's lookup loop, which
                            ' is 0 when the key was already cached.
                            Return Format(lSlot, "")
                        End If
                        For i = 0 To .count - 1
                            ' For keys id and code on table t, this builds " and t.id=b.id and
                            ' t.code=b.code". Mid from position 5 then drops the first "and" and
                            ' leaves a leading space.
                            lSb.Append(" and ").Append(lTableid).Append(".").Append(.keyfld(i)).Append("=b.").Append(.keyfld(i))

                        Next
                        getKeyWhere = lSb.ToString
                        If Len(getKeyWhere) > 0 Then
                            getKeyWhere = Mid(getKeyWhere, 5)
                        End If
                    End With

                End If
                Return getKeyWhere
            Case 15
                If DBKeyHash.Contains(lTableid) Then
                    Return DBKeyHash(lTableid).keyfld(0)
                End If
                Return ""
            Case 20
                If DBKeyHash.Contains(lTableid) Then

                    lKeyInfo = DBKeyHash(lTableid)
                    Return lKeyInfo.keyName

                End If
                Return ""
            Case Else

        End Select

        Return ""
' Resume Next carries on with the statement after the one that failed, so a failing slot query or
' cache read does not stop the call.
L4:
        Resume Next

    End Function
    ''' <summary>
    ''' Builds a cache entry from a comma-separated column list, trimming each name and skipping
    ''' entries that are empty before trimming, and stores it under the table name. An existing
    ''' entry is kept, so the first list recorded for a table wins; an empty list stores an entry
    ''' with count 0.
    ''' </summary>
    Public Shared Sub addKeyList(ByVal lTableid As String, ByVal lIdList As String)
        Dim lIds() As String
        Dim lKeyInfo As New DBIdxCls()
        Dim i, lCount As Integer
        lCount = 0
        lIds = Split(lIdList, ",")
        lKeyInfo.table = lTableid
        For i = 0 To lIds.Length - 1
            If Len(lIds(i)) > 0 Then
                lKeyInfo.keyfld(lCount) = Trim(lIds(i))
                lCount += 1
            End If
        Next
        lKeyInfo.count = lCount
        If Not DBKeyHash.Contains(lTableid) Then
            DBKeyHash.Add(lKeyInfo, lTableid)
        End If
    End Sub

    ''' <summary>
    ''' Lists a table's index and constraint columns as text, one "name:+col1+col2" line per
    ''' constraint. Mode 3 connections pass the request to webQuery command 30, with the table name
    ''' in parameter 1. Modes 0 and 1 read the IndexColumns schema over a direct SqlConnection. Any
    ''' error is shown through showDBMessage, and the text built so far is returned.
    ''' </summary>
    Public Shared Function getKeyList(ByVal lDB As Integer, ByVal lTableid As String) As String

        Dim i, p As Integer
        Dim lPrevName, lName As String
        Dim lIdxCols As DataTable
        Dim lRow As DataRow
        Dim lKeys() As String
        Dim lSb As New StringBuilder()
        lPrevName = ""
        lName = ""
        Try


            Select Case DBSet(lDB).mode
                Case 3
                    Dim lParms(2) As String
                    Dim lBytes(0)() As Byte
                    lParms(1) = lTableid
                    lParms(2) = ""
                    lSb.Append(webQuery(lDB, 30, lParms, lBytes))

                Case 0, 1

                    Dim lConn As New SqlConnection
                    lConn.ConnectionString = DBSet(lDB).connect

                    lConn.Open()

                    lIdxCols = lConn.GetSchema("IndexColumns")

                    ReDim lKeys(20)
                    For Each lRow In lIdxCols.Rows
                        ' Each entry has the form "constraint_NN#column" with a two-digit ordinal,
                        ' so sorting groups entries by constraint and orders columns by position;
                        ' for example PK_t_01#id sorts before PK_t_02#code.
                        If lRow("table_name") = lTableid Then
                            lKeys(p) = lRow("constraint_name") & "_" & Format(lRow("ordinal_position"), "00") & "#" & lRow("column_name")
                            p += 1
                            ' The array grows by ten slots whenever p reaches a multiple of ten,
                            ' so it stays ahead of the next write.
                            If p Mod 10 = 0 Then
                                ReDim Preserve lKeys(p + 10)
                            End If
                        End If
                    Next

                    ' Trimming to p leaves one empty slot at index p. Array.Sort places that null
                    ' entry first, so the real entries end up at indices 1 to p.
                    ReDim Preserve lKeys(p)
                    Array.Sort(lKeys)
                    lConn.Close()
                    lConn = Nothing
                    ' The name is cut at the last "_" before "#", so underscores inside a
                    ' constraint name are kept.
                    For i = 1 To p
                        ' A new "name:" line starts whenever the constraint name (the text before "_"
                        ' and the ordinal) changes. Each column is appended as "+column", as in "name:+col1+col2".
                        lName = Mid(lKeys(i), 1, InStrRev(lKeys(i), "_", InStr(lKeys(i), "#")) - 1)
                        If lName <> lPrevName Then
                            If Len(lPrevName) > 0 Then
                                lSb.AppendLine()
                            End If
                            lSb.Append(lName).Append(":")
                            lPrevName = lName
                        End If
                        lSb.Append("+").Append(Mid(lKeys(i), InStr(lKeys(i), "#") + 1))
                    Next

            End Select
        Catch ex As Exception
            showDBMessage(ex.Message)
        End Try
        Return lSb.ToString
    End Function
    ''' <summary>
    ''' Shorthand for mode 1, which returns the key terms for the row joined by and.
    ''' </summary>
    Public Shared Function getKeyWhere(ByVal lTableid As String, ByVal lDataRow As DataRow) As String
        Return getKeyWhere(1, lTableid, lDataRow)

    End Function

    ''' <summary>
    ''' Copies a table's cached key field names into lFld and returns how many there are; only modes
    ''' 0 and 1 do this. It reads DBKeyHash only, starts no lookup, and returns 0 when the table is
    ''' not cached. lFld is resized to count + 1, which leaves two unused slots after the keys.
    ''' </summary>
    Public Shared Function getKeyFld(ByVal lMode As Integer, ByVal lTableid As String, ByRef lFld() As String) As Integer
        Dim i As Integer
        On Error Resume Next
        lTableid = LCase(lTableid)
        Select Case lMode
            Case 0, 1
                If DBKeyHash.Contains(lTableid) Then
                    Dim lKeyInfo As DBIdxCls = DBKeyHash(lTableid)
                    With lKeyInfo
                        ReDim lFld(.count + 1)
                        For i = 0 To .count - 1
                            lFld(i) = .keyfld(i)
                        Next
                        Return .count
                    End With
                End If
            Case Else
                Return 0
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Builds a condition that identifies lDataRow in its table. Modes 0 and 1 give "col=value"
    ''' terms joined by and; mode 5 gives ",=value" for each key followed by ";". Other modes return
    ''' the text of the two-argument overload for that mode. Null key values are written back into
    ''' the row as 0 or "" before use.
    ''' </summary>
    Public Shared Function getKeyWhere(ByVal lMode As Integer, ByVal lTableid As String, ByVal lDataRow As DataRow) As String
        Dim i, lFound, lCnt As Integer
        Dim lKeyText As String
        Dim lSb As New StringBuilder()
        getKeyWhere = ""
        On Error GoTo L5
        ' This call resolves to the (mode, table) overload and fills the key cache for the table
        ' if needed.
        lKeyText = getKeyWhere(lMode, lTableid)
        Select Case lMode
            Case 0, 1, 5

                lFound = DBKeyHash.Contains(lTableid)
                If Not lFound Then
                    ' A cache miss is retried at most once per 600 tickBase units, with the timing
                    ' shared through DBIdxTick.
                    If DBIdxTick + 600 < Now.Ticks / tickBase Then
                        lKeyText = getKeyWhere(lMode, lTableid)
                        lFound = DBKeyHash.Contains(lTableid)
                        DBIdxTick = Now.Ticks / tickBase
                    End If
                End If

                If lFound Then
                    Dim lKeyInfo As DBIdxCls = DBKeyHash(lTableid)
                    lCnt = 0
                    With lKeyInfo

                        .mark = 1
                        For i = 0 To .count - 1
                            lFound = 1
                            If lDataRow.Table.Columns.Contains(.keyfld(i)) Then


                                If IsDBNull(lDataRow(.keyfld(i))) Then
                                    If getDataType(lDataRow.Table.Columns(.keyfld(i)).DataType) < 10 Then
                                        lDataRow(.keyfld(i)) = 0
                                    Else
                                        lDataRow(.keyfld(i)) = ""
                                    End If
                                End If

                                Select Case lMode
                                    Case 0, 1
                                        lSb.Append(" and ").Append(.keyfld(i))
                                    Case 5
                                        lSb.Append(",")
                                End Select


                                ' attr stores the value type from getDataKeyType the first time a
                                ' key is used. lCnt counts these new values so that the entry is
                                ' removed and added back to DBKeyHash after the loop.
                                If .attr(i) = 0 Then
                                    lCnt += 1
                                    .attr(i) = getDataKeyType(lDataRow(.keyfld(i)))

                                End If

                                ' Types below 10 are written as numbers; other types become N''
                                ' literals with quotes doubled and trailing spaces removed. For
                                ' keys id = 7 and code = a'b, mode 1 returns " id=7 and
                                ' code=N'a''b' " and mode 5 returns ",=7,=N'a''b' ;".
                                If .attr(i) < 10 Then

                                    If lDataRow(.keyfld(i)) = 0 Then
                                        lSb.Append("=0 ")
                                    Else
                                        lSb.Append("=").Append(Format(lDataRow(.keyfld(i)), ""))
                                    End If

                                Else
                                    Dim lStr As String
                                    lStr = RTrim(lDataRow(.keyfld(i)))
                                    lStr = getReplace(lStr, "'", "''")
                                    lSb.Append("=N'").Append(lStr).Append("' ")

                                End If
                            End If
                        Next
                        If lCnt > 0 Then
                            DBKeyHash.Remove(lTableid)
                            DBKeyHash.Add(lKeyInfo, lTableid)
                        End If
                    End With
                    Select Case lMode
                        Case 0, 1

                            getKeyWhere = lSb.ToString
                            If Len(getKeyWhere) > 0 Then
                                getKeyWhere = Mid(getKeyWhere, 5)
                            End If
                        Case 5
                            lSb.Append(";")
                            getKeyWhere = lSb.ToString
                    End Select
                End If

                ' This fallback runs while the text is still empty, which happens for modes 0 and
                ' 1 when no key column is found in the row and for any mode when no key is cached.
                ' It uses at most columns 0 to 15: numbers are written with up to 15 decimals,
                ' types 10–19 and 30–39 become trimmed N'' strings, and other types are skipped.
                If Len(getKeyWhere) = 0 Then
                    With lDataRow.Table
                        For i = 0 To .Columns.Count - 1
                            If i > 15 Then Exit For
                            Select Case getDataKeyType(lDataRow(i))
                                Case 0 To 9
                                    lSb.Append(" and ").Append(.Columns(i).ColumnName)
                                    lSb.Append("=").Append(Format(lDataRow(i), "#0.###############"))
                                Case 10 To 19, 30 To 39
                                    Dim lStr As String = ""
                                    If Not IsDBNull(lDataRow(i)) Then
                                        lStr = Trim(lDataRow(i))
                                        lStr = getReplace(lStr, "'", "''")
                                    End If
                                    lSb.Append(" and ").Append(.Columns(i).ColumnName)
                                    lSb.Append("=N'").Append(lStr).Append("' ")
                            End Select
                        Next
                    End With
                    getKeyWhere = lSb.ToString

                    If Len(getKeyWhere) > 0 Then
                        getKeyWhere = Mid(getKeyWhere, 5)
                    End If
                End If
                Return getKeyWhere
            Case Else
                Return lKeyText
        End Select

        Return ""

' Any runtime error sets lFound to 0 and resumes at the next statement.
L5:
        lFound = 0
        Resume Next
    End Function
End Class
