' Builds SQL WHERE fragments from filter text that users type, and keeps a word-pair statistics
' table, stl29, that is used to widen search words. getDefSqlParseItem reads a filter string one
' character at a time and turns separators, ranges, comparison marks and parenthesised lists into
' or / and / not clauses, with getSqlInList and getDefWord supplying in-lists and like patterns.
' getDefSqlRange and getSqlSpcRange build between-ranges and account-based in-lists. The word
' routines share gAIWordMark and gAIWordKind: getAISearch records each typed word and each
' adjacent pair through setAiSearchCnt and setAIWordCount, then expands every word with related
' words from getAIWord, and both of those load their queries into table slot 91 of tableOpen.
' Option Compare Text makes string equality, InStr and Select Case on strings in this file ignore
' letter case.
Option Compare Text

Partial Public Class comDB

    ''' <summary>
    ''' getAIWord and getAISearch consult stl29 only when this is above zero; otherwise getAISearch
    ''' returns its input unchanged and getAIWord returns 0.
    ''' </summary>
    Public Shared gAIWordMark As Integer
    ''' <summary>
    ''' Kind value stored with word pairs in stl29 and matched by getAIWord; single-word search
    ''' counts use kind 90 instead.
    ''' </summary>
    Public Shared gAIWordKind As Integer

    ''' <summary>
    ''' Returns " lPre (condition) " for field lFld, or "" when no clause was produced. Types 0 and
    ''' 1 write numbers unquoted; other types write N'...' literals. Terms are split by ",", "!",
    ''' "&amp;" or "*". Each separator writes the term before it and picks the connective for the
    ''' term after: "," gives or, "&amp;" gives and, "!" gives and not, and "*" gives or with a
    ''' contains match. A term may start with =, &lt; or &gt;, may be a range "a-b", or may be a
    ''' parenthesised list.
    ''' </summary>
    Public Shared Function getDefSqlParseItem(ByVal lType As Integer, ByVal lPre As String, ByVal lFld As String, ByVal lText As String) As String
        getDefSqlParseItem = ""
        Dim i, lJoin, lOper As Integer
        Dim lWhStr As String
        Dim lStr, lOpenMark, lCloseMark As String
        lWhStr = ""
        lOpenMark = ""
        lCloseMark = ""
        Dim lEndPos, lOpenCnt As Integer
        Dim lTerm, lPrevTerm As String
        lTerm = ""
        lPrevTerm = ""
        Dim lRange As Integer = 0

        Select Case lType
            Case 0, 1
                ' A % or [ in a numeric filter switches to text handling on the field cast to its
                ' digits, so a pattern such as "12%" can be matched with like.
                If InStr(lText, "%") > 0 Or InStr(lText, "[") > 0 Then
                    lFld = "convert(varchar(20),convert(bigint," & lFld & ")) "
                    lType = 2
                ElseIf InStr(lText, "-") > 0 And InStr(lText, ",") = 0 Then
                    Dim lNum1, lNum2 As Double
                    lNum1 = common.getDouble(Mid(lText, 1, InStr(lText, "-") - 1))
                    lNum2 = common.getDouble(Mid(lText, InStr(lText, "-") + 1))
                    ' Example: "100-0" reads as 100 and 0, so the text becomes "100" and is
                    ' filtered as a single value rather than a range.
                    If lNum1 > 0 And lNum2 = 0 Then lText = Mid(lText, 1, InStr(lText, "-") - 1)
                End If
        End Select

        ' The trailing comma makes the last term pass through the separator branch. Blank text
        ' stays empty, the loop does nothing, and the function returns "".
        If Len(Trim(lText)) > 0 Then lText = Trim(lText) & ","
        lText = Trim(lText)
        lJoin = 0
        lOper = 0
        lOpenCnt = 0
        Dim lChar As String

        For i = 1 To Len(lText)

            lChar = Mid(lText, i, 1)
            Select Case lChar
                ' The text read so far becomes the first range bound, and lRange makes the next
                ' separator write "between". A pending =, < or > is dropped.
                Case "-"
                    lPrevTerm = lTerm
                    lTerm = ""
                    lRange = 1
                    lOper = 0
                Case "="
                    lOper = 1
                Case "<"
                    lOper = 2
                Case ">"
                    lOper = 3
                ' Spaces are discarded, so "1 - 5" is read the same as "1-5".
                Case " "
                Case "("
                    lOper = 0
                    lOpenMark = "("
                    ' InStr from i finds the first ")" after this "(", so nested brackets are not
                    ' matched.
                    lEndPos = InStr(i, lText, ")")
                    If lEndPos > 0 Then
                        lStr = Mid(lText, i + 1, lEndPos - i - 1)

                        ' Lists containing '-' or '&' are not turned into an in-list. They are
                        ' parsed character by character, with "(" carried in lOpenMark and ")" added
                        ' after the term.
                        If InStr(lStr, "-") = 0 And InStr(lStr, "&") = 0 Then

                            ' Example: "(1,2,3)" with type 0 gives "fld in (1,2,3)" with or, or
                            ' inside the connective chosen by the previous separator.
                            Dim lList As String = getSqlInList(lType, lStr)
                            Select Case lJoin
                                Case 0
                                    lWhStr = lWhStr & " or " & lFld & " in (" & lList & ") "
                                ' As at a separator, ") " closes an earlier term only when there
                                ' is one.
                                Case 1
                                    If Len(lWhStr) > 0 Then lWhStr = lWhStr & ") " : lOpenCnt = lOpenCnt + 1
                                    lWhStr = lWhStr & "and not ( " & lFld & " in (" & lList & ") "
                                Case 2
                                    If Len(lWhStr) > 0 Then lWhStr = lWhStr & ") " : lOpenCnt = lOpenCnt + 1
                                    lWhStr = lWhStr & "and (" & lFld & " in (" & lList & ") "
                                Case 4
                                    lOpenCnt = lOpenCnt + 1
                                    lWhStr = lWhStr & ") and " & lFld & getDefWord(10, lStr)
                                Case 5
                                    If Len(lWhStr) > 0 Then lWhStr = lWhStr & ") " : lOpenCnt = lOpenCnt + 1
                                    lWhStr = lWhStr & "or (" & lFld & getDefWord(10, lStr)
                            End Select
                            If lJoin > 0 Then lWhStr = lWhStr & ") "
                            lWhStr = lWhStr + lCloseMark
                            lOpenMark = ""
                            lCloseMark = ""
                            lPrevTerm = ""
                            lTerm = ""
                            lJoin = 0
                            lRange = 0
                            ' Together with the loop's own increment, scanning resumes two
                            ' characters past ")". A separator right after the list is therefore
                            ' consumed, and the next term joins with or because lJoin was reset to
                            ' 0.
                            i = lEndPos + 1

                        End If

                    End If

                ' A ")" outside the in-list case is held and appended after the current term's
                ' clause.
                Case ")"
                    lCloseMark = ")"
                    lOper = 0

                ' The separator closes the current term using the joiner chosen by the previous
                ' separator, then it sets lJoin for the next term.
                Case ",", "!", "&", "*"
                    ' lStr keeps the clause text from before this term, so "!" and "*" can discard
                    ' what was written when the term was empty.
                    lStr = lWhStr
                    Select Case lJoin
                        Case 0
                            lWhStr = lWhStr & " or " & lOpenMark & lFld
                        Case 1

                            If Len(lWhStr) > 0 Then
                                lWhStr = lWhStr + ") "
                                lOpenCnt = lOpenCnt + 1
                            End If
                            lWhStr = lWhStr & "and not (" & lOpenMark & lFld

                        Case 2

                            If Len(lWhStr) > 0 Then
                                lWhStr = lWhStr + ") "
                                lOpenCnt = lOpenCnt + 1
                            End If
                            lWhStr = lWhStr & "and  (" & lOpenMark & lFld

                        Case 3

                            If Len(lWhStr) > 0 Then
                                lWhStr = lWhStr + ") "
                                lOpenCnt = lOpenCnt + 1
                            End If
                            lWhStr = lWhStr & "and  (" & lOpenMark & lFld
                        Case 4

                            If Len(lWhStr) > 0 Then
                                lWhStr = lWhStr + ") "
                                lOpenCnt = lOpenCnt + 1
                            End If
                            lWhStr = lWhStr & " and  (" & lOpenMark & lFld
                        Case 5

                            If Len(lWhStr) > 0 Then
                                lWhStr = lWhStr + ") "
                                lOpenCnt = lOpenCnt + 1
                            End If
                            lWhStr = lWhStr & "  or  (" & lOpenMark & lFld
                    End Select

                    ' Doubling quotes keeps the term inside its N'...' literal.
                    lTerm = Replace(lTerm, "'", "''")
                    lPrevTerm = Replace(lPrevTerm, "'", "''")
                    ' Numeric types always compare by value. Text types containing % fall to the
                    ' like branch.
                    If InStr(lTerm, "%") = 0 Or lType <= 1 Then
                        Select Case lOper
                            Case 1
                                lWhStr = lWhStr & "=N'" & lTerm & "'"
                            Case 2
                                lWhStr = lWhStr & "<N'" & lTerm & "'"
                            Case 3
                                lWhStr = lWhStr & ">N'" & lTerm & "'"
                            Case Else
                                If lRange > 0 Then
                                    lWhStr = lWhStr + " between "
                                    ' The first bound was moved to lPrevTerm at '-', so swapping
                                    ' puts the bounds back in typed order for "between".
                                    Dim lSwap As String = lPrevTerm
                                    lPrevTerm = lTerm
                                    lTerm = lSwap
                                ElseIf lJoin <> 4 And lJoin <> 5 Then
                                    lWhStr = lWhStr + "="
                                End If

                                Select Case lType
                                    Case 0, 1
                                        ' Val reads the leading number and gives 0 for unreadable
                                        ' text. Format with an empty format writes the general
                                        ' form, so "007" becomes 7.
                                        If Val(lTerm) = 0 Then
                                            lWhStr = lWhStr & "0"
                                        Else
                                            lWhStr = lWhStr & Format(Val(lTerm), "")
                                        End If
                                    Case Else
                                        If lJoin = 4 Or lJoin = 5 Then
                                            lWhStr = lWhStr & getDefWord(10, lTerm)
                                        Else
                                            lWhStr = lWhStr & "N'" & lTerm & "'"
                                        End If
                                End Select

                                If lRange > 0 Then

                                    lWhStr = lWhStr + " and "
                                    Select Case lType
                                        Case 0, 1
                                            If Val(lPrevTerm) = 0 Then
                                                lWhStr = lWhStr & "0"
                                            Else
                                                lWhStr = lWhStr & Format(Val(lPrevTerm), "")
                                            End If
                                        Case Else
                                            lWhStr = lWhStr & "N'" & lPrevTerm & "'"
                                    End Select
                                    lRange = 0
                                End If

                        End Select
                    Else
                        lWhStr = lWhStr & " like N'" & lTerm & "'"
                    End If

                    ' Every connective other than plain or opened a "(" in its prefix, which is
                    ' closed here.
                    If lJoin > 0 Then lWhStr = lWhStr + ") "
                    lWhStr = lWhStr + lCloseMark
                    lOper = 0
                    Select Case lChar
                        Case "!"

                            ' With "!" used as a prefix, the term before it is empty, so the
                            ' clause just written is dropped by restoring lStr and the following
                            ' term gets "and not". Example: "1,!5" yields " or fld=1) and not
                            ' (fld=5) ".
                            If lRange = 0 Then lWhStr = lStr
                            lJoin = 1
                        Case "*"

                            ' A "*" with nothing typed before it likewise discards that empty
                            ' clause; the next term then uses or with a contains pattern.
                            If Len(lTerm) = 0 Then lWhStr = lStr
                            lJoin = 5
                        Case "&"
                            lJoin = 2
                        Case Else
                            lJoin = 0
                    End Select
                    lOpenMark = ""
                    lCloseMark = ""
                    lPrevTerm = ""
                    lTerm = ""
                Case Else
                    lTerm = lTerm & Mid(lText, i, 1)
            End Select
        Next i

        If Len(lWhStr) > 0 Then
            ' After trimming, Mid from position 4 removes the first clause's connective, which is
            ' either "or " or "and" and is three characters long.
            lWhStr = Mid(Trim(lWhStr), 4)
            ' lOpenCnt counts the ") " inserted before connectives, so the same number of "(" is
            ' prepended to keep the parentheses balanced.
            If lOpenCnt > 0 Then
                ' lOpenCnt counts the ") " added before connectives. Continuing the "1,!5"
                ' example, one is counted, so the result is "(fld=1) and not (fld=5)".
                For i = 1 To lOpenCnt
                    lWhStr = "(" + lWhStr
                Next i
            End If
            ' The whole condition is wrapped in one more pair of brackets, so lPre applies to all
            ' of it.
            getDefSqlParseItem = " " & lPre & " (" & lWhStr & ") "
        Else
            getDefSqlParseItem = ""
        End If

    End Function

    ''' <summary>
    ''' Formats a comma list as the body of an SQL in-list. Numeric types give numbers and other
    ''' types give N'...' literals; for example "a,'b'" becomes N'a',N'b'.
    ''' </summary>
    Private Shared Function getSqlInList(ByVal lType As Integer, ByVal lList As String) As String
        Dim lItems As String() = lList.Split(","c)
        Dim k As Integer
        For k = 0 To lItems.Length - 1
            Dim lItem As String = Trim(lItems(k))
            Select Case lType
                Case 0, 1
                    ' An unreadable or empty item becomes 0 for numeric types.
                    If Val(lItem) = 0 Then
                        lItems(k) = "0"
                    Else
                        lItems(k) = Format(Val(lItem), "")
                    End If
                Case Else
                    ' One pair of surrounding single quotes is removed before escaping, so "'a'"
                    ' and "a" give the same literal.
                    If Len(lItem) >= 2 AndAlso lItem.StartsWith("'") AndAlso lItem.EndsWith("'") Then
                        lItem = Mid(lItem, 2, Len(lItem) - 2)
                    End If
                    lItems(k) = "N'" & Replace(lItem, "'", "''") & "'"
            End Select
        Next
        Return String.Join(",", lItems)
    End Function

    ''' <summary>
    ''' Counts a word pair only when both trimmed words have at least two characters and differ,
    ''' ignoring case under Option Compare Text.
    ''' </summary>
    Public Shared Sub setAIWordCount(lWord1 As String, lWord2 As String)

        lWord1 = Trim(lWord1)
        lWord2 = Trim(lWord2)

        If Len(lWord1) > 1 And Len(lWord2) > 1 And lWord1 <> lWord2 Then
            setAiSearchCnt(gAIWordKind, lWord1, lWord2)
        End If

    End Sub

    ''' <summary>
    ''' Adds one to the count of the (kind, word1, word2) row in stl29, or inserts that row with
    ''' count 1. Numeric words are skipped. IsNumeric("") is False, so an empty word2 is still
    ''' recorded.
    ''' </summary>
    Public Shared Sub setAiSearchCnt(lkind As Integer, lWord1 As String, lWord2 As String)

        If IsNumeric(lWord1) = True Or IsNumeric(lWord2) = True Then Exit Sub

        lWord1 = Replace(lWord1, "'", "''")
        lWord2 = Replace(lWord2, "'", "''")

        Dim SQL As String = "select kinds from stl29  where kinds=" & Format(lkind, "0") & " and word1=N'" & lWord1 & "'  and word2=N'" & lWord2 & "'"
        ' A nonzero result from tableOpen is taken to mean the row exists.
        If tableOpen(1, 91, SQL, "stl29") <> 0 Then
            SQL = "update stl29 set cnt=cnt+1 where kinds=" & Format(lkind, "0") & " and word1=N'" & lWord1 & "'  and word2=N'" & lWord2 & "'"
            executeSqlBatch(SQL)
        Else
            SQL = "insert stl29 (kinds,word1,word2,cnt) values (" & Format(lkind, "0") & ",N'" & lWord1 & "',N'" & lWord2 & "',1) "
            executeSql(SQL)
        End If

    End Sub

    ''' <summary>
    ''' Uses a threshold of 100 hits.
    ''' </summary>
    Public Shared Function getAIWord(lWord1 As String, ByRef lRtn As String()) As Integer

        Return getAIWord(lWord1, lRtn, 100)

    End Function

    ''' <summary>
    ''' Returns the number of related words found. lRtn(0) always holds the word as passed, and up
    ''' to 10 partners follow from index 1. lRtn always has at least two slots.
    ''' </summary>
    Public Shared Function getAIWord(lWord1 As String, ByRef lRtn As String(), lHitCnt As Integer) As Integer

        ReDim lRtn(1)
        lRtn(0) = lWord1

        If Len(lWord1) > 0 And gAIWordMark > 0 Then

            If lHitCnt = 0 Then lHitCnt = 100
            ' Quote, semicolon, space and % are removed before the word is placed in the literal,
            ' so the like has no % wildcard.
            lWord1 = common.getReplace(lWord1, "'", "")
            lWord1 = common.getReplace(lWord1, ";", "")
            lWord1 = common.getReplace(lWord1, " ", "")
            lWord1 = common.getReplace(lWord1, "%", "")

            ' A numeric word returns 0 with lRtn still holding only the original word.
            If IsNumeric(lWord1) = True Then Return 0
            Dim mCount As Integer = 0
            Dim SQL As String

            ' The union finds partners on either side of a pair. kind2 is 1 when the word matched
            ' word1 and 2 when it matched word2. Ordering by cnt descending puts the most frequent
            ' pairs first, and ties prefer kind2 1.
            SQL = "select word2, cnt,1 kind2 from stl29 with(nolock) where kinds=" & Format(gAIWordKind, "0") & " and word1 like N'" & lWord1 _
                & "' and cnt>=" & Format(lHitCnt, "0")
            SQL = SQL & " union select word1,cnt,2 kind2  from stl29 with(nolock) where kinds=" & Format(gAIWordKind, "0") & " and word2 like N'" & lWord1 _
                & "' and cnt>=" & Format(lHitCnt, "0")
            SQL = SQL & " order by cnt desc,kind2 "

            If tableOpen(1, 91, SQL, "") <> 0 Then
                Dim mTable = tableGetSource(91)
                ' Preserve keeps lRtn(0). The array grows to Rows.Count + 2 slots, so slots past
                ' mCount stay Nothing.
                ReDim Preserve lRtn(mTable.Rows.Count + 1)
                For Each mRow As DataRow In mTable.Rows
                    mCount = mCount + 1
                    lRtn(mCount) = Trim(mRow(0))
                    If mCount >= 10 Then Exit For
                Next
            End If

            Return mCount

        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Uses a threshold of 5 hits.
    ''' </summary>
    Public Shared Function getAISearch(lWord1 As String) As String

        Return getAISearch(lWord1, 5)

    End Function

    ''' <summary>
    ''' Returns the comma-separated expanded word list. Each typed word is counted and each adjacent
    ''' pair is recorded before the expansion.
    ''' </summary>
    Public Shared Function getAISearch(lWord1 As String, lHitCnt As Integer) As String

        If gAIWordMark > 0 Then
            Dim wdText As String()
            wdText = lWord1.Split(","c)
            Dim i, u As Integer
            Dim lStr As String
            Dim lSearch As String = ""
            Dim lWord As String() = Nothing

            For i = 0 To wdText.Length - 1

                wdText(i) = Trim(wdText(i))
                If Len(wdText(i)) > 0 Then
                    '設置查詢記數
                    setAiSearchCnt(90, wdText(i), "")

                    ' Mono has no Chinese conversion; the typed word is then kept, as when the
                    ' conversion gives '?'.
                    Try
                        lStr = StrConv(wdText(i), VbStrConv.TraditionalChinese, 1033)
                    Catch ex As PlatformNotSupportedException
                        lStr = wdText(i)
                    End Try
                    If InStr(lStr, "?") = 0 Then wdText(i) = lStr
                    ' The pair uses the previous word after its own conversion, and blank previous
                    ' entries are skipped.
                    If i > 0 Then
                        If Len(wdText(i - 1)) > 0 Then
                            '設置組合記數
                            setAIWordCount(wdText(i - 1), wdText(i))
                        End If
                    End If

                    ' lWord(0) is the word itself, so it is output along with its partners. A word
                    ' is skipped when ","&word already appears in lSearch, and the Len check
                    ' passes over the empty slots.
                    If getAIWord(wdText(i), lWord, lHitCnt) > 0 Then
                        For u = 0 To lWord.Length - 1
                            If Len(lWord(u)) > 0 Then
                                If InStr(lSearch, "," & lWord(u)) = 0 Then
                                    lSearch = lSearch & "," & lWord(u)
                                End If
                            End If
                        Next
                    Else
                        ' When no partners are found, the word is added as converted.
                        lSearch = lSearch & "," & wdText(i)
                    End If
                End If

            Next

            ' Mid from 2 drops the leading comma; if no words were given, the result is "".
            Return Mid(lSearch, 2)

        Else
            Return lWord1
        End If

    End Function



    ''' <summary>
    ''' Returns a condition on lFldid built from lVal and prefixed by lPre, or "" when lVal is
    ''' blank.
    ''' </summary>
    Public Shared Function getSqlSpcRange(lType As Integer, lPre As String, lFldid As String, lVal As String, lSqlTable As String, lId2 As String) As String
        Dim lStr As String
        Dim lStr2 As String = ""
        Dim lStr1 As String = ""
        Dim lSpi As String
        If Len(Trim(lVal)) = 0 Then
            Return ""
        End If


        ' When lVal does not read as a number, it is matched against lId2 in lSqlTable, and the
        ' ids found in the first column become an in-list.
        If common.getValue(lVal) = 0 Then
            '帐户
            lStr = lSqlTable
            ' "where 1=1" is added so that the " and ..." from getDefWordSql can always be
            ' appended.
            If InStr(1, lSqlTable, " where ", vbTextCompare) = 0 Then lStr = lStr & " where 1=1 "
            lStr = lStr + getDefWordSql(" and ", lId2, lVal)
            tableOpen(1, 15, lStr, lSqlTable)
            Dim lSource As DataTable
            lSource = tableGetSource(15)
            For Each mRow As DataRow In lSource.Rows
                lStr1 = lStr1 & "," & Format(mRow(0), "0")
            Next
            If Len(lStr1) > 0 Then
                lStr2 = lPre & " " & lFldid & " in (" & Mid(lStr1, 2) & ") "
            Else
                ' When no rows match, the condition falls back to lFldid < 0.
                lStr2 = lPre & " " & lFldid & " < 0 "
            End If
        Else

            lStr2 = ""

            lSpi = Trim(lVal)
            ' A range whose second part reads as zero keeps only its first part; for example,
            ' "5-0" becomes "5".
            If InStr(lSpi, "-") > 0 AndAlso InStr(lSpi, ",") = 0 AndAlso common.getValue(Mid(lSpi, InStr(lVal, "-") + 1)) = 0 Then
                lSpi = Mid(lVal, 1, InStr(lSpi, "-") - 1)
            End If
            lStr2 = lStr2 + getDefSqlParse(lType, lPre, lFldid, lSpi)

        End If

        Return lStr2

    End Function

    ''' <summary>
    ''' Returns a between clause covering every code that shares the leading part of lRptId, padded
    ''' with zeros for the low bound and nines for the high bound.
    ''' </summary>
    Public Shared Function getDefSqlRange(lType As Integer, lRptId As String, lLen As Integer) As String
        Dim lStr As String

        Select Case lType
            Case 11
                ' For type 11 with lLen shorter than the code, the last lLen characters vary.
                ' Example: "1234" with lLen 2 gives " between 1200 And 1299 ".
                If lLen < Len(lRptId) Then
                    lStr = lRptId
                    Return " between " + Mid(lStr, 1, Len(lRptId) - lLen) + Mid("000000000000", 1, lLen) + " And " + Mid(lStr, 1, Len(lRptId) - lLen) + Mid("999999999999", 1, lLen) + " "
                End If
        End Select

        ' lLen stays 0 past this point only when lRptId is empty.
        If lLen = 0 Then lLen = Len(lRptId)

        ' The value is padded with leading zeros to lLen digits; for example, "120" with lLen 4
        ' becomes "0120".
        lStr = Format(Val(lRptId), Mid("000000000000", 1, lLen))
        Dim lLen2, i, r As Integer
        lLen2 = Len(lStr)
        If lLen = 0 Then
            lLen = lLen2
        End If

        '方向不一样
        r = lLen2

        ' r ends as the length of lStr without its trailing zeros and spaces, so "1200" gives 2
        ' and "0000" gives 0.
        For i = lLen2 To 1 Step -1
            If Mid(lStr, i, 1) <> "0" And Mid(lStr, i, 1) <> " " Then
                Exit For
            End If
            r = i - 1
        Next

        Select Case lType
            Case 1, 11
                ' Example: "1200" gives " between 1200 And 1299 ", unquoted.
                Return " between " + Mid(lStr, 1, r) + Mid("000000000000", 1, lLen - r) + " And " + Mid(lStr, 1, r) + Mid("999999999999", 1, lLen - r) + " "
            Case 21
                Dim lVal As Long = CLng(Val(lRptId))
                If lVal > 0 Then
                    ' Only whole hundreds become a hundred-wide range: 1200 gives between 1200 And
                    ' 1299, 1230 gives =1230, and zero or below gives >=0.
                    If r >= 1 And lVal Mod 100 = 0 Then
                        Return " between " + Format(Int(lVal / 100) * 100, "0") + " And " + Format(Int(lVal / 100) * 100 + 99, "0")
                    Else
                        Return " =" + Format(lVal, "0")
                    End If
                Else
                    Return " >=0 "
                End If
        End Select

        ' Other types quote the bounds; for example, "0120" gives between '0120' and '0129'.
        Return " between '" + Mid(lStr, 1, r) + Mid("000000000000", 1, lLen - r) + "' and '" + Mid(lStr, 1, r) + Mid("999999999999", 1, lLen - r) + "' "


    End Function

    ''' <summary>
    ''' Prefixes the field name only when there is a word to match; an empty word gives "".
    ''' </summary>
    Public Shared Function getDefWord(lMode As Integer, lFldId As String, lStr As String) As String

        If Len(lStr) = 0 Then
            Return ""
        Else
            Return lFldId & getDefWord(lMode, lStr)
        End If

    End Function

    ''' <summary>
    ''' Quotes, double quotes and semicolons are removed first. Modes up to 1 and 10 to 12 match
    ''' anywhere in the value, and modes 4 to 9 match the start. Only modes up to 1 trim the word.
    ''' When DBSet(1).mode is 2, and always for modes 2 and 3, the pattern uses * without the N
    ''' prefix. Any other mode returns "".
    ''' </summary>
    Public Shared Function getDefWord(lMode As Integer, lStr As String) As String

        getDefWord = ""
        lStr = Replace(lStr, "'", "")
        lStr = Replace(lStr, """", "")
        lStr = Replace(lStr, ";", "")
        Select Case lMode
            Case Is <= 1
                If DBSet(1).mode = 2 Then
                    getDefWord = " like '*" + Trim(lStr) + "*'"
                Else
                    getDefWord = " like N'%" + Trim(lStr) + "%'"
                End If
            Case 2, 3
                getDefWord = " like '*" + Trim(lStr) + "*'"
            Case 4 To 9
                If DBSet(1).mode = 2 Then
                    getDefWord = " like '" + lStr + "*'"
                Else
                    getDefWord = " like N'" + lStr + "%'"
                End If
            Case 10 To 12
                If DBSet(1).mode = 2 Then
                    getDefWord = " like '*" + lStr + "*'"
                Else
                    getDefWord = " like N'%" + lStr + "%'"
                End If
        End Select

    End Function

    ''' <summary>
    ''' Passes mode 0 to getDefWordSqlAI and returns its result.
    ''' </summary>
    Public Shared Function getDefWordSql(lPre As String, lFld As String, lText As String) As String


        getDefWordSql = getDefWordSqlAI(0, lPre, lFld, lText)

    End Function

End Class
