Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class comDB

    ''' <summary>
    ''' Turns free search text into a LIKE condition on lFld. The text is split into words joined by
    ''' and, or or and not, and each word becomes a contains pattern. Alternative words from
    ''' getAIWord are ORed in, and when lKind &gt; 0 characters may be widened into sets taken from
    ''' stl29.
    ''' </summary>
    Public Shared Function getDefWordSqlAI(ByVal lKind As Integer, ByVal lPre As String, ByVal lFld As String, ByVal lText As String) As String
        Dim i As Integer, j As Integer
        Dim n As Integer, m As Integer
        Dim lRetS As String = ""
        Dim keyAlt() As String, keyAltCnt As Integer
        Dim keyAll As String
        ' The field name is held aside and "#####" is used while building, then swapped back at
        ' the end, so text replacements on the built condition never touch the real field name.
        Dim lFld0 As String = lFld
        lFld = "#####"
        m = Len(lText)
        ' m is at least 1, so the arrays below have a valid size even for empty text.
        If m < 1 Then m = 1
        Dim keyW1(100, m) As String
        Dim keyEq(100) As String
        Dim keyW(100) As String
        Dim keyActive As New Collection

        lRetS = ""
        n = 0
        j = 0
        ' A doubled star becomes "$$" so the scanner does not read it as two wildcards. "$$" is
        ' turned back into "**" once the condition is built.
        lText = Replace(lText, "**", "$$", 1, -1, CompareMethod.Text) '確定有*時才取代
        lText = Replace(lText, "'", "", 1, -1, CompareMethod.Text) '避免sql注入
        lText = Replace(lText, """", "", 1, -1, CompareMethod.Text) '避免sql注入
        lText = Replace(lText, ";", "", 1, -1, CompareMethod.Text) '避免sql注入
        lText = Replace(lText, "--", "", 1, -1, CompareMethod.Text) '避免sql注入
        lText = Replace(lText, "(", "", 1, -1, CompareMethod.Text) '避免sql注入
        lText = Replace(lText, ")", "", 1, -1, CompareMethod.Text) '避免sql注入
        n = 0
        ' keyW(n) collects word n; index 0 only gathers wildcards typed before any word. keyEq(n)
        ' records the operator after word n: 1 for and, 2 for or, 3 for not. j counts characters
        ' of the current word, and j = 0 means the next plain character starts a new word.
        For i = 1 To m
            Select Case Mid(lText, i, 1)
                ' Wildcards join the current word in the form the first connection uses: "*" when
                ' DBSet(1) is mode 2, "%" otherwise.
                Case "%", "*"
                    If DBSet(1).mode = 2 Then
                        keyW(n) &= "*"
                    Else
                        keyW(n) &= "%"
                    End If
                ' + and & mean and, while comma and hyphen mean or; each one also ends the current
                ' word.
                Case "+", "&"
                    keyEq(n) = 1
                    j = 0
                Case ",", "-"
                    keyEq(n) = 2
                    j = 0
                Case "A" To "Z", "a" To "z"
                    ' AND, OR and NOT count as operators only when followed by a space, in any
                    ' letter case, so "ANDROID" stays a word. i skips the rest of the operator
                    ' word. AND and OR record an operator only when the current word is not blank.
                    If UCase(Mid(lText, i, 4)) = "AND " Then
                        j = 0
                        If n > 0 Then
                            If Len(Trim(keyW(n))) > 0 Then keyEq(n) = 1
                        End If
                        i = i + 3
                    ElseIf UCase(Mid(lText, i, 3)) = "OR " Then
                        j = 0
                        If n > 0 Then
                            If Len(Trim(keyW(n))) > 0 Then keyEq(n) = 2
                        End If
                        i = i + 2
                    ElseIf UCase(Mid(lText, i, 4)) = "NOT " Then
                        j = 0
                        keyEq(n) = 3
                        i = i + 3
                    Else
                        If j = 0 Then
                            n = n + 1
                        End If
                        j = j + 1
                        keyW(n) &= Mid(lText, i, 1)
                    End If
                ' Any other character, including digits and spaces, is added to the current word.
                ' Spaces do not split words, so "red car" is one pattern. Parsing stops once n
                ' reaches 100.
                Case Else
                    If j = 0 Then
                        n = n + 1
                    End If
                    If n >= 100 Then Exit For
                    j = j + 1
                    keyW1(n, j) = Mid(lText, i, 1)
                    keyW(n) &= Mid(lText, i, 1)
                    ' A "[" copies everything through the next "]" into the word unchanged, so a
                    ' set such as [ab] reaches the LIKE pattern whole. Without a closing bracket,
                    ' the rest of the text is taken.
                    If Mid(lText, i, 1) = "[" Then
                        For ix1 = i + 1 To m
                            i = ix1
                            j = j + 1
                            keyW1(n, j) = Mid(lText, ix1, 1)
                            keyW(n) &= Mid(lText, ix1, 1)
                            If Mid(lText, ix1, 1) = "]" Then Exit For
                        Next
                    End If
            End Select
        Next

        ' Each non-blank word becomes ( ##### like N'%word%') , or '*word*' when DBSet(1) is mode
        ' 0. It is joined to the previous word by the operator stored after that word.
        For i = 1 To n
            If Len(Trim(keyW(i))) > 0 Then
                If i > 1 Then
                    Select Case keyEq(i - 1)
                        Case 0, 1
                            lRetS &= " and "
                        Case 2
                            lRetS &= " or "
                            ' When lKind > 0, each pair of words joined by or is passed to
                            ' setAIWordCount.
                            If lKind > 0 Then
                                If i > 1 Then
                                    setAIWordCount(keyW(i - 1), keyW(i))
                                End If
                            End If
                        Case 3
                            lRetS &= " and not "
                    End Select
                End If
                If lKind > 0 Then keyAll &= keyW(i)

                ' getAIWord fills keyAlt, read here from index 1, and returns how many
                ' alternatives it found. Each alternative is ORed into the same bracket, and
                ' keyActive keeps any alternative from appearing twice in the whole condition. For
                ' example, "car" with alternative "auto" gives ( ##### like N'%car%' or ##### like
                ' N'%auto%') .
                keyAltCnt = getAIWord(keyW(i), keyAlt)
                If keyAltCnt = 0 Then
                    lRetS &= " ( " & lFld & " like "
                    If DBSet(1).mode = 0 Then
                        lRetS &= "'*" & Trim(keyW(i)) & "*'"
                    Else
                        lRetS &= "N'%" & Trim(keyW(i)) & "%'"
                    End If
                    lRetS &= ") "
                Else
                    lRetS &= " ( "
                    lRetS &= lFld & " like "
                    If DBSet(1).mode = 0 Then
                        lRetS &= "'*" & Trim(keyW(i)) & "*'"
                    Else
                        lRetS &= "N'%" & Trim(keyW(i)) & "%'"
                    End If
                    For j = 1 To keyAltCnt
                        If Not keyActive.Contains(keyAlt(j)) Then
                            lRetS &= " or " & lFld & " like "
                            If DBSet(1).mode = 0 Then
                                lRetS &= "'*" & Trim(keyAlt(j)) & "*'"
                            Else
                                lRetS &= "N'%" & Trim(keyAlt(j)) & "%'"
                            End If
                            keyActive.Add(keyAlt(j), keyAlt(j))
                        End If
                    Next
                    lRetS &= ") "
                End If
            End If
        Next
        lRetS = Replace(lRetS, "$$", "**", 1, -1, CompareMethod.Text)
        ' keyChars and keyT list each distinct character of all the words once, in order of first
        ' appearance. So InStr(keyChars, c) - 1 is the index of c in both keyT and keyT1.
        If lKind > 0 AndAlso Len(keyAll) > 0 Then
            Dim keyChars As String = ""
            Dim keyT() As String = New String(Len(keyAll) + 1) {}
            Dim keyT1() As String = New String(Len(keyAll) + 1) {}
            Dim keyTc As Integer = 0

            For i = 1 To Len(keyAll)
                If InStr(keyChars, Mid(keyAll, i, 1), CompareMethod.Text) = 0 Then
                    keyChars += Mid(keyAll, i, 1)
                    keyT(keyTc) = Mid(keyAll, i, 1)
                    keyTc += 1
                End If
            Next


            ' This needs at least two distinct characters. Rows of stl29 with kinds = 5 whose
            ' word1 contains any of the characters are opened through tableOpen with 69 and read
            ' back from tableGetSource(69). For each character, keyT1 collects the trimmed word1
            ' of every row containing it.
            If keyTc > 1 AndAlso tableOpen(1, 69, "select * from stl29 where kinds=5 and word1 like N'%[" & keyAll & "]%'", "stl29") Then
                For Each rowk As DataRow In tableGetSource(69).Rows
                    For ix1 = 0 To keyTc - 1
                        If InStr(1, rowk("word1"), keyT(ix1), CompareMethod.Text) > 0 Then
                            keyT1(ix1) &= Trim(rowk("word1"))
                        End If
                    Next

                Next
                ' Only the quoted patterns change, each character once, so keywords and the sets
                ' already put in stay as they are.
                Dim lPart() As String = Split(lRetS, "'")
                ' Splitting on quotes puts the quoted patterns at odd indexes: "( ##### like
                ' N'%ab%') " splits into "( ##### like N", "%ab%" and ") ". A character whose
                ' collected text is longer than one character is replaced by that text in
                ' brackets. For example, if keyT1 for "a" is "ae", "%ab%" becomes "%[ae]b%".
                For j = 1 To UBound(lPart) Step 2
                    Dim lPat As String = ""
                    For ix1 = 1 To Len(lPart(j))
                        i = InStr(keyChars, Mid(lPart(j), ix1, 1), CompareMethod.Text) - 1
                        If i >= 0 AndAlso Len(keyT1(i)) > 1 Then
                            lPat &= "[" & keyT1(i) & "]"
                        Else
                            lPat &= Mid(lPart(j), ix1, 1)
                        End If
                    Next
                    lPart(j) = lPat
                Next
                lRetS = Join(lPart, "'")
            End If

        End If
        ' The lPre prefix and outer brackets are added only when a condition was built, so empty
        ' input returns an empty string.
        If Len(lRetS) > 0 Then
            lRetS = lPre & "(" & lRetS & ") "
        End If
        lRetS = common.getReplace(lRetS, lFld, lFld0)
        Return lRetS
    End Function
    ''' <summary>
    ''' Builds a range condition on the column named in lPre from From and To inputs. lType picks
    ''' numeric (0, 1, 10, 11), text (2, 12, 22) or word search (3), and types of 10 and up pass
    ''' single values to getDefSqlParse. The result is padded with spaces and ends with lPos, or is
    ''' empty.
    ''' </summary>
    Public Shared Function getSqlRange(ByVal lType As Integer, ByVal lPre As String, lFrom As String, lTo As String, lPos As String) As String
        Dim lRetS As String = ""
        Dim lFromV As String
        Dim lToV As String
        Dim lPre1 As String = ""
        Dim lPre2 As String = ""
        Dim lPre3 As String = ""
        ' When both inputs are blank, no condition is built at all.
        If Len(Trim(lFrom)) = 0 AndAlso Len(Trim(lTo)) = 0 Then
            lRetS = ""
            Return lRetS
        End If
        lFromV = lFrom
        lToV = lTo
        Select Case lType
            Case 3, 4, 5, 6, 10 To 20, 22
                ' For these types lPre is split at its first space: "and a.qty" gives lPre2 " and
                ' " and lPre1 "a.qty". Without a space, lPre1 is all of lPre and lPre2 stays
                ' empty.
                lPre = Trim(lPre)
                If InStr(lPre, " ") > 0 Then
                    lPre2 = " " & Mid(lPre, 1, InStr(lPre, " ")) & " "
                    lPre1 = Trim(Mid(lPre, InStr(lPre, " ")))
                Else
                    lPre1 = lPre
                End If
        End Select
        ' Every "##," in lFrom is replaced with "%,".
        lPre3 = "##,"
        lFrom = getReplace(lFrom, lPre3, "%,")
        Select Case lType
            Case 0, 1, 10 To 11
                lFromV = getValue(lFrom)
                lToV = getValue(lTo)
                ' For types 0 and 1, a To that evaluates to zero takes From's value, so the range
                ' collapses to a single value.
                If Val(lToV) = 0 AndAlso lType < 10 Then
                    lToV = lFromV
                End If
                ' When both values evaluate to zero and only To was typed, To's text moves into
                ' lFrom for the getDefSqlParse call below.
                If Val(lFromV) = 0 AndAlso Val(lToV) = 0 Then
                    If Len(Trim(lTo)) > 0 AndAlso Len(Trim(lFrom)) = 0 Then
                        lFrom = lTo : lTo = ""
                    End If
                End If

                ' AndAlso binds tighter than OrElse, so a positive To alone selects the between
                ' form, even for types 10 and 11. A To below From gives an equality on From
                ' instead; for example, From 8 and To 3 give "=8".
                If Val(lToV) > 0 OrElse Len(Trim(lFrom)) > 0 AndAlso (Trim(lTo) <> "0" OrElse Trim(lFrom <> "0")) AndAlso lType < 10 Then
                    If Val(lToV) >= Val(lFromV) Then
                        lRetS = lPre & " between " & RTrim(lFromV) & " And " & RTrim(lToV)
                    Else
                        lRetS = lPre & "=" & RTrim(lFromV)
                    End If
                ElseIf lType >= 10 Then
                    lRetS = getDefSqlParse(lType Mod 10, lPre2, lPre1, lFrom)
                End If
            Case 2, 12, 22
                ' Single quotes are stripped from both ends of the text range; lPre3 and lFrom
                ' serve only as scratch here.
                lToV = RTrim(lFrom)
                lPre3 = "'" : lFrom = ""
                lFromV = getReplace(lToV, lPre3, lFrom)
                lToV = RTrim(lTo)
                lPre3 = "'" : lFrom = ""
                lTo = getReplace(lToV, lPre3, lFrom)
                ' For type 2 a blank To repeats From, so From "A" gives "between N'A' and N'A' ".
                If Len(lTo) = 0 AndAlso lType < 10 Then
                    lTo = lFromV
                End If
                If Len(lTo) > 0 Then
                    lRetS = lPre & " between N'" & lFromV & "' and N'" & lTo & "' "
                ElseIf lType >= 10 Then
                    ' Type 22 with a blank To turns From "AB" into "AB-ABzzz" before parsing.
                    ' Types 12 and 22 both reach getDefSqlParse with mode 2.
                    If lType = 22 AndAlso Len(lTo) = 0 Then
                        lFromV = lFromV & "-" & lFromV & "zzz"
                    End If
                    lRetS = getDefSqlParse(lType Mod 10, lPre2, lPre1, lFromV)
                End If
            ' Type 3 passes the split prefix and raw From to getDefWordSql. Types not listed in
            ' this Select leave the result empty.
            Case 3
                lRetS = getDefWordSql(lPre2, lPre1, lFrom)
        End Select

        If Len(lRetS) > 0 Then
            lRetS = " " & Trim(lRetS) & lPos & " "
        End If
        Return lRetS
    End Function
    Public Shared Function webQuery(ByVal lUrl As String) As String
        Return webQuery(1, lUrl)
    End Function
    ''' <summary>
    ''' Fetches a URL and returns the body as a string, or "" on any failure. An lKind of 1 or less
    ''' posts an empty body, and higher values use GET.
    ''' </summary>
    Public Shared Function webQuery(ByVal lKind As Integer, ByVal lUrl As String) As String
        Try
            ' The callback is set on the process-wide ServicePointManager, so it applies to later
            ' requests too. It accepts a certificate only when there are no policy errors.
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None

            Dim loRequest As WebRequest
            loRequest = WebRequest.Create(lUrl)
            loRequest.UseDefaultCredentials = True
            loRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
            loRequest.Credentials = CredentialCache.DefaultNetworkCredentials
            If lKind <= 1 Then
                loRequest.Method = "POST"
            Else
                loRequest.Method = "GET"
            End If

            loRequest.ContentType = "application/x-www-form-urlencoded"
            loRequest.ContentLength = 0

            ' URLs containing "?sys=80" get a 3 second timeout; all others get 60 seconds.
            If InStr(lUrl, "?sys=80", CompareMethod.Text) > 0 Then
                loRequest.Timeout = 3000
            Else
                loRequest.Timeout = 60000
            End If

            Dim loResponse As StreamReader
            ' The body is decoded as UTF-8 whatever charset the server declares.
            loResponse = New StreamReader(loRequest.GetResponse().GetResponseStream(), System.Text.Encoding.UTF8)
            Dim lResultStr As String = loResponse.ReadToEnd()

            loResponse.Close()

            Return lResultStr
        Catch ex As Exception
            ' sErrStr keeps the first error message because it is only set while still empty. The
            ' log line adds gPgmFunid and the URL.
            If Len(sErrStr) = 0 Then sErrStr = Err.Description
            writeLog("webQuery 錯誤:funid=" & gPgmFunid & ":" & Err.Description & ":" & lUrl)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Fetches a page with GET, flattens its line-break and list markup into "$cr$" markers,
    ''' replaces every "&amp;" with "$$" and writes the text as a UTF-8 file. Returns -1 on success,
    ''' and 0 when the fetch returned nothing or a later step failed.
    ''' </summary>
    Public Shared Function webQueryXml(ByVal lUrl As String, ByVal lOutFile As String) As Integer
        Dim lResultStr As String = webQuery(2, lUrl)
        Dim lTags(5) As String
        Dim lEndPos As Integer
        Dim p As Integer = 1
        Dim timeOutCnt As Integer

        ' webQuery gives "" when the fetch fails.
        If Len(lResultStr) = 0 Then Return 0
        On Error GoTo WeberrHand

        ' Any "utf-16" text, such as an XML declaration, is renamed so it agrees with the UTF-8
        ' file written at the end.
        lResultStr = getReplace(lResultStr, "utf-16", "utf-8")
        If InStr(1, lResultStr, "<br", CompareMethod.Text) > 0 Then
            lResultStr = getReplace(lResultStr, "<br>", "$cr$")
            lResultStr = getReplace(lResultStr, "<br/>", "$cr$")
            lResultStr = getReplace(lResultStr, "<br />", "$cr$")
        End If
        lTags(0) = "ul"
        lTags(1) = "ol"
        lTags(2) = "li"
        ' For ul, ol and li, bare opening tags are deleted and closing tags become "$cr$". Opening
        ' tags with attributes, such as "<li class=x>", are cut out up to their next ">".
        For i = 0 To 2
            lResultStr = getReplace(lResultStr, "<" & lTags(i) & ">", "")
            lResultStr = getReplace(lResultStr, "</" & lTags(i) & ">", "$cr$")
            p = 1
            Do While InStr(p, lResultStr, "<" & lTags(i) & " ", CompareMethod.Text) > 0
                p = InStr(p, lResultStr, "<" & lTags(i) & " ", CompareMethod.Text)
                lEndPos = InStr(p + 3, lResultStr, ">", CompareMethod.Text)
                If lEndPos < 1 Then Exit Do
                lResultStr = Mid(lResultStr, 1, p - 1) & Mid(lResultStr, lEndPos + 1)
            Loop
        Next
        ' Each pass halves a run of markers, so three passes bring runs of up to eight "$cr$" down
        ' to one.
        lResultStr = getReplace(lResultStr, "$cr$$cr$", "$cr$")
        lResultStr = getReplace(lResultStr, "$cr$$cr$", "$cr$")
        lResultStr = getReplace(lResultStr, "$cr$$cr$", "$cr$")
        ' An underscore followed by one to three ideographic spaces becomes a bare underscore. The
        ' longest run is replaced first, so it is not left partly trimmed.
        lResultStr = getReplace(lResultStr, "_　　　", "_")
        lResultStr = getReplace(lResultStr, "_　　", "_")
        lResultStr = getReplace(lResultStr, "_　", "_")
        lResultStr = setChangeUnicode(lResultStr)
        ' Each "&" whose next ";" lies more than five characters on has a slice of text starting
        ' there rewritten with "$$". The replace after this loop then turns every remaining "&"
        ' into "$$", so the file holds no "&" at all.
        If InStr(lResultStr, "&") > 0 Then
            Do While InStr(p, lResultStr, "&") > 0
                p = InStr(p, lResultStr, "&")
                lEndPos = InStr(p + 1, lResultStr, ";")
                If lEndPos > p + 5 Then
                    Dim lEntity As String = Mid(lResultStr, p, p + 5)
                    Dim lMarked As String = getReplace(lEntity, "&", "$$")
                    lResultStr = getReplace(lResultStr, lEntity, lMarked)
                End If
                p += 1
            Loop
        End If
        lResultStr = getReplace(lResultStr, "&", "$$")
        ' False overwrites any existing file.
        My.Computer.FileSystem.WriteAllText(lOutFile,
                      lResultStr, False, System.Text.Encoding.UTF8)
        Return -1
WeberrHand:
        If Len(sErrStr) = 0 Then sErrStr = Err.Description
        writeLog("getXmlDB2 錯誤:" & Err.Description & "  > " & lUrl)
        Return 0
    End Function
    ''' <summary>
    ''' Downloads a URL with GET and a one second timeout, reads the body as text and saves it
    ''' re-encoded as UTF-16 little-endian without a byte order mark. Returns -1 on success and 0 on
    ''' failure.
    ''' </summary>
    Public Shared Function webQuery(ByVal lUrl As String, ByVal lOutFile As String) As Integer

        On Error GoTo WeberrHand
        ' The certificate callback is installed only when the URL contains "https" anywhere.
        If InStr(1, lUrl, "https", CompareMethod.Text) > 0 Then
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None

        End If

        Dim oRequest As WebRequest
        Dim oResponse As StreamReader
        Dim sBuff As String
        Dim dataByte() As Byte
        Dim aEncoding As UnicodeEncoding

        oRequest = WebRequest.Create(lUrl)
        oRequest.UseDefaultCredentials = True
        oRequest.Credentials = CredentialCache.DefaultCredentials
        oRequest.Proxy.Credentials = CredentialCache.DefaultCredentials
        oRequest.Method = "Get"
        oRequest.ContentType = "application/vnd.ms-excel"
        oRequest.ContentLength = 0
        oRequest.Timeout = 1000
        ' No encoding is given, so the reader decodes as UTF-8 unless the body starts with a byte
        ' order mark.
        oResponse = New StreamReader(oRequest.GetResponse().GetResponseStream())
        aEncoding = New UnicodeEncoding()
        dataByte = aEncoding.GetBytes(oResponse.ReadToEnd())
        oResponse.Close()

        My.Computer.FileSystem.WriteAllBytes(lOutFile, dataByte, False)
        Return -1
WeberrHand:
        ' Only the first error is kept in sErrStr, and the log names both the URL and the target
        ' file.
        If Len(sErrStr) = 0 Then sErrStr = Err.Description
        writeLog("webQuery 錯誤:" & Err.Description & "  >" & lUrl & ":" & lOutFile)
        Return 0
    End Function
    ''' <summary>
    ''' Binary download using the octet-stream content type.
    ''' </summary>
    Public Shared Function webQueryData(ByVal lUrl As String, ByVal lOutFile As String) As Integer
        Return webQueryData(lUrl, lOutFile, "application/octet-stream")
    End Function

    ''' <summary>
    ''' Downloads a URL's raw bytes to lOutFile and returns -1 when at least one byte was saved. A
    ''' response with no bytes has its body saved as UTF-16 text to lOutFile plus ".log", and
    ''' returns 0. sErr collects progress marks, "A" after the request is created and "C" after the
    ''' body is read, so the log shows how far a failed call got.
    ''' </summary>
    Public Shared Function webQueryData(ByVal lUrl As String, ByVal lOutFile As String, ByVal lContentType As String) As Integer
        Dim sErr As String = ""
        Dim aCnt As Integer
        Dim bCnt As Integer
        Dim bufCnt As Integer
        On Error GoTo WeberrHand1

        If InStr(1, lUrl, "https", CompareMethod.Text) > 0 Then
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None
        End If


        Dim oRequest As WebRequest
        Dim oResponse As Stream

        Dim dataByte() As Byte

        oRequest = WebRequest.Create(lUrl)
        sErr = "A"
        oRequest.UseDefaultCredentials = True
        oRequest.Credentials = CredentialCache.DefaultCredentials
        oRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
        oRequest.Method = "Get"
        oRequest.ContentType = lContentType
        oRequest.ContentLength = 0
        oRequest.Timeout = 60000

        '二進位檔
        sErrStr = ""
        ' sErrStr was cleared just before this, so afterwards it can only hold an error from this
        ' download.
        oResponse = oRequest.GetResponse().GetResponseStream()
        bufCnt = oRequest.GetResponse().ContentLength
        dataByte = New Byte(bufCnt + 1) {}
        Dim buf(1) As Byte
        ' A ContentLength below 1 means the size is unknown. The buffer then starts at 10,000,001
        ' bytes and grows by 100,000 whenever the count reaches its size, reading one byte per
        ' call until Read returns 0.
        If bufCnt < 1 Then
            bufCnt = 10000000
            dataByte = New Byte(bufCnt) {}
            Do
                aCnt = oResponse.Read(buf, 0, 1)
                dataByte(bCnt) = buf(0)
                If aCnt <= 0 Then Exit Do
                bCnt += 1
                If bCnt >= bufCnt Then
                    ReDim Preserve dataByte(bufCnt + 100000)
                    bufCnt = bCnt + 100000
                End If
            Loop
            bufCnt = bCnt
        Else
            ' With a known length, exactly that many bytes are read one at a time into a buffer
            ' that has two spare bytes.
            For bCnt = 0 To bufCnt - 1
                oResponse.Read(buf, 0, 1)
                dataByte(bCnt) = buf(0)
            Next
        End If
        sErr += "C"
        If bufCnt > 0 Then
            ' The buffer is cut to the bytes received before writing, so reading 3 bytes leaves an
            ' array of length 3.
            ReDim Preserve dataByte(bufCnt - 1)
            oResponse.Close()

            My.Computer.FileSystem.WriteAllBytes(lOutFile, dataByte, False)
            Return -1
        Else
            ' With zero bytes, the response stream is read again as text and kept beside the
            ' target, so "a.zip" yields "a.zip.log".
            Dim oDownload As StreamReader
            oDownload = New StreamReader(oRequest.GetResponse().GetResponseStream())
            Dim aEncoding As UnicodeEncoding = New UnicodeEncoding()
            Dim dataByte1() As Byte
            dataByte1 = aEncoding.GetBytes(oDownload.ReadToEnd())
            My.Computer.FileSystem.WriteAllBytes(lOutFile & ".log", dataByte1, False)
            Return 0
        End If

WeberrHand1:
        writeLog("webQueryData 錯誤(" & lOutFile & ") > " & sErr & ">" & lUrl & "> " & Err.Description)
        ' This handler always overwrites sErrStr with the latest error.
        sErrStr = Err.Description
        Return 0


    End Function

    ''' <summary>
    ''' Fetches a URL with GET and returns the body decoded as UTF-8.
    ''' </summary>
    Public Shared Function webQueryText(ByVal lUrl As String, ByVal lContentType As String) As String

        On Error GoTo WeberrHand
        If InStr(1, lUrl, "https", CompareMethod.Text) > 0 Then
            ServicePointManager.ServerCertificateValidationCallback = Function(sender, certificate, chain, policyErrors) policyErrors = System.Net.Security.SslPolicyErrors.None
        End If

        Dim oRequest As WebRequest
        Dim oResponse As StreamReader
        Dim sBuff As String

        oRequest = WebRequest.Create(lUrl)
        oRequest.UseDefaultCredentials = True
        oRequest.Credentials = CredentialCache.DefaultCredentials
        oRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
        oRequest.Method = "Get"
        oRequest.ContentType = lContentType
        oRequest.ContentLength = 0
        oRequest.Timeout = 60000

        oResponse = New StreamReader(oRequest.GetResponse().GetResponseStream(), System.Text.Encoding.UTF8)
        sBuff = oResponse.ReadToEnd()
        oResponse.Close()
        Return sBuff

WeberrHand:
        writeLog("webQueryText 錯誤 > " & lUrl & "> " & Err.Description)
        sErrStr = Err.Description
        ' Resume Next carries on with the statement after the one that failed, so each later
        ' failing statement is logged as well. A failed request ends by returning sBuff while it
        ' is still Nothing.
        Resume Next

    End Function

End Class
