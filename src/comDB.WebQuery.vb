' Sends query parameters and byte arrays to a web endpoint by HTTP POST and returns the response
' text, with a separate query-string path for endpoints whose connect string contains ".jsp".
' webQuery builds the URL from session globals and a body of " pN=" and " cN=" pairs, then reads
' the reply while blanking control characters. It adds each call's timing and sizes to the shared
' gQ totals, and turns WAF rejection pages into "" and request failures into an "#err#='...'"
' string. The gBcp fields are shared state that bcpInit resets and bcpGenFile reads. Only bcpInit
' creates gBcpBuf and gBcpSqlBuf, so both stay Nothing until it runs. Option Compare Text makes
' InStr and string comparisons in this file case-insensitive by default.
Option Compare Text
Imports System.IO
Imports System.Net
Imports System.Threading

Partial Public Class comDB
    ''' <summary>
    ''' Counts WAF rejection pages. The first nine each mail and show a message, and the count wraps
    ''' back at 10000 so that burst can recur.
    ''' </summary>
    Public Shared gWapCnt As Integer
    ''' <summary>
    ''' Counts 400, 403 and 404 failures. A mail goes out only while this is below 5, so only the
    ''' first four send one.
    ''' </summary>
    Public Shared gWebErrCnt As Integer
    Public Shared gBcpTotCnt As Long
    Public Shared gBcpBlockCnt As Integer
    Public Shared gBcpBlockMax As Integer
    Public Shared gBcpErrCnt As Integer
    Public Shared gBcpDelCnt As Integer
    Public Shared gBcpMark As Integer
    Public Shared gBcpUniCode As Integer
    Public Shared gBcpSvrName As String
    Public Shared gBcpDBName As String
    Public Shared gBcpUpdateSql As String
    Public Shared gBcpPath As String
    Public Shared gBCPLen As Integer
    Public Shared gBCPTable As String
    Public Shared gBcpDb As Integer
    Public Shared gBcpKey As String
    Public Shared gBcpBuf As System.Text.StringBuilder
    Public Shared gBcpSqlBuf As System.Text.StringBuilder
    Public Shared gBcpPreSql As String
    Public Shared gBcpWrite As Integer
    ''' <summary> 錯誤訊息log檔 </summary>
    Public Shared sErrLogFile As String

    ''' <summary>
    ''' Totals added on every successful webQuery: elapsed seconds, body string length sent and
    ''' response characters received.
    ''' </summary>
    Public Shared gQTotUpLen As Long, gQTotDownLen As Long, gQTotTime As Double
    ''' <summary>
    ''' The gQMax fields add up only calls slower than 60 seconds. The gQBig fields keep the slowest
    ''' call's seconds, its first parameter, its time of day as an HHmmss number and its combined
    ''' length.
    ''' </summary>
    Public Shared gQTotCount As Long, gQMaxCount As Long, gQMaxLen As Long, gQMaxTime As Double, gQBigTime As Double, gQBigNow As Double
    Public Shared gQBigLen As Double, gQBigSql As String

    ''' <summary>
    ''' Elements 0 to 2 let a first parameter through before login; elements 5 and 6 block one while
    ''' gLoginMk is at most 1.
    ''' </summary>
    Public Shared sPassParm(20) As String
    ''' <summary>
    ''' Prefixes placed in p0 ahead of the total length and the text length.
    ''' </summary>
    Public Shared gDBPCon1, gDBPCon2 As String

    Public Shared gBcpFileType As Integer
    ''' <summary>
    ''' A positive value drops gBcpBlockMax to 5 outside mode 3. It is set only when BCPDUP is
    ''' given, so otherwise the prior value stays.
    ''' </summary>
    Public Shared gBCPDup As Integer
    ''' <summary>
    ''' Set only when BCPBUF gives a positive number; otherwise it keeps its previous value.
    ''' </summary>
    Public Shared gBcpBufLen As Integer
    ''' <summary>
    ''' bcpInit sets this to 1000 only when sUnitMode is 1; in any other mode it is left as it was.
    ''' </summary>
    Public Shared gBcpBatchSize As Integer

    ''' <summary>
    ''' Web 方式傳送字串與接受傳回的字串
    ''' </summary>
    ''' <param name="lUrl">傳遞位置</param>
    ''' <param name="lData">傳送資料</param>
    ''' <param name="lContentType">傳送編碼即 ContentType</param>
    Public Shared Function webQueryPost(lUrl As String, lData As String, lContentType As String) As String
        ' Any failure, including a non-success status that GetResponse raises, is logged and the
        ' exception text is returned in place of a body. sErrStr gets the same text.
        Try
            Dim xWebRequest As System.Net.WebRequest
            Dim xByte() As Byte
            xWebRequest = System.Net.WebRequest.Create(lUrl)
            xWebRequest.UseDefaultCredentials = True
            xWebRequest.Credentials = System.Net.CredentialCache.DefaultCredentials
            xWebRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials

            ' 360000 ms is six minutes.
            xWebRequest.Timeout = 360000
            ' The body is UTF-8, and ContentLength must equal this byte count before the request
            ' stream is written.
            xByte = System.Text.Encoding.UTF8.GetBytes(lData)
            xWebRequest.Method = "POST"
            xWebRequest.ContentType = lContentType

            xWebRequest.ContentLength = xByte.Length
            xWebRequest.GetRequestStream().Write(xByte, 0, xByte.Length)
            ' The reply is decoded as UTF-8 whatever charset the server declares.
            Dim xReader As New IO.StreamReader(xWebRequest.GetResponse().GetResponseStream, System.Text.Encoding.UTF8)
            Dim xData As String
            xData = xReader.ReadToEnd
            xReader.Close()
            Return xData
        Catch ex As Exception
            writeLog("webQueryPost 錯誤 > " & lUrl & ">" & Err.Description)
            sErrStr = ex.ToString
            Return ex.ToString
        End Try
    End Function


    ''' <summary>執行web端指令</summary>
    ''' <param name="lDb">連接資料庫編號</param>
    ''' <param name="lSysid">執行結果不包含訊息(1),執行結果包含MsgBox訊息(0),只回傳結果(2),只執行(3)</param>
    ''' <param name="lSouParm">傳入參數</param>
    ''' <param name="lSouByte">傳入Byte()</param>
    Public Shared Function webQuery(lDb As Integer, lSysid As Integer, lSouParm() As String, lSouByte()() As Byte) As String

        Dim xUrl As String
        Dim xParmData As String
        Dim xRtnStr As String
        Dim xPgmId As String
        Dim xBDateTime, xADateTime As Date
        Dim xP As Integer, xC As Integer
        Dim xTimeOut As Integer

        Dim xServerDateTime As Integer
        Dim xAllLen As Integer, xRetry As Integer
        Dim xTextLen As Integer
        ' The replaced program id is cached once in gPgmId2 and reused afterwards; a later change
        ' to gPgmId does not refresh it.
        If Len(gPgmId2) = 0 Then
            gPgmId2 = getReplaceID(gPgmId)
        End If

        xPgmId = gPgmId2
        xTimeOut = DBTimeOut
        Dim xBuf As New System.Text.StringBuilder
        ' Before login, with lSysid 1, a non-empty first parameter returns "" unless it contains
        ' sLogFile or one of sPassParm 0 to 2. An empty first parameter always passes.
        If gLoginMk = 0 And lSysid = 1 Then
            If Len(lSouParm(1)) > 0 Then
                Dim xDrop As Boolean = True
                If InStr(lSouParm(1), sLogFile, CompareMethod.Text) > 0 Then
                    xDrop = False
                End If
                If xDrop Then
                    For xK As Integer = 0 To 2
                        If InStr(lSouParm(1), sPassParm(xK), CompareMethod.Text) > 0 Then
                            xDrop = False
                            Exit For
                        End If
                    Next
                    If xDrop Then
                        Return ""
                    End If
                End If
            End If
        End If

        ' Throttle. The call counter restarts whenever the value taken from the current second
        ' divided by 10 changes, and reaching gXmlMaxSession makes the call sleep.
        If gXmlMaxSession > 0 Then
            sOpenTime2 = Format(Now, "ss") / 10
            If sOpenTime <> sOpenTime2 Then
                sOpenTime = sOpenTime2
                sOpenCnt = 0
            End If
            sOpenCnt += 1
            If sOpenCnt >= gXmlMaxSession Then
                Dim xDelay As Single
                xDelay = 0.1
                gXmlMissHit += 1
                If gXmlMissHit Mod 2 = 1 Then
                    xDelay = xDelay + 0.2
                End If
                ' Base delay 0.1. Add 0.2 on every odd miss and 0.2 more if still inside the
                ' previous window: a first miss inside the window gives 0.1+0.2+0.2=0.5.
                If gXmlPrvTick > Now.Ticks Then
                    xDelay = xDelay + 0.2
                End If
                setSleep(xDelay)
                ' 20*1000*300 = 6,000,000 ticks of 100 ns, a window of 0.6 seconds.
                gXmlPrvTick = Now.Ticks + 20 * 1000 * 300
            End If
        End If

        ' Jsp endpoints leave here, before the timing, timeout and sPassParm 5/6 checks below and
        ' before the error handler is armed.
        If InStr(DBSet(lDb).connect, ".jsp", CompareMethod.Text) > 0 Then
            DBSet(lDb).jspMk = 1
            Return webQueryJsp(lDb, lSysid, lSouParm, lSouByte)
        End If

        ' Errors from here on go to L1. Errors in the throttle code above reach the caller.
        On Error GoTo L1
        xBDateTime = DateTime.Now
        sHMSCounter += 1
        xTimeOut = getTimeOut(xTimeOut)
        ' A nonzero checkSetTimeout result replaces the computed timeout with 120 seconds.
        If checkSetTimeout(lSouParm(1)) <> 0 Then
            xTimeOut = 120
        End If

        '暫時
        If InStr(1, DBSet(1).connect, ".ey", CompareMethod.Text) > 0 Then
            If InStr(1, xPgmId, "garvavan") < 0 Or InStr(1, xPgmId, "sql") < 0 Then
                xPgmId = "lg4100i"
            End If
        End If
        ' Returns "" with no log when, before or just at login, the first parameter contains
        ' sPassParm 5 or 6.
        If Len(lSouParm(1)) > 0 AndAlso gLoginMk <= 1 Then
            If InStr(1, lSouParm(1), sPassParm(5), CompareMethod.Text) > 0 Or InStr(1, lSouParm(1), sPassParm(6), CompareMethod.Text) > 0 Then
                Return ""
            End If
        End If
        '暫時
        If sServerDate > 0 Then
            ' With sServerDate off, 99999999 is sent instead of a server time.
            xServerDateTime = getServerDateTime()
        Else
            xServerDateTime = 99999999
        End If
        ' A non-positive server time falls back to the local clock, so 14:05:09 gives 140509.
        If xServerDateTime <= 0 Then
            xServerDateTime = Format(Now, "HHmmss")
        End If

        ' Index 0 is overwritten on every call, so whatever the caller put there is ignored. It
        ' carries tm, dt and qxe, then the two lengths, and is then passed through getQxeEncode.
        lSouParm(0) = " tm=" & Format(xServerDateTime, "")
        lSouParm(0) &= " dt=" & Format(sDate, "")
        lSouParm(0) &= " qxe=" & sQxeDef2



        ' Index 0 of both arrays is left out of the lengths. Parameters "abc" and "de" plus one
        ' 10-byte array give ccr2=5 and ccr=15.
        For xP = 1 To lSouParm.Length - 1
            xAllLen += Len(lSouParm(xP))
        Next
        xTextLen = xAllLen
        For xC = 1 To lSouByte.Length - 1
            xAllLen += lSouByte(xC).Length
        Next
        xUrl = DBSet(lDb).connect & "?sys=" & Format(lSysid, "") & "&post=1"

        ' tm is sent offset by 168888, so 140509 goes out as 309397.
        xUrl = xUrl & "&sr=" & sUserid & "&sp=" & xPgmId & "&sdb=" & Format(lDb, "") & "&tmo=" & Format(xTimeOut, "") _
            & "&sf=" & gPgmFunid & "&ver=" & Format(sServerVer, "") & "&ccr=" & Format(xAllLen, "") & "&ccr2=" & Format(xTextLen, "") & "&dcr=" & Format(sServerCer, "") _
        & "&tm=" & Format(xServerDateTime + 168888, "") & "&su=" & sUserOrg & "&conn=" & Format(sUnitMode, "")

        ' xBuf holds the request body first and is cleared again to hold the response.
        xBuf.Clear()
        lSouParm(0) = lSouParm(0) & gDBPCon1 & Format(xAllLen, "")
        lSouParm(0) = lSouParm(0) & gDBPCon2 & Format(xTextLen, "")
        lSouParm(0) = getQxeEncode(21, lSouParm(0))
        xP = 0
        ' Every parameter from p0 on is appended, but bytes start at c1. Each value goes through
        ' encodeText(1, ...).
        Do While xP <= lSouParm.Length - 1
            xBuf.Append(" p").Append(Format(xP, "")).Append("=").Append(encodeText(1, lSouParm(xP)))
            xP += 1
        Loop
        xC = 1
        Do While xC <= lSouByte.Length - 1
            xBuf.Append(" c").Append(Format(xC, "")).Append("=").Append(encodeText(1, lSouByte(xC)))
            xC += 1
        Loop
        ' The callback is process-wide and stays installed for all later requests. It accepts a
        ' certificate only when there are no policy errors.
        If InStr(1, DBSet(lDb).connect, "https") > 0 Then
            ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate
        End If
        Dim xWebRequest As System.Net.WebRequest
        Dim xByte() As Byte
' The L1 handler resumes here on error 500 and sends the request again.
L0:
        ' A fresh request object is built on each attempt, since a WebRequest whose stream was
        ' already written cannot be sent again.
        xWebRequest = System.Net.WebRequest.Create(xUrl)
        xWebRequest.UseDefaultCredentials = True
        xWebRequest.Proxy.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        xWebRequest.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials
        ' Server version 1 or lower gets the body passed through changeParm(1, ...).
        If sServerVer <= 1 Then
            xParmData = changeParm(1, xBuf.ToString)
        Else
            xParmData = xBuf.ToString
        End If
        ' The body uses the system default encoding while the reply is read as UTF-8.
        xByte = System.Text.Encoding.Default.GetBytes(xParmData)
        ' Seconds become milliseconds plus a 5-second margin: 120 gives 125000 ms. A first
        ' parameter naming gV01File without ".ver" gets a flat 60 seconds.
        xWebRequest.Timeout = xTimeOut * 1000 + 5000
        If InStr(1, lSouParm(1), gV01File, CompareMethod.Text) > 0 Then
            If InStr(1, lSouParm(1), ".ver", CompareMethod.Text) = 0 Then
                xWebRequest.Timeout = 60 * 1000
            End If
        End If


        xWebRequest.Method = "POST"
        xWebRequest.ContentType = "application/x-www-form-urlencoded"
        xWebRequest.ContentLength = xByte.Length
        xWebRequest.GetRequestStream().Write(xByte, 0, xByte.Length)
        Dim xI As Integer, xErr As String


        ' Read one character at a time so control codes can be replaced. Tab, LF and CR (9, 10,
        ' 13) are kept and the rest of 0 to 31 become spaces.
        Dim xReader As New IO.StreamReader(xWebRequest.GetResponse().GetResponseStream, System.Text.Encoding.UTF8)
        xBuf.Clear()
        Do While Not xReader.EndOfStream
            xI = xReader.Read
            Select Case xI
                Case 0 To 8, 11, 12, 14 To 31
                    xI = 32
            End Select
            xBuf.Append(ChrW(xI))
        Loop
        xReader.Close()
        xByte = Nothing
        xWebRequest = Nothing

        xADateTime = DateTime.Now
        ' xServerDateTime is reused as elapsed seconds. Storing into an Integer rounds half to
        ' even, so 61.5 gives 62.
        xServerDateTime = New TimeSpan(xADateTime.Ticks - xBDateTime.Ticks).TotalSeconds
        gQTotTime += xServerDateTime
        gQTotCount += 1
        gQTotUpLen += Len(xParmData)
        gQTotDownLen += xBuf.Length
        ' The 20-minute mail is nested inside the new-record check, so it fires only when a call
        ' over 1200 seconds is also the slowest so far, and only for sdr700r or sdsql.
        If xServerDateTime > 60 Then
            gQMaxTime += xServerDateTime
            gQMaxCount += 1
            gQMaxLen += (xBuf.Length + Len(xParmData))
            If xServerDateTime > gQBigTime Then
                gQBigTime = xServerDateTime
                gQBigSql = lSouParm(1)
                gQBigNow = Format(Now, "HHmmss")
                gQBigLen = xBuf.Length + Len(xParmData)
                If xServerDateTime > 1200 Then
                    Select Case LCase(gPgmId)
                        Case "sdr700r", "sdsql"
                            Dim xText As String = "反應效率超過20分鐘=" & Format(xServerDateTime, "") & " 秒 funid=" & gPgmFunid & " SQL=[" & lSouParm(1) & "]  資料=" & Format(xBuf.Length, "")
                            writeLog(xText)
                            comMail.insertMail(0, sUserMail, sUserName,
                                            "support@vendor.example", "",
                                            "反應效率超過20分鐘",
                                            Format(xBDateTime, "HH:mm:ss") & ":" & Format(xADateTime, "HH:mm:ss") & " > timeout:" & Format(getTimeOut(DBTimeOut), "") & ">" & sUserid _
                                            & " " & xText & sRtnMark & getVer(), "")
                            ' In unit mode 1, a second mail goes to another list when the first
                            ' connection contains "mojst1".
                            Select Case sUnitMode
                                Case 1
                                    If InStr(1, DBSet(1).connect, "mojst1") > 0 Then
                                        comMail.insertMail(0, sUserMail, sUserName,
                                            "ops1@mail.agency.example;ops2@mail.agency.example", "",
                                            "反應效率超過20分鐘",
                                            Format(xBDateTime, "HH:mm:ss") & ":" & Format(xADateTime, "HH:mm:ss") & " >" & sUserid _
                                            & " " & xText & sRtnMark & getVer(), "")
                                    End If
                            End Select

                    End Select

                End If
            End If
        End If
        ' A reply containing either rejection-page marker is replaced by "", so callers see an
        ' empty result instead of the page.
        xRtnStr = xBuf.ToString
        '處理Waf
        If InStr(1, xRtnStr, "<title>Request Rejected", CompareMethod.Text) > 0 _
            Or InStr(1, xRtnStr, "<br>Your support ID is:", CompareMethod.Text) > 0 Then
            gWapCnt += 1
            ' The message and mail go out for the first nine rejections; after the counter wraps
            ' at 10000 it restarts from 1.
            If gWapCnt < 10 OrElse gWapCnt Mod 10000 = 1 Then
                comMail.insertMail(0, sSmtpMail, sSmtpName, "support@vendor.example", "", "該交易已被 WAF 阻擋", lSouParm(1) & " :" & lSouParm(2) & "  >> " & xRtnStr & sRtnMark & getVer(), "")
                sysStdMsg("E000", "該交易已被 WAF 阻擋, 請紀錄本畫面內容並通知系統維護人員" & sRtnMark & xRtnStr)
                If gSPLogMark = 0 Then
                    writeLog("該交易已被 WAF 阻擋(錯誤),Parm:" & lSouParm(1) & " :" & lSouParm(2) & "  >> " & xRtnStr)
                End If
            Else
                ' Replies naming PGMPARM.INI or sUnit.DefOption add a second count for the same
                ' rejection.
                If InStr(1, xRtnStr, "PGMPARM.INI") > 0 _
                    OrElse InStr(1, xRtnStr, "sUnit.DefOption") > 0 Then
                    gWapCnt += 1
                End If
                If gWapCnt >= 10000 Then
                    gWapCnt = gWapCnt Mod 10000
                End If
            End If
            xRtnStr = ""
        End If
        Return xRtnStr

L1:
        ' L1 also catches errors raised after the reply was read, such as in the mail calls.
        xErr = Err.Description
        ' The error log name is picked once from getRandom(7) and kept in the shared field for the
        ' whole process.
        If Len(sErrLogFile) = 0 Then
            sErrLogFile = getRandom(7) & ".log"
        End If
        comIO.writeFileText(8, sErrLogFile, "WebQuery錯誤:" & lSouParm(1) & " :" & lSouParm(2) & "  >> " & xErr, -1)
        ' The match is on "500" anywhere in the message. With xRetry counting 1, 2, 3, two retries
        ' follow short sleeps and the third failure goes to L2, which skips the log at the end.
        If InStr(xErr, "500", CompareMethod.Text) > 0 Then
            xRetry += 1
            Thread.Sleep(xRetry)
            If xRetry > 2 Then
                GoTo L2
            Else
                ' The retry sends the same URL and body. xBDateTime is not reset, so elapsed time
                ' includes failed attempts.
                Err.Clear()
                Resume L0
            End If
        ElseIf InStr(xErr, "400", CompareMethod.Text) > 0 Or InStr(xErr, "404", CompareMethod.Text) > 0 _
            Or InStr(xErr, "403", CompareMethod.Text) > 0 Then
            ' The status codes are matched as substrings of the message. The mail carries the URL
            ' and the full body.
            gWebErrCnt += 1
            If gWebErrCnt < 5 Then
                comMail.insertMail(0, sSmtpMail, sSmtpName, "support@vendor.example", "", "WebQuery錯誤(40?)",
                           DBSet(lDb).connect & ":" & xErr & vbCrLf & xUrl & vbCrLf & xParmData, "")
            End If
        ElseIf InStr(xErr, "逾時", CompareMethod.Text) > 0 Then
            ' "逾時" matches the timeout message; the user sees the timeout setting and the first
            ' parameter.
            sysStdMsg("E000", xErr & ":" & Format(xTimeOut, "") & ">" & Format(New TimeSpan(xADateTime.Ticks - xBDateTime.Ticks).TotalSeconds, "") & vbCrLf & DBSet(1).connect & vbCrLf & lSouParm(1))
        End If
        ' Failures matched as 40x or timeout, and any other failure, are logged here. The third
        ' 500 failure jumped past this to L2.
        If gSPLogMark = 0 Then
            writeLog("WebQuery錯誤:" & DBSet(lDb).connect & ":" & lSouParm(1) & " :" & lSouParm(2) & "  >> " & xErr)
        End If
L2:
        Thread.Sleep(1)
        ' Callers recognise failure by the "#err#=" prefix; webQueryJsp returns the same shape.
        Return "#err#='" & xErr & "'"
    End Function

    ''' <summary>
    ''' Used by webQuery for https connections. It returns True only when SslPolicyErrors is None,
    ''' matching the default outcome.
    ''' </summary>
    Public Shared Function ValidateServerCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Swaps SQL words and symbols for $ tokens before they are placed in the URL. Words with
    ''' spaces are replaced first, so "select a from t where x=1" becomes "$sel$a$frm$t$whr$x=1".
    ''' </summary>
    Public Shared Function getJspConvertSql(lOrg As String) As String
        lOrg = getReplace(lOrg, "insert ", "$ins$")
        lOrg = getReplace(lOrg, "update ", "$upd$")
        lOrg = getReplace(lOrg, "delete ", "$del$")
        lOrg = getReplace(lOrg, "drop ", "$drp$")
        lOrg = getReplace(lOrg, "truncate ", "$tru$")
        lOrg = getReplace(lOrg, "create ", "$crt$")
        lOrg = getReplace(lOrg, "alter ", "$atr$")
        lOrg = getReplace(lOrg, "dump ", "$dmp$")
        ' " into " needs spaces on both sides, so "insert into" becomes "$ins$" followed by "into
        ' ", which is left unchanged.
        lOrg = getReplace(lOrg, " into ", "$ito$")
        lOrg = getReplace(lOrg, "sysobjects", "$sobj$")

        lOrg = getReplace(lOrg, "select ", "$sel$")
        lOrg = getReplace(lOrg, " where ", "$whr$")
        lOrg = getReplace(lOrg, " join ", "$jin$")
        lOrg = getReplace(lOrg, " from ", "$frm$")
        lOrg = getReplace(lOrg, " table ", "$tbl$")
        lOrg = getReplace(lOrg, " view ", "$viw$")
        lOrg = getReplace(lOrg, " and ", "$ad$")
        lOrg = getReplace(lOrg, " or ", "$rr$")
        lOrg = getReplace(lOrg, " like ", "$lik$")
        lOrg = getReplace(lOrg, " order ", "$ord$")
        lOrg = getReplace(lOrg, " values ", "$val$")
        lOrg = getReplace(lOrg, " between ", "$btw$")
        ' "having" and "group" have no surrounding spaces, so they also match inside names:
        ' "groupid" becomes "$grp$id".
        lOrg = getReplace(lOrg, "having", "$hav$")
        lOrg = getReplace(lOrg, "group", "$grp$")

        ' Replaced after the keywords, so the $ tokens added above contain no angle brackets to be
        ' rewritten.
        lOrg = getReplace(lOrg, "<", "$sml$")
        lOrg = getReplace(lOrg, ">", "$big$")

        ' In a URL query a literal + is read as a space; webQueryJsp URL-encodes the result.
        lOrg = getReplace(lOrg, "+", "$p$")

        Return lOrg
    End Function
    ''' <summary>
    ''' Sends everything in the URL query with an empty POST body. Errors return the exception text
    ''' without logging.
    ''' </summary>
    Public Shared Function webQueryJsp(lDb As Integer, lSysid As Integer, lSouParm() As String, lSouByte()() As Byte) As String

        Dim xUrl As String
        Dim xParmData As String
        Dim xRtnStr As String
        xParmData = ""
        Try
            ' parm1 carries lSouParm(2) and parm2 carries lSouParm(1); only these two go through
            ' getJspConvertSql, and parm3 is just trimmed.
            xUrl = DBSet(lDb).connect & "?sys=" & Format(lSysid, "")

            '替代
            xUrl = xUrl & "&parm1=" & WebUtility.UrlEncode(getJspConvertSql(lSouParm(2)))
            ' UrlEncode turns the remaining spaces into + and the $ tokens into %24 sequences.
            xUrl = xUrl & "&parm2=" & WebUtility.UrlEncode(getJspConvertSql(lSouParm(1)))
            xUrl = xUrl & "&parm3=" & WebUtility.UrlEncode(Trim(lSouParm(3)))
            xUrl = xUrl & "&pgmid=" & gPgmId
            xUrl = xUrl & "&utf=1"
            xUrl = xUrl & "&dbuserid=" & sUserid
            xUrl = xUrl & "&post=1"
            ' Two random characters make each URL different between calls.
            xUrl = xUrl & "&rnd=" & getRandom(2)
            Dim xWebRequest As System.Net.WebRequest
            Dim xByte() As Byte
            xWebRequest = System.Net.WebRequest.Create(xUrl)
            ' xParmData is still "", so ContentLength is 0.
            xByte = System.Text.Encoding.Default.GetBytes(xParmData)
            ' This overwrites the user's clipboard. Windows Forms clipboard access needs an STA
            ' thread, so other threads (executeSqlSelf) skip it.
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then Clipboard.SetText(xUrl)
            xWebRequest.Method = "POST"
            xWebRequest.ContentType = "application/x-www-form-urlencoded"
            xWebRequest.ContentLength = xByte.Length
            xWebRequest.GetRequestStream().Write(xByte, 0, xByte.Length)
            ' Unlike webQuery, the reply here is decoded with the system default encoding.
            Dim xReader As New IO.StreamReader(xWebRequest.GetResponse().GetResponseStream, System.Text.Encoding.Default)
            xRtnStr = xReader.ReadToEnd
            xReader.Close()
            xByte = Nothing
            xWebRequest = Nothing
            Return xRtnStr
        Catch ex As Exception
            ' ex.ToString includes the stack trace, not just the message.
            Return "#err#='" & ex.ToString & "'"
        End Try
    End Function

    ''' <summary>
    ''' Does nothing while gSPLogMark is nonzero. It shows a message only when DBshowMsg and
    ''' sshowMsg are both 0, logs when sshowMsg is 2, and otherwise drops the message.
    ''' </summary>
    Public Shared Sub showDBMessage(lMessage As String)
        If gSPLogMark = 0 Then
            If DBshowMsg = 0 AndAlso sshowMsg = 0 Then
                sysStdMsg("E", lMessage)
            ElseIf sshowMsg = 2 Then
                writeLogItem(lMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the database index and then runs the full reset.
    ''' </summary>
    Public Shared Sub bcpInit(lDB As Integer)
        gBcpDb = lDB
        bcpInit()
    End Sub
    ''' <summary>
    ''' Resets all shared gBcp state; an index of 0 falls back to connection 1.
    ''' </summary>
    Public Shared Sub bcpInit()
        Dim xConn As String
        If gBcpDb = 0 Then
            gBcpDb = 1
        End If
        xConn = DBSet(gBcpDb).connect
        ' Semicolons become spaces so getCmdItem can look up "source" and "catalog" in the
        ' connection string.
        xConn = getReplace(xConn, ";", " ")

        gBcpWrite = -1
        gBcpMark = 0
        gBCPTable = ""
        gBCPLen = 0
        gBcpUniCode = 0
        gBcpUpdateSql = ""
        Select Case sUnitMode
            Case 1
                gBcpBatchSize = 1000
        End Select

        ' Command assignments override values from the connection string.
        gBcpSvrName = Trim(getCmdAssign("BCPSVR"))
        gBcpDBName = Trim(getCmdAssign("BCPDB"))
        gBcpPath = Trim(getCmdAssign("BCPPATH"))
        If Len(getCmdAssign("BCPDUP")) > 0 Then
            gBCPDup = Val(getCmdAssign("BCPDUP"))
        End If
        If Val(getCmdAssign("BCPBUF")) > 0 Then
            gBcpBufLen = Val(getCmdAssign("BCPBUF"))
        End If
        ' A path without a trailing backslash gets one: "C:\bcp" becomes "C:\bcp\".
        If Len(gBcpPath) > 0 AndAlso rightText(gBcpPath, 1) <> "\" Then
            gBcpPath = gBcpPath & "\"
        End If
        ' An explicit BCPSVR always sets gBcpMark to 1. Otherwise BCPMK decides, and mode 3 forces
        ' 1 if it is still 0.
        If Len(gBcpSvrName) > 0 Then
            gBcpMark = 1
        Else
            gBcpSvrName = getCmdItem("source", xConn)
            If Len(getCmdAssign("BCPMK")) > 0 Then
                gBcpMark = Val(getCmdAssign("BCPMK"))
            End If
            If gBcpMark = 0 AndAlso DBSet(gBcpDb).mode = 3 Then
                gBcpMark = 1
            End If
        End If
        If Len(gBcpDBName) = 0 Then
            gBcpDBName = getCmdItem("catalog", xConn)
        End If
        ' Mode 3 uses file type 8 with block max 5. Other modes use type 1 with block max 20, or 5
        ' when gBCPDup is positive.
        Select Case DBSet(gBcpDb).mode
            Case 3
                gBcpFileType = 8
                gBcpBlockMax = 5
            Case Else
                gBcpFileType = 1
                gBcpBlockMax = 10
                If gBCPDup > 0 Then
                    gBcpBlockMax = 5
                Else
                    gBcpBlockMax = 20
                End If
        End Select
        ' Counters and keys go back to zero on every init.
        gBcpKey = ""
        gBcpPreSql = ""
        gBcpTotCnt = 0
        gBcpBlockCnt = 0
        gBcpErrCnt = 0
        gBcpDelCnt = 0

        ' New builders drop anything buffered by an earlier run.
        gBcpBuf = New System.Text.StringBuilder
        gBcpSqlBuf = New System.Text.StringBuilder
    End Sub
    ''' <summary>
    ''' Uses table index 91 by default.
    ''' </summary>
    Public Shared Function bcpGenFile(lTableNm As String, lSouFile As String, lSql As String) As String
        Return bcpGenFile(91, lTableNm, lSouFile, lSql)
    End Function
    ''' <summary>
    ''' A non-empty lSql runs first and is kept in gBcpPreSql. The database index falls back to 1
    ''' even if bcpInit never ran.
    ''' </summary>
    Public Shared Function bcpGenFile(lIdx As Integer, lTableNm As String, lSouFile As String, lSql As String) As String
        gBcpPreSql = lSql
        If Len(gBcpPreSql) > 0 Then
            executeSql(gBcpPreSql)
        End If
        If gBcpDb = 0 Then
            gBcpDb = 1
        End If
        ' "top (0)" with "where 0=1" returns no rows, only the column layout.
        tableOpen(gBcpDb, lIdx, "select top (0) * from " & lTableNm & " where 0=1", lTableNm)
        ' The source of table index lIdx from tableGetSource, plus the table name and file, go to
        ' another bcpGenFile overload.
        Return bcpGenFile(tableGetSource(lIdx), lTableNm, lSouFile)
    End Function

End Class
