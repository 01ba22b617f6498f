' Shared helpers for the common class. setCommInit calls setCommUnit, which picks the unit code
' sUnitMode from the first database connection string and from command options, and then applies
' per-unit startup rules. Other helpers lay out command buttons, collect and sort distinct texts,
' format dates kept with a 1911 year offset, build folder paths, strip key=value pairs from
' parameter strings, expand %name% tokens in SQL, and split quoted text. The sort helpers share
' gSortCol, gSortList and gSortCnt, so they must be called in the order sortTextClear,
' sortTextAdd, sortText. Option Compare Text makes the = and Select Case string tests here
' case-insensitive.
Option Compare Text

Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic

Partial Public Class common

    ''' <summary>
    ''' setCommUnit sets this to 1 for unit codes 18 and 22. Nothing in this file sets it back to 0.
    ''' </summary>
    Public Shared sDefXlsMk As Integer    '是否採用 xlsx, 0: xls,1:xlsx
    ''' <summary>
    ''' setCommInit's error handler stores Err.Description here and then resumes at the next
    ''' statement.
    ''' </summary>
    Public Shared sErrStr As String
    'sort控制
    Public Shared gSortList() As String   'text sort array
    ''' <summary>
    ''' This counts the distinct texts added so far. It is also the next free index in gSortList.
    ''' </summary>
    Public Shared gSortCnt As Integer     'sort case 个计
    ''' <summary>
    ''' This collection is keyed by the text itself, so sortTextAdd can skip duplicates without
    ''' searching the array. It stays Nothing until sortTextClear runs.
    ''' </summary>
    Public Shared gSortCol As Collection  'sort use

    ''' <summary>
    ''' Buttons of kind 0 and 1 are packed left to right from the first button's Left. All other
    ''' kinds are packed right to left from lWidth and anchored to the top-right corner. Each button
    ''' takes its width plus a 2-pixel gap. Indexes run from 1 to .cnt.
    ''' </summary>
    Public Shared Sub arrangeCmdList(ByVal lGrp As Integer, ByVal lWidth As Double)
        Dim ii As Integer
        Dim lStart, lEnd As Double
        With cmdList(lGrp)
            lStart = .cmdObj(1).Left
            ' A first button at or left of 1 starts the left-hand run at 1.
            If lStart <= 1 Then
                lStart = 1
            End If
            lEnd = lWidth
            For ii = 1 To .cnt
                ' Kind 3 is rewritten in place, so later calls see 2 (a BTNR or HELP option is
                ' greater than 0) or 1.
                If .kind(ii) = 3 Then
                    If Val(getCmdAssign("BTNR")) > 0 OrElse Val(getCmdAssign("HELP")) > 0 Then
                        .kind(ii) = 2
                    Else
                        .kind(ii) = 1
                    End If
                End If
                ' Disabled buttons are hidden and take no space. The buttons after them close up
                ' the gap.
                If .cmdObj(ii).Enabled = True Then
                    .cmdObj(ii).Visible = True
                    Select Case .kind(ii)
                        Case 0, 1
                            .cmdObj(ii).Left = lStart
                            lStart += .cmdObj(ii).Width + 2
                        Case Else
                            ' Each right-side button moves lEnd left first and then sits at it.
                            ' With lWidth 500 and widths 80 then 60, the Left values are 418 and
                            ' 356.
                            lEnd -= .cmdObj(ii).Width + 2
                            .cmdObj(ii).Left = lEnd
                            .cmdObj(ii).Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
                    End Select
                Else
                    .cmdObj(ii).Visible = False
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Call sortTextClear first, because gSortCol starts as Nothing. A text already held as a key
    ''' is ignored.
    ''' </summary>
    Public Shared Sub sortTextAdd(ByVal lText As String)
        If Not gSortCol.Contains(lText) Then
            gSortCol.Add(lText, lText)
            ' The array grows in steps of 100. At count 0 it has upper bound 100, at count 100 it
            ' gets bound 200, and so on, so a slot always exists for index gSortCnt.
            If gSortCnt Mod 100 = 0 Then
                ReDim Preserve gSortList(gSortCnt + 100)
            End If
            gSortList(gSortCnt) = lText
            gSortCnt += 1
        End If
    End Sub

    Public Shared Sub sortText()
        ' The unused growth slots are trimmed down to upper bound gSortCnt before the whole array
        ' is sorted.
        ReDim Preserve gSortList(gSortCnt)
        Array.Sort(gSortList)
    End Sub

    ''' <summary>
    ''' This resets all three shared sort fields. It must run before the first sortTextAdd.
    ''' </summary>
    Public Shared Sub sortTextClear()
        gSortCnt = 0
        gSortCol = New Collection
        ReDim gSortList(100)
    End Sub

    'format year
    Public Shared Function getDateFormat(ByVal lDate As Integer) As String
        Dim yy, mm As Integer
        Dim retDate As String
        Dim wtDate As Integer

        ' The input is a Gregorian yyyymmdd number. Removing 19110000 gives the offset form.
        ' Values still above 19000000 lose 19110000 a second time.
        wtDate = lDate - 19110000
        If wtDate > 19000000 Then
            wtDate -= 19110000
        End If
        ' A day of 00 means the last day of the month. For 20230300, wtDate is 1120300, yy is 112
        ' and mm is 3, so it becomes 1120331.
        If wtDate Mod 100 = 0 Then
            yy = wtDate / 10000
            mm = wtDate / 100 Mod 100
            Select Case mm
                Case 1, 3, 5, 7, 8, 10, 12
                    wtDate = yy * 10000 + mm * 100 + 31
                Case 4, 6, 9, 11
                    wtDate = yy * 10000 + mm * 100 + 30
                Case 2
                    wtDate = yy * 10000 + mm * 100 + 28
                    ' February gets 29 days in Gregorian leap years, tested on yy + 1911. For
                    ' 1130200, 2024 is a leap year, so the result is 1130229.
                    If (yy + 1911) Mod 4 = 0 AndAlso ((yy + 1911) Mod 100 > 0 OrElse (yy + 1911) Mod 400 = 0) Then
                        wtDate += 1
                    End If
            End Select
        End If

        ' The offset is added back and the number is shown as yyyy/mm/dd. For 1120331 this gives
        ' 2023/03/31.
        If IsDate(VB.Format(wtDate + 19110000, "0000/00/00")) Then
            retDate = VB.Format(wtDate + 19110000, "0000/00/00")
        Else
            ' For numbers that are not valid dates, the month/day text comes from the last four
            ' digits, and the year is the leading digits plus 1911.
            retDate = Format(Val(VB.Right(wtDate, 4)), "#00/00") & "/" & Format(Val(VB.Mid(wtDate, 1, Len(CStr(wtDate)) - 4)) + 1911, "0000")
        End If
        getDateFormat = retDate
    End Function

    '///  ---- Path 
    Public Shared Function getPath(ByVal lFile As String) As String
        ' This uses kind 1, so any file name after the last separator is dropped.
        getPath = getPath(1, lFile)
    End Function

    Public Shared Function getPath(ByVal lKind As Integer, ByVal lFile As String) As String
        Dim rtnPath, tmpStr As String
        Dim ii As Integer

        ' Empty input returns "" at once, before any trimming.
        If Len(lFile) = 0 Then
            getPath = ""
            Exit Function
        End If

        rtnPath = Trim(lFile)
        rtnPath = getReplace(rtnPath, vbCrLf, "")

        Select Case lKind
            Case 1    ' windows path
                ' The scan runs backward to the last "\" or "/" and keeps the text through it.
                ' "C:\a\b.txt" becomes "C:\a\". A name with no separator is left whole.
                For ii = Len(rtnPath) To 1 Step -1
                    tmpStr = Mid(rtnPath, ii, 1)
                    If tmpStr = "\" OrElse tmpStr = "/" Then
                        rtnPath = Mid(rtnPath, 1, ii)
                        Exit For
                    End If
                Next ii
        End Select

        tmpStr = Mid(rtnPath, Len(rtnPath), 1)
        ' The result always ends with a separator. Kinds other than 1 only get "\" appended, so
        ' "C:\a" becomes "C:\a\".
        If tmpStr <> "\" AndAlso tmpStr <> "/" Then
            rtnPath = rtnPath & "\"
        End If
        getPath = rtnPath
    End Function

    ''' <summary>
    ''' This returns the last lLen characters when lOrg is longer than lLen; otherwise it returns
    ''' lOrg unchanged.
    ''' </summary>
    Public Shared Function rightText(ByVal lOrg As String, ByVal lLen As Integer) As String
        If Len(lOrg) > lLen Then
            rightText = Right(lOrg, lLen)
        Else
            rightText = lOrg
        End If
    End Function

    Public Shared Function hideParm(ByVal lParm As String) As String
        Dim lRet As String

        lRet = lParm
        ' Quotes become "|" and the ";password=", ";pwd=" and "user id=" spellings are rewritten to
        ' space-led forms first, so the removals below find " key=value" for every spelling.
        lRet = getReplace(lRet, """", "|")
        lRet = getReplace(lRet, ";password=", " password=")
        lRet = getReplace(lRet, ";pwd=", " pwd=")
        lRet = getReplace(lRet, "user id=", " userid=")
        ' Each removal deletes the space-led key together with the text getCmdItem returns for
        ' that key in the current string.
        lRet = getReplace(lRet, " DUID=" & getCmdItem("DUID", lRet), "")
        lRet = getReplace(lRet, " DPWD=" & getCmdItem("DPWD", lRet), "")
        lRet = getReplace(lRet, " userid=" & getCmdItem("userid", lRet), "")
        lRet = getReplace(lRet, " password=" & getCmdItem("password", lRet), "")
        lRet = getReplace(lRet, " pwd=" & getCmdItem("pwd", lRet), "")

        ' When sCalrimexMode is 0, the remaining key words are also renamed in the returned text.
        If sCalrimexMode = 0 Then
            lRet = getReplace(lRet, "uid", "id")
            lRet = getReplace(lRet, "dbmode", "mode")
            lRet = getReplace(lRet, "dbcon", "con")
            lRet = getReplace(lRet, "config", "cfg")
        End If
        hideParm = lRet
    End Function

    Public Shared Function hideParm2(ByVal lParm As String) As String
        Dim lRet As String

        lRet = lParm
        ' The uid and dbmode pairs are removed as " key=value". The dbcon, pgmnm and sql values
        ' are removed first, while their keys are still there for getCmdItem to find. Their bare "
        ' key=" labels are removed afterwards.
        lRet = getReplace(lRet, " uid=" & getCmdItem("uid", lRet), "")

        lRet = getReplace(lRet, " dbmode=" & getCmdItem("dbmode", lRet), "")

        lRet = getReplace(lRet, getCmdItem("dbcon", lRet), "")

        lRet = getReplace(lRet, getCmdItem("pgmnm", lRet), "")

        lRet = getReplace(lRet, getCmdItem("sql", lRet), "")

        lRet = getReplace(lRet, " dbcon=", "")
        lRet = getReplace(lRet, " pgmnm=", "")
        lRet = getReplace(lRet, " sql=", "")
        ' Doubled single quotes are dropped, and any single quote that is left becomes a double
        ' quote.
        lRet = getReplace(lRet, "''", "")
        lRet = getReplace(lRet, "'", """")
        hideParm2 = lRet
    End Function

    ''' <summary>
    ''' This repeats lChar lIdent times. A count of zero or less gives "".
    ''' </summary>
    Public Shared Function getIdent(ByVal lIdent As Integer, ByVal lChar As String) As String
        Dim rtnStr As String
        Dim ii As Integer

        rtnStr = ""
        For ii = 1 To lIdent
            rtnStr = rtnStr & lChar
        Next ii
        getIdent = rtnStr
    End Function

    Public Shared Function getAppendData(ByVal lSou As String) As String
        ' Line breaks become the $cr$ token so the data stays on one line. CRLF is replaced before
        ' lone LF and CR, so each pair yields one token instead of two.
        If InStr(lSou, vbCr, CompareMethod.Text) > 0 OrElse InStr(lSou, vbLf, CompareMethod.Text) > 0 Then
            lSou = getReplace(lSou, vbCrLf, "$cr$")
            lSou = getReplace(lSou, vbLf, "$cr$")
            lSou = getReplace(lSou, vbCr, "$cr$")
        End If
        lSou = getReplace(lSou, vbTab, " ")
        getAppendData = lSou
    End Function

    Public Shared Function getSqlCheck(ByVal lOrgSql As String) As String
        Dim pos1, pos2 As Integer
        Dim tmpStr, rtnSql As String
        Dim addSql As String

        ' Text with no "%" is returned unchanged.
        If InStr(lOrgSql, "%", CompareMethod.Text) = 0 Then       'and qname like '%lname%'
            getSqlCheck = lOrgSql
            Exit Function
        End If

        rtnSql = lOrgSql
        pos1 = 1
        Do
            ' The scan ends when no "%" is left or when a "%" sits at the first character, since
            ' the character before it is checked below.
            pos1 = InStr(pos1, rtnSql, "%", CompareMethod.Text)
            If pos1 <= 1 Then
                getSqlCheck = rtnSql
                Exit Function
            End If
            pos2 = InStr(pos1 + 1, rtnSql, "%", CompareMethod.Text)
            If pos2 <= 0 Then
                getSqlCheck = rtnSql
                Exit Function
            End If
            tmpStr = Mid(rtnSql, pos1, pos2 - pos1 + 1)
            ' A %name% token is expanded only when it holds no quote or space and is not next to a
            ' quote. This leaves LIKE patterns such as '%lname%' untouched.
            If InStr(tmpStr, "'", CompareMethod.Text) <= 0 AndAlso
               InStr(tmpStr, " ", CompareMethod.Text) <= 0 AndAlso
               Not Mid(rtnSql, pos1 - 1, 1) = "'" AndAlso
               Not Mid(rtnSql, pos2 + 1, 1) = "'" Then
                ' For "where 1=1 %dept%", the token "%dept%" is replaced everywhere by the text
                ' that getSqlRange returns for " and dept" and sUserOrgBlg. pos1 stays put, so the
                ' scan resumes at the same place in the changed text.
                addSql = comDB.getSqlRange(12, " and " & Mid(tmpStr, 2, Len(tmpStr) - 2), sUserOrgBlg, "", "")
                rtnSql = getReplace(rtnSql, tmpStr, addSql)
            Else
                ' A "%" that is not expanded is stepped over, so the next search starts two
                ' characters later.
                pos1 += 2
            End If
        Loop
    End Function

    ''' <summary>
    ''' This is passed to getSqlRange when getSqlCheck expands a %name% token.
    ''' </summary>
    Public Shared sUserOrgBlg As String

    Public Shared Sub setCommUnit()
        ' Detection runs only while sUnitMode is not yet positive or dbOpen(1) is not positive.
        ' The substrings are tested in the order written, and the first match sets the code. No
        ' match gives 999.
        If sUnitMode <= 0 OrElse comDB.dbOpen(1) <= 0 Then
            If InStr(1, comDB.DBSet(1).connect, "moj", vbTextCompare) > 0 Then
                sUnitMode = 1
            ElseIf InStr(1, comDB.DBSet(1).connect, "norvotro", vbTextCompare) > 0 Then
                sUnitMode = 21
                ' Inside the norvotro branch these two names select unit 2; otherwise it stays 21.
                If InStr(1, comDB.DBSet(1).connect, "dgbasall", vbTextCompare) > 0 OrElse
                   InStr(1, comDB.DBSet(1).connect, "dgbassecure", vbTextCompare) > 0 Then
                    sUnitMode = 2
                End If
            ElseIf InStr(1, comDB.DBSet(1).connect, "edu", vbTextCompare) > 0 Then
                sUnitMode = 3
            ElseIf InStr(1, comDB.DBSet(1).connect, "taipei", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "tsis_db", vbTextCompare) > 0 Then
                sUnitMode = 5
            ElseIf InStr(1, comDB.DBSet(1).connect, "ncc", vbTextCompare) > 0 Then
                sUnitMode = 6
            ElseIf InStr(1, comDB.DBSet(1).connect, "mof", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "njs", vbTextCompare) > 0 Then
                sUnitMode = 7
            ElseIf InStr(1, comDB.DBSet(1).connect, "hb01", vbTextCompare) > 0 Then
                sUnitMode = 8

            ElseIf InStr(1, comDB.DBSet(1).connect, "mohw", vbTextCompare) > 0 Then
                sUnitMode = 9
            ElseIf InStr(1, comDB.DBSet(1).connect, "epa", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "10.0.99", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "10.0.98", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "10.0.1", vbTextCompare) > 0 Then
                sUnitMode = 10
            ElseIf InStr(1, comDB.DBSet(1).connect, "cla", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "mol", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "172.31.10", vbTextCompare) > 0 Then
                sUnitMode = 11
            ElseIf InStr(1, comDB.DBSet(1).connect, "micst", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "lantetra", vbTextCompare) > 0 Then
                sUnitMode = 12
            ElseIf InStr(1, comDB.DBSet(1).connect, "valvavex", vbTextCompare) > 0 Then
                sUnitMode = 13
            ElseIf InStr(1, comDB.DBSet(1).connect, "peltaro", vbTextCompare) > 0 Then
                sUnitMode = 14
            ElseIf InStr(1, comDB.DBSet(1).connect, "vacrs", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "10.0.5.102", vbTextCompare) > 0 Then
                sUnitMode = 15
            ElseIf InStr(1, comDB.DBSet(1).connect, "bli", vbTextCompare) > 0 Then
                sUnitMode = 16
            ElseIf InStr(1, comDB.DBSet(1).connect, "bom", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "bank", vbTextCompare) > 0 Then
                sUnitMode = 17
            ElseIf InStr(1, comDB.DBSet(1).connect, "exam", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "203.0.113.132", vbTextCompare) > 0 Then
                sUnitMode = 18
            ElseIf InStr(1, comDB.DBSet(1).connect, "mop", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "statisdb", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "mocs.", vbTextCompare) > 0 Then
                sUnitMode = 19
            ElseIf InStr(1, comDB.DBSet(1).connect, "203.0.113.104", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "172.18.11", vbTextCompare) > 0 Then
                ' Codes 19 and 20 can each be reached by two separate branches.
                sUnitMode = 19
            ElseIf InStr(1, comDB.DBSet(1).connect, "nfa", vbTextCompare) > 0 Then
                sUnitMode = 20
            ElseIf InStr(1, comDB.DBSet(1).connect, "10.102.1.40", vbTextCompare) > 0 Then
                sUnitMode = 20
            ElseIf InStr(1, comDB.DBSet(1).connect, "power", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "arape", vbTextCompare) > 0 Then
                sUnitMode = 22
            ElseIf (InStr(1, comDB.DBSet(1).connect, "audit", vbTextCompare) > 0 OrElse
                        InStr(1, comDB.DBSet(1).connect, "172.30.32", vbTextCompare) > 0 OrElse
                  InStr(1, comDB.DBSet(1).connect, "172.18.0", vbTextCompare) > 0 OrElse
                  InStr(1, comDB.DBSet(1).connect, "statsdb", vbTextCompare) > 0 OrElse
                  InStr(1, comDB.DBSet(1).connect, "dbsrvlab", vbTextCompare) > 0) Then
                sUnitMode = 25
            ElseIf InStr(1, comDB.DBSet(1).connect, "ticc", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "tcdd", vbTextCompare) > 0 Then
                sUnitMode = 30
            ElseIf InStr(1, comDB.DBSet(1).connect, "actdb", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "fsc", vbTextCompare) > 0 Then
                sUnitMode = 31
            ElseIf InStr(1, comDB.DBSet(1).connect, "dravoria", vbTextCompare) > 0 OrElse
                    InStr(1, comDB.DBSet(1).connect, "nlma", vbTextCompare) > 0 Then
                sUnitMode = 23
            ElseIf InStr(1, comDB.DBSet(1).connect, "cy.gov", vbTextCompare) > 0 OrElse
                         InStr(1, comDB.DBSet(1).connect, "cydb", vbTextCompare) > 0 Then
                sUnitMode = 32
            Else
                sUnitMode = 999 '未定義
            End If
            ' sCalrimexMode is only set to 1 here and never cleared, so a value from an earlier
            ' call stays.
            If (InStr(1, comDB.DBSet(1).connect, "devsrv.example", vbTextCompare) > 0 OrElse
                       InStr(1, comDB.DBSet(1).connect, "203.0.113.113", vbTextCompare) > 0 OrElse
                 InStr(1, comDB.DBSet(1).connect, "192.168.1", vbTextCompare) > 0 OrElse
                 InStr(1, comDB.DBSet(1).connect, "local", vbTextCompare) > 0 OrElse
                 InStr(1, comDB.DBSet(1).connect, "127.0.0.1", vbTextCompare) > 0) Then
                sCalrimexMode = 1
            End If
            ' Command options override the detected code. bom forces 17, and a positive umode
            ' replaces the code with its own value, whatever was matched above.
            If getCmdAssignInt("bom") > 0 Then
                sUnitMode = 17
            End If
            If getCmdAssignInt("umode") > 0 Then
                sUnitMode = getCmdAssignInt("umode")
            End If

            Select Case sUnitMode
                Case 17
                    If getCmdAssignInt("auto") = 0 AndAlso
                       getCmdAssignInt("autogen") = 0 Then
                        ' For unit 17 runs without auto or autogen, the idle timeout is set to 30
                        ' × tickBaseS, but only when no timeout is set yet.
                        If gIdleOut = 0 Then gIdleOut = 30 * comDB.tickBaseS
                    End If
                Case 18, 22     'xlsx
                    sDefXlsMk = 1
            End Select
        End If
    End Sub

    Public Shared Sub setCommInit()
        ' Any runtime error is recorded in sErrStr, and execution resumes at the next statement
        ' instead of stopping startup.
        On Error GoTo errExit
        setCommUnit()

        ' A calrimex option sets the flag even when setCommUnit did not.
        If getCmdAssignInt("calrimex") > 0 Then
            sCalrimexMode = 1
        End If
        sLogOutMk = 0

        If sUnitMode = 2 Then
            If getCmdAssignInt("INQ") = 0 Then
                ' For unit 2, INQ=1 is appended to sCommand unless an INQ option is already given.
                sCommand = sCommand & " INQ=1 "
            End If
        End If
        gLoginMk = 1

        Select Case sUnitMode   '取代goto defprog
            Case 2, 6
                ' The login check is skipped for AUTO or AUTOGEN runs, when dg or upwd is given,
                ' for user ids containing calrimex, and when snoLog is nonzero.
                If getCmdAssignInt("AUTO") = 0 AndAlso getCmdAssignInt("AUTOGEN") = 0 AndAlso
                   getInt(getCmdAssign("dg")) = 0 AndAlso
                   InStr(1, sUserid, "calrimex", CompareMethod.Text) = 0 AndAlso
                   getCmdAssignInt("upwd") = 0 Then
                    If snoLog = 0 Then
                        Select Case LCase(Microsoft.VisualBasic.Left(gPgmId, 2))
                            Case "sd"
                                ' UBound greater than 0 means at least two processes share this
                                ' executable's name. The later one ends the whole program.
                                If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
                                    End
                                End If
                                Select Case sUnitMode
                                    Case 1
                                    Case 2
                                        Dim wSql As String
                                        wSql = "select pgmid from " & sLogFile & " where  pgmid like '%login%' "
                                        wSql = wSql & " and (userid=N'" & Replace(sUserid, "'", "''") & "' or user_agent=N'" & Replace(sUserid, "'", "''") & "' "
                                        wSql = wSql & " or  userid=N'" & Replace(sorgUserid, "'", "''") & "' or user_agent=N'" & Replace(sorgUserid, "'", "''") & "' ) "
                                        ' A login record from today must exist for sUserid or
                                        ' sorgUserid, with an in-time set and no out-time. Single
                                        ' quotes in the user ids are doubled.
                                        wSql = wSql & " and indates=" & Format(sDate, "0") & " and intimes>0 and outtimes=0 "
                                        Dim tmin, tmax As Integer
                                        ' A logtm option narrows the in-time window. For 1405,
                                        ' tmax is 1420 and tmin is 1305. For 1455, tmax is 1515
                                        ' and tmin is 1435.
                                        If getInt(getCmdAssign("logtm")) > 0 Then
                                            tmin = getInt(getCmdAssign("logtm"))
                                            tmax = tmin + 15
                                            If tmin Mod 100 >= 50 Then
                                                tmax = tmin + 60
                                            Else
                                                tmax = tmin + 15
                                            End If
                                            If tmin Mod 100 < 10 Then
                                                tmin = tmin - 100
                                            Else
                                                tmin = tmin - 20
                                            End If
                                            wSql = wSql & " and intimes between " & Format(tmin, "0") & " and " & Format(tmax, "0")
                                        End If
                                        ' If the query finds no matching login record, the form
                                        ' timer is stopped, a message is shown, and the program
                                        ' ends.
                                        If Not comDB.tableOpen(1, 71, wSql, "") Then
                                            If Not IsNothing(curForm) Then
                                                curForm.frmTimer.Enabled = False
                                            End If
                                            MsgBox("非正常登入，本功能將自動結束 (" & gPgmNm & ")")
                                            End
                                        End If
                                    Case 3, 4, 18
                                        If Not comDB.tableOpen(1, 71, "select userid from std10 where userid=N'" & Replace(sUserid, "'", "''") & "' and errcnt=0 ", "") Then
                                            If Not IsNothing(curForm) Then
                                                curForm.frmTimer.Enabled = False
                                            End If
                                            MsgBox("非合法使用者，本功能將自動結束 (" & gPgmNm & ")")
                                            End
                                        End If
                                End Select
                        End Select
                    End If
                End If
        End Select
        Exit Sub
errExit:
        sErrStr = Err.Description
        Resume Next
    End Sub

    Public Shared Function getHtmlText(ByVal lSou As String) As String
        ' "$$" becomes "&" before entities are decoded, so "$$lt;" also yields "<"; "&amp;" is
        ' decoded before "&lt;" and "&gt;", so "&amp;lt;" ends as "<".
        lSou = getReplace(lSou, "$$", "&")
        lSou = getReplace(lSou, "&amp;", "&")
        lSou = getReplace(lSou, "&lt;", "<")
        lSou = getReplace(lSou, "&gt;", ">")
        lSou = setChangeUnicode(lSou)
        getHtmlText = lSou
    End Function

    ''' <summary>
    ''' This splits lSou on lTag but ignores lTag inside double quotes, and drops the quote
    ''' characters. For a,"b,c",d with tag ",", the parts are a, b,c and d. lSou is ByRef, so the
    ''' caller's string gets the $cr2$ change.
    ''' </summary>
    Public Shared Sub getSplit(ByRef lSou As String, ByRef lTag As String, ByRef lRtn As String())
        Dim winStr As New Text.StringBuilder
        Dim quoteMk As Integer
        Dim parkedCnt As Integer
        With winStr
            Dim ii As Integer
            Dim tmpChar As String
            lSou = getReplace(lSou, "$cr2$", "$cr$") '' 2017.12.26
            For ii = 1 To Len(lSou)
                tmpChar = Mid(lSou, ii, 1)
                If tmpChar = """" Then
                    If quoteMk = 0 Then
                        quoteMk = 1
                    Else
                        quoteMk = 0
                    End If
                ElseIf tmpChar = lTag Then
                    If quoteMk = 0 Then
                        .Append(Mid(lSou, ii, 1))
                    Else
                        ' Quoted separators are parked as "$#" so that Split passes over them.
                        ' They are put back as lTag after the split.
                        .Append("$#")
                        parkedCnt += 1
                    End If
                Else
                    .Append(Mid(lSou, ii, 1))
                End If
            Next
            lRtn = Split(winStr.ToString, lTag, , CompareMethod.Text)
            If parkedCnt > 0 Then
                For ii = 0 To lRtn.Length - 1
                    lRtn(ii) = Replace(lRtn(ii), "$#", lTag)
                Next
            End If
        End With
    End Sub

    Public Shared Function isNumeric2(ByVal lSou As String) As Integer
        ' The Boolean result is converted to Integer, so numeric text gives -1 and any other text
        ' gives 0. Spaces are removed before the test, so "1 000" counts as numeric.
        isNumeric2 = IsNumeric(Replace(lSou, " ", ""))
    End Function

End Class
