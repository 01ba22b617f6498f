Option Compare Text

Imports System.Text

Partial Public Class common
    ''' <summary>
    ''' Set from the SSQL keyword in sysDecodeAssign.
    ''' </summary>
    Public Shared sShowSqlMark As Integer
    Public Shared gSrl As Integer
    Public Shared gRemote As String
    Public Shared gTimeOut As Integer
    ''' <summary>
    ''' RETRY divided by 10; a result below 1 becomes 3.
    ''' </summary>
    Public Shared gRetryOut As Single
    ''' <summary>
    ''' IDLE multiplied by comDB.tickBaseS.
    ''' </summary>
    Public Shared gIdleOut As Long
    Public Shared gLogMode As Integer
    ''' <summary>
    ''' Set to 1 by the CRMK, AUTO, SYS or AUTOGEN keywords.
    ''' </summary>
    Public Shared gLoginMk As Integer
    Public Shared gShellPre As String
    Public Shared sWebPath As String
    Public Shared sPDFPath As String
    Public Shared sDspErr As Integer
    Public Shared sDefFontName As String
    Public Shared sDefEngFont As String
    Public Shared sDefNumFont As String
    Public Shared sshowMsg As Integer
    ''' <summary>
    ''' Per-level flags from the AREX, ARDP, ARIN, ARUP and ARDE keywords, indexed by sPgmLvl (0 to
    ''' 10).
    ''' </summary>
    Public Shared sASTExe(10) As Integer
    Public Shared sASTDsp(10) As Integer
    Public Shared sASTIns(10) As Integer
    Public Shared sASTUpd(10) As Integer
    Public Shared sASTDel(10) As Integer
    Public Shared gIType As String
    Public Shared gIRptId As String
    Public Shared sPgmLvl As Integer
    ''' <summary>
    ''' The first UID also fills this unless it was already set, for example by OUID.
    ''' </summary>
    Public Shared sorgUserid As String
    Public Shared sUserName As String
    Public Shared sPasWrd As String
    Public Shared sUserOrg As String
    Public Shared sDefUserid As String
    Public Shared sDefPassWord As String
    ''' <summary>
    ''' Slot state for getPgmValue and setPgmValue: a mark of 0 means not loaded and -1 means
    ''' loaded. Data is cached per slot index, and sPgmMark 0 sends slots up to 5 to the database.
    ''' </summary>
    Public Shared sPgmValueMark(10) As Integer
    Public Shared sPgmData(10) As String
    Public Shared sPgmMark As Integer

    ''' <summary>
    ''' Loads a slot. When sPgmMark is 0 and the index is at most 5, the source is the newest stl25
    ''' row for the user and key. Otherwise it is a ".wrk" text file.
    ''' </summary>
    Shared Sub getPgmValueStart(lIdx As Integer, lFile As String)
        On Error Resume Next
        sPgmValueMark(lIdx) = -1
        sPgmData(lIdx) = " "
        If sPgmMark = 0 And lIdx <= 5 Then
            Dim lSql As String = "select top (1) * from stl25 where userid='" & Replace(sUserid, "'", "''") & "' and funid='" & Replace(lFile, "'", "''") & "' order by trsdate desc,trstime desc"

            If comDB.tableOpenNoErr(1, 51, lSql, "stl25") <> 0 Then
                ' The leading space keeps the slot non-empty even when nothing is stored.
                sPgmData(lIdx) = " " & comDB.tableGetSource(51).Rows(0)("content1")
            End If
        Else
            Dim lPath As String = lFile
            ' A bare name is placed under the work path, and ".wrk" is added when missing.
            If InStr(lPath, "\", vbTextCompare) = 0 And InStr(lPath, "/", vbTextCompare) = 0 Then lPath = getWorkPath() + lPath
            If InStr(1, lPath, ".wrk", vbTextCompare) = 0 Then lPath = lPath & ".wrk"
            sPgmData(lIdx) = " " & comIO.readFileText(lPath)

        End If

    End Sub
    ''' <summary>
    ''' Uses slot 1 keyed by the current program id.
    ''' </summary>
    Public Shared Function getPgmValue(lCode As String) As String
        getPgmValue = getPgmValue(1, gPgmId, lCode)
    End Function

    Public Shared Function getPgmValue(lIdx As Integer, lFile As String, lSub As String, lCode As String) As String
        getPgmValue = getPgmValue(lIdx, lFile & "_" & lSub, lCode)
    End Function

    ''' <summary>
    ''' The slot loads on first use only. Later calls with the same index return the cached data
    ''' even when lFile differs.
    ''' </summary>
    Shared Function getPgmValue(lIdx As Integer, lFile As String, lCode As String) As String
        If (sPgmValueMark(lIdx) = 0) Then
            getPgmValueStart(lIdx, lFile)
        End If

        If Len(sPgmData(lIdx)) = 0 Then
            getPgmValue = ""
        Else
            ' getCmdItem picks lCode's value out of the cached text.
            getPgmValue = getCmdItem(lCode, sPgmData(lIdx))
        End If
    End Function

    Shared Sub setPgmValue(lData As String)
        setPgmValue(1, gPgmId, lData)
    End Sub

    Public Shared Sub setPgmValue(lIdx As Integer, lFile As String, lSub As String, lData As String)
        setPgmValue(lIdx, lFile & "_" & lSub, lData)
    End Sub

    Shared Sub setPgmValue(lIdx As Integer, lFile As String, lData As String)
        Dim lSql As String
        Dim lStatus As Integer = 0
        Dim lDr As DataRow
        Dim lWhere As String = ""
        ' The server time stamps the row, so trsdate/trstime order matches the "order by" used
        ' when loading.
        Dim lTime As Integer = comDB.getServerDateTime

        On Error Resume Next
        If Len(Trim(lData)) = 0 Then Exit Sub
        sPgmValueMark(lIdx) = -1
        sPgmData(lIdx) = lData
        If sPgmMark = 0 And lIdx <= 5 Then
            lSql = "select top(1) * from stl25 where userid='" & Replace(sUserid, "'", "''") & "' and funid='" & Replace(lFile, "'", "''") & "' order by trsdate desc,trstime desc"
            ' An existing row is updated through its key WHERE; otherwise a new row from the same
            ' table is inserted.
            If comDB.tableOpen(1, 51, lSql, "stl25") <> 0 Then
                lStatus = 1
                lDr = comDB.tableGetSource(51).Rows(0)
                lWhere = comDB.getKeyWhere(0, "stl25", lDr)
            Else
                lDr = comDB.tableGetSource(51).NewRow
            End If
            lDr("userid") = sUserid
            lDr("funid") = lFile
            lDr("trsdate") = sDate
            lDr("trstime") = lTime
            lDr("content1") = lData
            If lStatus = 0 Then
                comDB.tableInsert(51, lDr)
            Else
                comDB.tableUpdate(51, lDr, lWhere)
            End If
        Else
            ' Unlike getPgmValueStart, lFile is always joined to the work path here.
            Dim lPath As String = getWorkPath() & lFile
            If InStr(1, lPath, ".wrk", vbTextCompare) = 0 Then lPath = lPath & ".wrk"
            comIO.writeFileTextUTF(lPath, lData)
        End If

    End Sub

    ' hide userid and password
    Public Shared Function setHideUserid(lCommand As String) As String
        ' Removes " duid=", " dpwd=" and " pwd=", each with the value getCmdItem reports for it,
        ' plus the literal " clp=1". A key without a leading space is left in place.
        Dim lWork As String = lCommand

        lWork = getReplace(lWork, " duid=" & getCmdItem("duid", lCommand), "")

        lWork = getReplace(lWork, " dpwd=" & getCmdItem("dpwd", lCommand), "")


        lWork = getReplace(lWork, " pwd=" & getCmdItem("pwd", lCommand), "")

        lWork = getReplace(lWork, " clp=1", "")
        setHideUserid = lWork
    End Function

    ''' <summary>
    ''' Expands placeholders in a command line. "$" is turned into "%" first, so "$TIME$" and
    ''' "%TIME%" both work. Paths, time and date come next, then relative year, month and day
    ''' placeholders for offsets 0 to 30.
    ''' </summary>
    Public Shared Function getChangeCommand(lCmd As String) As String
        Dim lIdx, lYear, lMonth, lDay, lYM, lDT, lYear2, lMonth2, lDay2 As Integer

        lCmd = getHtmlText(lCmd)

        lCmd = getReplace(lCmd, "sys2=", "sys=")

        ' for $ var
        lCmd = getReplace(lCmd, "$", "%")

        lCmd = getReplace(lCmd, "%25%", "%")

        lCmd = getReplace(lCmd, "%91%", "[")

        lCmd = getReplace(lCmd, "%93%", "]")

        ' for %WPH%
        lCmd = getReplace(lCmd, "%WPH%", getWorkPath())

        ' for %EPH% path
        lCmd = getReplace(lCmd, "%EPH%", sExePath)

        ' for %PH% path
        lCmd = getReplace(lCmd, "%PH%", CurDir() + "\")

        ' for %time%
        lCmd = getReplace(lCmd, "%TIME%", Format(Now, "HHmmss"))

        ' for %date%
        lCmd = getReplace(lCmd, "%DATE%", Format(sDate))

        ' for %dtxx
        lDT = getNowDate()

        ' lDT is read as yyyymmdd: \10000 gives the year, the next two digits the month, Mod 100
        ' the day.
        lYear = lDT \ 10000
        lMonth = lDT \ 100 - lYear * 100
        lDay = lDT Mod 100
        ' lYM counts months. lDT is rebuilt on a 31-day-month scale so subtracting n steps back n
        ' days on that scale.
        lYM = lYear * 12 + lMonth
        lDT = lYM * 31 + lDay

        ' Format(0,"#") is empty, so offset 0 matches "%yy%", "%mm%", "%y%" and so on.
        For lIdx = 0 To 30
            lCmd = getReplace(lCmd, "%yy" & Format(lIdx, "#") & "%", Format(lYear - lIdx))

            ' For a March month count and offset 3, (Y*12+0) Mod 12 is 0. The result becomes year
            ' Y-1, month 12.
            lYear2 = (lYM - lIdx) \ 12
            lMonth2 = (lYM - lIdx) Mod 12
            If lMonth2 <= 0 Then
                lYear2 = lYear2 - 1
                lMonth2 = 12 - lMonth2
            End If

            lCmd = getReplace(lCmd, "%mm" & Format(lIdx, "#") & "%", Format(lMonth2))

            lCmd = getReplace(lCmd, "%y" & Format(lIdx, "#") & "%", Format(lYear2))

            ' Yields year*100+month of the month n back.
            lCmd = getReplace(lCmd, "%ym" & Format(lIdx, "#") & "%", Format((lYear2) * 100.0 + lMonth2))

            ' dt
            lYear2 = (lDT - lIdx) \ 372
            lMonth2 = ((lDT - lIdx) \ 31) Mod 12
            lDay2 = (lDT - lIdx) Mod 31
            If lDay2 = 0 Then
                lDay2 = 31
                lMonth2 = lMonth2 - 1
            End If
            If lMonth2 <= 0 Then
                lYear2 = lYear2 - 1
                lMonth2 = 12 + lMonth2
            End If

            lCmd = getReplace(lCmd, "%dt" & Format(lIdx, "#") & "%", Format(lYear2 * 10000.0 + lMonth2 * 100.0 + lDay2))

            ' Like %dt%, but only the year Mod 4 is kept in the ten-thousands place.
            lCmd = getReplace(lCmd, "%trsdt" & Format(lIdx, "#") & "%", Format((lYear2 Mod 4) * 10000.0 + lMonth2 * 100 + lDay2))

        Next

        getChangeCommand = lCmd
    End Function

    ''' <summary>
    ''' A single font name without ";" is returned as is, with lIsNumeric from getIsNumeric.
    ''' Otherwise "name;eng;num" overrides the defaults field by field, and isChinese picks one of
    ''' them. lIsNumeric is -1 only when the numeric font is chosen.
    ''' </summary>
    Public Shared Function setFontNamePlus(lText As String, lFontName As String, ByRef lIsNumeric As Integer) As String
        Dim lTextKind As Integer
        Dim lTok() As String
        Dim lshowName, lShowEng, lShowNum As String
        If Len(Trim(lFontName)) > 0 And InStr(lFontName, ";", vbTextCompare) = 0 Then
            lIsNumeric = getIsNumeric(lText)
            setFontNamePlus = lFontName
        Else
            lIsNumeric = 0
            lshowName = sDefFontName
            lShowEng = sDefEngFont
            lShowNum = sDefNumFont
            If InStr(lFontName, ";", vbTextCompare) > 0 Then
                ' Appending ";;" guarantees at least three tokens, so "Arial" alone fills only the
                ' first.
                lTok = (lFontName & ";;").Split(";")
                If Len(lTok(0)) > 0 Then lshowName = Trim(lTok(0))
                If Len(lTok(1)) > 0 Then lShowEng = Trim(lTok(1))
                If Len(lTok(2)) > 0 Then lShowNum = Trim(lTok(2))
            End If
            lTextKind = isChinese(lText)
            ' for chinese
            If lTextKind = 1 Then
                setFontNamePlus = lshowName
                Exit Function
            End If
            ' for english
            If lTextKind = 2 Then
                setFontNamePlus = lShowEng
                Exit Function
            End If
            ' left is numeric
            lIsNumeric = -1
            setFontNamePlus = lShowNum

        End If

    End Function

    ''' <summary>
    ''' A character whose Asc is negative counts 2 and any other counts 1, so "ab" plus one such
    ''' character gives 4.
    ''' </summary>
    Public Shared Function getTextLen(lSou As String) As Integer
        Dim lIdx, lLast As Integer
        getTextLen = 0
        lLast = Len(lSou)
        For lIdx = 1 To lLast
            ' for china word asc == -1
            If Asc(Mid(lSou, lIdx, 1)) >= 0 Then
                getTextLen = getTextLen + 1
            Else
                getTextLen = getTextLen + 2
            End If
        Next
    End Function
    ''' <summary>
    ''' Repeats lMark lLen times; 0 or less gives "".
    ''' </summary>
    Public Shared Function getTextString(lLen As Integer, lMark As String) As String
        getTextString = ""
        For lIdx As Integer = 1 To lLen
            getTextString = getTextString & lMark
        Next

    End Function


    ''' <summary>
    ''' Width of the widest ";"-separated section of a format. Quotes are removed first, and ";"
    ''' inside quotes becomes a space so it does not split. Each section counts its non-zero UTF-16
    ''' bytes, so "#,##0;(#,##0)" gives max(5,7)=7.
    ''' </summary>
    Public Shared Function getFormatLen(lFormat As String) As Integer
        Dim lTok() As String
        Dim lLen As Integer

        Dim lFor, lPos, lNext, lLast As Integer
        Dim lWork As StringBuilder
        Dim lBytes() As Byte
        Dim lChar As String
        If InStr(lFormat, """", vbTextCompare) > 0 Then
            lWork = New StringBuilder
            lLast = Len(lFormat)
            For lPos = 1 To lLast
                lChar = Mid(lFormat, lPos, 1)
                If lChar = """" Then
                    lNext = lPos + 1
                    For lFor = lNext To Len(lFormat)
                        lChar = Mid(lFormat, lFor, 1)
                        If lChar = """" Then
                            lPos = lFor
                            Exit For
                        Else
                            If lChar = ";" Then
                                lWork.Append(" ")
                            Else
                                lWork.Append(Mid(lFormat, lFor, 1))
                            End If
                        End If
                    Next lFor
                Else
                    lWork.Append(Mid(lFormat, lPos, 1))
                End If
            Next lPos
            lFormat = lWork.ToString

        End If

        lTok = lFormat.Split(";")
        getFormatLen = 0
        For lPos = 0 To lTok.Length - 1
            lBytes = System.Text.Encoding.Unicode.GetBytes(lTok(lPos))
            lLen = 0
            For lFor = 0 To lBytes.Length - 1
                If (lBytes(lFor) > 0) Then
                    lLen = lLen + 1
                End If
            Next

            If getFormatLen < lLen Then
                getFormatLen = lLen
            End If
        Next

    End Function


    ''' <summary>
    ''' Returns 1 when any double-byte character outside the listed full-width set appears, 3 when
    ''' the text is plain numeric, 2 otherwise. "12.5" gives 3, "1.2.3" gives 2 via a second dot,
    ''' and "5-" gives 2 because a sign after a digit pushes the sign/digit count above 1.
    ''' </summary>
    Public Shared Function isChinese(lText As String) As Integer
        Dim lWork As String
        Dim lMark As Boolean
        Dim lIdx, lLast, lNum, lZF, lPoi As Integer
        ' for sType = 1 chinese  2  english  3 symbol

        lWork = Trim(lText)
        If lWork = "－" Or lWork = "--" Or lWork = "..." Then
            isChinese = 3
            Exit Function
        End If
        lWork = lText
        lLast = Len(lWork)
        lMark = False
        lZF = 0
        For lIdx = 1 To lLast
            Select Case Asc(Mid(lWork, lIdx, 1))
                Case Is = 43, 45
                    lZF = lZF + 1
                    If lZF > 1 Then lNum = -1
                Case Is = 46
                    lPoi = lPoi + 1
                    If lPoi > 1 Then lNum = -1
                Case 48 To 57
                    lZF = lZF + 1
                ' The remaining characters from space to "/" are neutral and change no counter.
                Case 32 To 57
                Case Is < 0
                    Select Case Mid(lWork, lIdx, 1)
                        Case "#", ",", "(", ")", ";"
                        Case "　", "＆", "，", "．", "／", "；", "：", "＋", "－", "～", "＝", "＊", "＃", "（", "）"
                            lNum = -1
                        Case "０" To "９", "Ａ" To "Ｚ", "ａ" To "ｚ"
                            lNum = -1
                        Case "±"
                            lNum = -1
                        Case Else
                            lMark = True
                            Exit For
                    End Select
                ' Any ASCII character above "9", such as a letter, makes the text non-numeric.
                Case Else
                    lNum = -1
            End Select
        Next

        ' for china,  symbol, number 

        If lMark <> 0 Then
            isChinese = 1
        Else
            If lNum <> 0 Then
                isChinese = 2
            Else
                isChinese = 3
            End If
        End If

    End Function

    ' for print area

    Public Shared Function getlen(lText As String) As Integer
        Dim lIdx, lLast As Integer

        lLast = Len(lText)
        For lIdx = 1 To lLast
            If Asc(Mid(lText, lIdx, 1)) >= 0 Then
                getlen = getlen + 1
            Else
                getlen = getlen + 2
            End If
        Next
    End Function

    ''' <summary>
    ''' Always returns -1.
    ''' </summary>
    Public Shared Function sysCheckButton() As Integer
        On Error Resume Next
        Return -1
    End Function

    ''' <summary>
    ''' Reads a small number from Chinese or full-width digits. "十二" gives 10, then 12. "二十" gives
    ''' 2, then multiplies by 10 to 20. Any other character divides the running value by 10.
    ''' </summary>
    Shared Function getChiToNum(lType As Integer, lText As String) As Integer
        Dim lNum As Integer
        getChiToNum = 0
        lNum = 0
        For lIdx As Integer = 1 To Len(lText)
            If lNum > 0 Then
                getChiToNum = getChiToNum * (10 ^ lNum)
            Else
                lNum = lNum + 1
            End If
            Select Case Mid(lText, lIdx, 1)
                Case "一", "壹", "１"
                    getChiToNum = getChiToNum + 1
                Case "二", "貳", "２"
                    getChiToNum = getChiToNum + 2
                Case "三", "參", "３"
                    getChiToNum = getChiToNum + 3
                Case "四", "肆", "４"
                    getChiToNum = getChiToNum + 4
                Case "五", "伍", "５"
                    getChiToNum = getChiToNum + 5
                Case "六", "陸", "６"
                    getChiToNum = getChiToNum + 6
                Case "七", "柒", "７"
                    getChiToNum = getChiToNum + 7
                Case "八", "捌", "８"
                    getChiToNum = getChiToNum + 8
                Case "九", "玖", "９"
                    getChiToNum = getChiToNum + 9
                Case "十", "拾", "０"
                    lNum = lNum - 1
                    If getChiToNum = 0 Then
                        getChiToNum = 10
                    End If
                Case Else
                    getChiToNum = getChiToNum / 10

            End Select
        Next

    End Function

    ''' <summary>
    ''' Pages 0 to 9 give their digit, others "p" plus the number (12 gives "p12"). Page 0 gives ""
    ''' in unit modes 10 and 16.
    ''' </summary>
    Public Shared Function getPageId(lPage As Integer) As String
        Dim lWork As String
        If (lPage = 0) Then
            Select Case sUnitMode
                Case 10, 16
                    getPageId = ""
                    Exit Function
            End Select
        End If

        Select Case lPage
            Case 0 To 9
                lWork = Format(lPage, "0")
            Case Else
                lWork = "p" & Format(lPage, "0")
        End Select

        getPageId = lWork

    End Function


    ''' <summary>
    ''' Applies one keyword=value setting; keywords match regardless of case. An empty value changes
    ''' nothing. The AR* flags go to the current sPgmLvl, so that level must be set before them.
    ''' </summary>
    Public Shared Sub sysDecodeAssign(lWord As String, ByVal lOrgStr As Object)
        Dim lStr As String

        On Error Resume Next
        lStr = Trim(lOrgStr)
        If Len(lStr) = 0 Then Exit Sub
        lWord = UCase(lWord)

        Select Case lWord
            Case "PGMID"
                gPgmId = lStr
            Case "UID"
                sUserid = lStr
                If Len(sorgUserid) = 0 Then
                    sorgUserid = lStr
                End If
            Case "OUID"
                sorgUserid = lStr
            Case "DUID"
                sDefUserid = lStr
            Case "UNM"
                sUserName = lStr
            Case "PWD"
                sPasWrd = getPwdEncode(2, lStr)
            Case "DPWD"
                sDefPassWord = getPwdEncode(2, lStr)
            Case "WRK"
                sWorkPath = lStr
                ' Path settings always end with a backslash, so callers can append file names
                ' directly.
                If Mid(sWorkPath, Len(sWorkPath)) <> "\" Then
                    sWorkPath = sWorkPath & "\"
                End If
            Case "WEBPATH"
                sWebPath = lStr
                If Mid(sWebPath, Len(sWebPath)) <> "\" Then
                    sWebPath = sWebPath & "\"
                End If

            Case "PDFPATH"
                sPDFPath = lStr
                If Mid(sPDFPath, Len(sPDFPath)) <> "\" Then
                    sPDFPath = sPDFPath & "\"
                End If

            Case "AREX"
                sASTExe(sPgmLvl) = Val(lStr)
            Case "ARIN"
                sASTIns(sPgmLvl) = Val(lStr)
            Case "ARUP"
                sASTUpd(sPgmLvl) = Val(lStr)
            Case "ARDP"
                sASTDsp(sPgmLvl) = Val(lStr)
            Case "ARDE"
                sASTDel(sPgmLvl) = Val(lStr)
            Case "UORG"
                sUserOrg = lStr
            Case "RMT"
                gRemote = lStr
            Case "TYP"
                gIType = Trim(lStr)
            Case "SRL"
                gSrl = Val(lStr)
            Case "RPT"
                gIRptId = Trim(lStr)

            Case "SSQL"
                sShowSqlMark = Val(lStr)

            Case "ERR"
                sDspErr = Val(lStr)

            Case "TIMEOUT"
                ' TIMEOUT is in minutes. Any positive value also sets sshowMsg to 1, which makes
                ' sysStdMsg log errors instead of showing a box.
                If Val(lStr) > 0 Then
                    gTimeOut = Val(lStr) * 60
                    sshowMsg = 1
                End If

            Case "RETRY"
                ' "25" gives 2.5; "5" gives 0.5, which is below 1 and becomes 3.
                gRetryOut = Val(lStr) / 10
                If gRetryOut < 1 Then
                    gRetryOut = 3
                End If

            Case "IDLE"
                gIdleOut = Val(lStr) * comDB.tickBaseS

            Case "LOGMOODE"
                gLogMode = Val(lStr)
            Case "SQLLEN"
                comDB.DBSqlBatchLen = Val(lStr)
        End Select

        Select Case lWord
            Case "CRMK", "AUTO", "SYS", "AUTOGEN"
                gLoginMk = 1
        End Select
        ' Assigned on every call, whatever the keyword.
        gShellPre = " crmk="

    End Sub

End Class
