' Queues and sends e-mail for the application. Outgoing messages are written as header rows to
' stn11 and base64 attachment rows to stn12, which share a senddt/sendtime/sendseq key. They are
' then either sent at once over SMTP with System.Net.Mail or, when comDB.DBSet(1).mode is 3,
' handed to comDB.webQuery instead of being sent locally. mailInit loads the SMTP host, port and
' sender addresses into shared fields from std10 rows whose userid begins with sys, and both
' sendMail3 and insertMail call it before doing anything else. Address strings pass through the
' code as semicolon lists that may hold "name(address)" entries, "#cc#"/"#bcc#" markers and
' "n:address|n:address" choices picked by a serial number.
Option Compare Text
Imports System.Net.Mail

Public Class comMail
    'email 寄件者
    Public Shared sysMail As String = "mailer@vendor.example"
    'email 寄件者暱稱
    Public Shared sysMailNm As String = "統計資料庫系統"
    ''' <summary>
    ''' Second and third sender addresses, read from the sys2 and sys3 rows; mailInit copies sysMail
    ''' and its name into them when a row is missing or empty.
    ''' </summary>
    Public Shared sysMail2 As String
    Public Shared sysMailNm2 As String
    Public Shared sysMail3 As String
    Public Shared sysMailNm3 As String
    ''' <summary>
    ''' Schema-only tables for stn11 and stn12 taken from comDB slots 76 and 77; insertMail builds
    ''' new rows from them and reopens them when the cached slots are found missing.
    ''' </summary>
    Public Shared mailTable1 As DataTable
    Public Shared mailTable2 As DataTable
    ''' <summary>
    ''' Row being filled by the latest insertMail call; each call replaces it.
    ''' </summary>
    Public Shared mailRow1 As DataRow
    Public Shared mailRow2 As DataRow
    ''' <summary>
    ''' Rolling counter written to sendseq. mailInit seeds it from the clock as 0-999, and
    ''' insertMail adds one per message, restarting at 0 past 10000 or on a multiple of 1000.
    ''' </summary>
    Public Shared mailCnt As Integer
    ''' <summary>
    ''' Set to 1 once insertMail has opened slots 76 and 77; set back to 0 when those cached tables
    ''' or their database entries are gone, which forces a reopen.
    ''' </summary>
    Public Shared mailOpenMark As Integer = 0

    ''' <summary>
    ''' The whole load runs only while sSmtpId is empty. A failed load (no sys0 row, or a sys0 email
    ''' without a "|" part) leaves it empty, so the next call queries std10 again.
    ''' </summary>
    Public Shared Sub mailInit()
        If Len(sSmtpId) = 0 Then
            sSmtpMail = ""
            sSmtpName = ""
            ' All targets are cleared first so values from an earlier partial load cannot carry
            ' into this one.
            sysMail = ""
            sysMailNm = ""
            sysMail2 = ""
            sysMailNm2 = ""
            sysMail3 = ""
            sysMailNm3 = ""
            sSmtpPort = 0
            Dim strSql As String
            strSql = "select userid,username,email from std10 where userid like 'sys%' "
            Dim sysTable As comDB.rtnTableCls
            sysTable = comDB.tableOpenTable(1, strSql, "")
            Dim sysRow As DataRow
            Dim strVal As String
            For Each sysRow In sysTable.table.Rows
                strVal = Trim(sysRow("userid"))
                ' Under Option Compare Text this comparison ignores case, so a row keyed SYS0 is
                ' treated as sys0 too.
                If strVal = "sys0" Then
                    sSmtpMail = Trim(sysRow("email"))
                    sSmtpName = Trim(sysRow("username"))
                    ' The sys0 email field packs "address|host:port". For "m@x|smtp.host:465" the
                    ' address becomes m@x, sSmtpId becomes smtp.host and sSmtpPort becomes 465;
                    ' without ":" the port stays 0, and without "|" no host is set.
                    If InStr(sSmtpMail, "|") > 0 Then
                        sSmtpId = Trim(Mid(sSmtpMail, InStr(sSmtpMail, "|") + 1))
                        sSmtpMail = Trim(Mid(sSmtpMail, 1, InStr(sSmtpMail, "|") - 1))
                        If InStr(sSmtpId, ":") > 0 Then
                            ' Val reads leading digits only, so a non-numeric port gives 0, which
                            ' later leaves the SMTP client on its default port without SSL.
                            sSmtpPort = Val(Mid(sSmtpId, InStr(sSmtpId, ":") + 1))
                            sSmtpId = Trim(Mid(sSmtpId, 1, InStr(sSmtpId, ":") - 1))
                        End If
                    End If
                ElseIf strVal = "sys1" Then
                    sysMail = Trim(sysRow("email"))
                    sysMailNm = Trim(sysRow("username"))
                ElseIf strVal = "sys2" Then
                    sysMail2 = Trim(sysRow("email"))
                    sysMailNm2 = Trim(sysRow("username"))
                ElseIf strVal = "sys3" Then
                    sysMail3 = Trim(sysRow("email"))
                    sysMailNm3 = Trim(sysRow("username"))
                End If
            Next
            ' Fallback chain: a missing sys1 sender takes the sys0 address and name, and missing
            ' sys2 or sys3 senders take whatever sysMail ended up holding.
            If Len(sysMail) = 0 Then
                sysMail = sSmtpMail
                sysMailNm = sSmtpName
            End If
            If Len(sysMail2) = 0 Then
                sysMail2 = sysMail
                sysMailNm2 = sysMailNm
            End If
            If Len(sysMail3) = 0 Then
                sysMail3 = sysMail
                sysMailNm3 = sysMailNm
            End If

            ' When sCalrimexMode is positive, the loaded values are replaced by fixed sender, host
            ' and sender addresses, whatever std10 held.
            If sCalrimexMode > 0 Then
                sSmtpMail = "mailer@vendor.example"
                sSmtpName = "統計資料庫系統"
                sSmtpId = "msa.hinet.net"
                sysMail = "support@vendor.example"
                sysMail2 = "support@vendor.example"
                sysMail3 = "support@vendor.example"
            End If
            ' For unit mode 17, the sender and host are forced to fixed values unless the
            ' configured sender already contains the expected domain text, compared without case.
            Select Case sUnitMode
                Case 17
                    If InStr(sSmtpMail, "agency.example", CompareMethod.Text) = 0 Then
                        sSmtpMail = "notice@agency.example"
                        sSmtpId = "mx.agency.example"
                    End If
            End Select

            ' Seeds the sequence counter with the clock ticks modulo 1000, giving a starting
            ' sendseq between 0 and 999.
            mailCnt = Now.Ticks Mod 1000.0
        End If
        ' Runs on every call, even when the configuration is already loaded, which keeps mailCnt
        ' within five digits.
        If mailCnt > 99999 Then
            mailCnt = 1
        End If
    End Sub
    ''' <summary>
    ''' Runs the queue with kind 0, which means the current user's messages.
    ''' </summary>
    Public Shared Function sendMail() As Integer
        Return sendMail(0)
    End Function
    ''' <summary>
    ''' With lKind 0 on a mode-3 database nothing is sent locally: web query 120 is called with this
    ''' computer's name, and the function returns -1 if the reply's numeric value is positive, else
    ''' 0. Otherwise it sends the pending stn11 rows (sendkind 1, sendmark 0) in the date window and
    ''' marks each outcome.
    ''' </summary>
    Public Shared Function sendMail(lKind As Integer) As Integer
        If lKind = 0 Then
            Select Case comDB.DBSet(1).mode
                Case 3
                    Dim svParm(2) As String
                    Dim rtnByte(0)() As Byte
                    svParm(1) = getComputerName()
                    If Val(comDB.webQuery(1, 120, svParm, rtnByte)) > 0 Then
                        Return -1
                    Else
                        Return 0
                    End If
            End Select
        End If
        Dim tmail As DataRow
        Dim tfile As DataRow
        Dim strSql As String
        Dim sendTable As comDB.rtnTableCls
        Dim fileTable As comDB.rtnTableCls
        Dim fileWhere As String
        Dim fileCnt As Integer
        Dim file() As String
        mailInit()
        ' Kind 0 with a known user limits the queue to rows whose sendmail is that user's id or
        ' address; any other kind takes every pending row. Quotes are doubled so the values stay
        ' inside their SQL literals.
        If lKind = 0 And (Len(sUserid) > 0 Or Len(sUserMail) > 0) Then
            strSql = "select  * from stn11 where sendkind=1 and sendmark=0 and sendmail in ('" + Replace(sUserid, "'", "''") + "','" + Replace(sUserMail, "'", "''") + "')"
        Else
            strSql = "select  * from stn11 where sendkind=1 and sendmark=0  "
        End If
        ' If sDate ends in 01, 100 is subtracted and 27 added, so the lower bound ends in 28 under
        ' the preceding hundreds part; otherwise the bound is simply sDate - 1.
        If sDate Mod 100 = 1 Then
            strSql = strSql + " and senddt>=" + Format(sDate - 100 + 27, "")
        Else
            strSql = strSql + " and senddt>=" + Format(sDate - 1, "")
        End If
        sendTable = comDB.tableOpenTable(1, strSql, "stn11")
        For Each tmail In sendTable.table.Rows
            ' Rows without "@" in recmail are left untouched, so they keep sendmark 0 and are
            ' selected again on the next run.
            If InStr(Trim(tmail("recmail")), "@") > 0 Then
                ' senddt, sendtime and sendseq together link a stn11 header to its stn12
                ' attachment rows, and the same clause targets the header in the update below.
                fileWhere = " where senddt=" + Format(tmail("senddt"), "0") + _
                " and sendtime=" + Format(tmail("sendtime"), "0") + _
                " and sendseq=" + Format(tmail("sendseq"), "0")
                strSql = "select * from stn12 " + fileWhere
                fileTable = comDB.tableOpenTable(1, strSql, "")
                fileCnt = 0
                ' The file array is used 1-based up to fileCnt and grows by ten whenever the count
                ' reaches a multiple of ten: the tenth file still fits at index 10, and the bound
                ' then becomes 20.
                ReDim file(10)
                For Each tfile In fileTable.table.Rows
                    If Len(Trim(tfile("content"))) > 0 Then
                        fileCnt = fileCnt + 1
                        If fileCnt Mod 10 = 0 Then
                            ReDim Preserve file(fileCnt + 10)
                        End If
                        ' Each attachment is decoded from base64 into the work folder under its
                        ' stored file name, and that path is what the sender attaches.
                        file(fileCnt) = getWorkPath() + Trim(tfile("filname"))
                        comDB.base64ToFile(tfile("content"), file(fileCnt))
                    End If
                Next
                ' A nonzero result from sendMail2 marks the row 1 (sent) and zero marks it 9;
                ' either way the row leaves the queue, because only sendmark 0 is selected.
                If sendMail2(tmail("sendmail"), tmail("sendnm"), tmail("recmail"), tmail("recnm"), tmail("subject"), tmail("msgtext"), fileCnt, file) Then
                    strSql = "update stn11 set sendmark=1 " + fileWhere
                Else
                    strSql = "update stn11 set sendmark=9 " + fileWhere
                End If
                ' Updates are only batched here; the single commit after the loop applies them
                ' all.
                comDB.executeSqlBatch(strSql)
            End If
        Next
        comDB.executeSqlCommit()
        ' Returns -1 once the loop ends, whatever the individual outcomes were.
        Return -1
    End Function

    ''' <summary>
    ''' Sends without attachments by passing a count of 0 with an empty two-slot array.
    ''' </summary>
    Public Shared Function sendMail(ByVal lSendMail As String, ByVal lSendNm As String,
                                    ByVal lRecMail As String, ByVal lRecNm As String,
                                    ByVal lSubject As String, ByVal lContent As String) As Integer
        Dim lFile(1) As String
        Return sendMail(lSendMail, lSendNm, lRecMail, lRecNm, lSubject, lContent, 0, lFile)
    End Function
    ''' <summary>
    ''' Uses the logged-in user's address and name as the sender.
    ''' </summary>
    Public Shared Function sendMail(ByVal lRecMail As String,
                                    ByVal lRecNm As String,
                                    ByVal lSubject As String, ByVal lContent As String, ByVal lFileCnt As Integer, ByVal lFile() As String) As Integer
        Return sendMail(sUserMail, sUserName, lRecMail, lRecNm, lSubject, lContent, lFileCnt, lFile)
    End Function
    Public Shared Function sendMail(ByVal lSendMail As String, ByVal lSendNm As String,
                                    ByVal lRecMail As String, ByVal lRecNm As String,
                                    ByVal lSubject As String, ByVal lContent As String,
                                    ByVal lFileCnt As Integer, ByVal lFile() As String) As Integer
        ' A name list given without an address is resolved by getMailIP, which also strips the
        ' parenthesised parts from this local name copy before it is passed on.
        If Len(lSendNm) > 0 And Len(lSendMail) = 0 Then
            lSendMail = getMailIP(lSendNm)
        End If
        If Len(lRecNm) > 0 And Len(lRecMail) = 0 Then
            lRecMail = getMailIP(lRecNm)
        End If
        ' On a mode-3 database the arguments go unused; sendMail() triggers the remote queue run
        ' instead of sending this message.
        Select Case comDB.DBSet(1).mode
            Case 3
                '網管站寄信
                Return sendMail()
            Case Else
                '一般站直接寄信
                Return sendMail2(lSendMail, lSendNm, lRecMail, lRecNm, lSubject, lContent, lFileCnt, lFile)
        End Select
    End Function
    ''' <summary>
    ''' Splits a semicolon list of "name(address)" entries. For "Ann(a@x); b@y" it returns
    ''' "a@x;b@y;" and rewrites lMail to "Ann;b@y;". An entry without parentheses serves as both
    ''' name and address, and blank entries are dropped from both lists.
    ''' </summary>
    Public Shared Function getMailIP(ByRef lMail As String) As String
        Dim rtnIP, strVal, strKey As String
        Dim entry As String
        getMailIP = ""
        strKey = ""
        ' The appended "; " makes sure the last entry is terminated, so InStr always finds a
        ' separator.
        strVal = lMail + "; "
        Do
            entry = Trim(Mid(strVal, 1, InStr(strVal, ";") - 1))
            strVal = Trim(Mid(strVal, InStr(strVal, ";") + 1))
            If InStr(entry, "(") > 0 Then
                rtnIP = Mid(entry, InStr(entry, "(") + 1)
                rtnIP = Trim(getReplace(rtnIP, ")", ""))
                entry = Trim(Mid(entry, 1, InStr(entry, "(") - 1))
            Else
                rtnIP = entry
            End If
            If Len(entry) > 0 Then
                getMailIP = getMailIP + rtnIP + ";"
                strKey = strKey + entry + ";"
            End If
        Loop While Len(Trim(strVal)) > 0
        lMail = strKey
    End Function
    ''' <summary>
    ''' Single forwarding point; every immediate send ends in sendMail3.
    ''' </summary>
    Public Shared Function sendMail2(ByVal lSendMail As String, ByVal lSendNm As String,
                                     ByVal lRecMail As String, ByVal lRecNm As String,
                                     ByVal lSubject As String, ByVal lContent As String,
                                     ByVal lFileCnt As Integer, ByVal lFile() As String) As Integer
        Return sendMail3(lSendMail, lSendNm, lRecMail, lRecNm, lSubject, lContent, lFileCnt, lFile)
    End Function
    ''' <summary>
    ''' Tags addresses with the marker sendMail3 routes on: kind 1 adds "#cc#" and kind 2 adds
    ''' "#bcc#", while any other kind or an empty input is returned unchanged. For kind 1, "a@x;b@y"
    ''' becomes "a@x#cc#;b@y#cc#;" and "a@x" becomes "a@x#cc#".
    ''' </summary>
    Public Shared Function getMailIP(ByVal lKind As Integer, ByVal lMailIp As String) As String
        Dim strChar As String
        If Len(lMailIp) = 0 Then
            getMailIP = lMailIp
            Exit Function
        End If
        strChar = "#cc#"
        If lKind = 1 Then
            strChar = "#cc#"
        ElseIf lKind = 2 Then
            strChar = "#bcc#"
        Else
            getMailIP = lMailIp
            Exit Function
        End If
        ' A ";" is appended before the replace so the last address is tagged too. An input already
        ' ending in ";" yields an extra bare marker, which sendMail3 discards as empty.
        If InStr(lMailIp, ";") > 0 Then
            lMailIp = lMailIp + ";"
            lMailIp = getReplace(lMailIp, ";", strChar + ";")
        Else
            lMailIp = lMailIp + strChar
        End If
        getMailIP = lMailIp
    End Function
    ''' <summary>
    ''' Builds one MailMessage and sends it through SmtpClient to sSmtpId. Returns -1 when it
    ''' reaches its end, and 0 (False) when an exception was caught and logged.
    ''' </summary>
    Public Shared Function sendMail3(ByVal lSendMail As String, ByVal lSendNm As String,
                                     ByVal lRecMail As String, ByVal lRecNm As String,
                                     ByVal lSubject As String, ByVal lContent As String,
                                     ByVal lFileCnt As Integer, ByVal lFile() As String) As Integer
        Dim myMail As MailMessage
        Dim fStr As String
        Dim fSubject As String
        Dim fRecMail As String
        Dim fRecNm As String
        Dim fCnt As Integer
        Dim fLoc As Integer
        Dim fRetry As Integer

        Dim logMsg As String

        fCnt = 0
        fLoc = 0
        fStr = ""
        logMsg = ""
        mailInit()
        If Len(sSmtpId) = 0 Then
            Return -1
        End If
        ' The loop body runs once (fRetry 0 only), and fLoc is still 0 at that point, so the block
        ' executes.
        For fRetry = 0 To 0
            If fRetry = fLoc Then
                '新增 mail 教定字串
                fStr = "A"
                myMail = New MailMessage
                With myMail

                    If InStr(lRecMail, "@") > 0 Then
                        Try
                            If sSmtpName = "smtpgw.client.example" Then
                                sSmtpName = "smtp.client.example"
                            End If
                            ' A sender that is empty or lacks "@" falls back to sSmtpMail, an
                            ' empty sender name falls back to sSmtpName, and only the first
                            ' address of a semicolon list becomes From.
                            If Len(lSendMail) = 0 OrElse InStr(lSendMail, "@") = 0 Then
                                lSendMail = sSmtpMail
                            End If
                            If Len(lSendNm) = 0 Then
                                lSendNm = sSmtpName
                            End If
                            If InStr(lSendMail, ";") > 0 Then
                                lSendMail = Trim(Mid(lSendMail, 1, InStr(lSendMail, ";") - 1))
                            End If
                            .From = New MailAddress(lSendMail, lSendNm)
                            ' Appending ";" to both lists lets each pass cut one entry off the
                            ' front. Names pair with addresses by position, and once the names run
                            ' out the remaining addresses get an empty display name.
                            lRecMail = lRecMail + ";"
                            lRecNm = lRecNm + ";"
                            logMsg = logMsg + "A"
                            Do
                                fRecMail = Trim(Mid(lRecMail, 1, InStr(lRecMail, ";") - 1))
                                lRecMail = Trim(Mid(lRecMail, InStr(lRecMail, ";") + 1))
                                If InStr(lRecNm, ";") > 0 Then
                                    fRecNm = Trim(Mid(lRecNm, 1, InStr(lRecNm, ";") - 1))
                                    lRecNm = Trim(Mid(lRecNm, InStr(lRecNm, ";") + 1))
                                Else
                                    fRecNm = lRecNm
                                End If
                                fCnt = fCnt + 1
                                If Len(fRecMail) > 0 Then
                                    ' A marker anywhere in the entry decides the routing: "#bcc#"
                                    ' is tested first, then "#cc#", and anything else goes to To.
                                    ' The marker is removed, and an entry that is only a marker
                                    ' adds nothing.
                                    If InStr(1, fRecMail, "#bcc#") > 0 Then
                                        fStr = "#bcc#"
                                        fRecMail = Trim(getReplace(fRecMail, fStr, ""))
                                        If Len(fRecMail) > 0 Then
                                            .Bcc.Add(New MailAddress(fRecMail, fRecNm))
                                        End If
                                    ElseIf InStr(1, fRecMail, "#cc#") > 0 Then
                                        fStr = "#cc#"
                                        fRecMail = Trim(getReplace(fRecMail, fStr, ""))
                                        If Len(fRecMail) > 0 Then
                                            .CC.Add(New MailAddress(fRecMail, fRecNm))
                                        End If
                                    Else
                                        .To.Add(New MailAddress(fRecMail, fRecNm))
                                    End If
                                End If
                            Loop While Len(lRecMail) > 0
                            Try
                                ' The sender is also added as Reply-To when it contains "@".
                                If InStr(lSendMail, ";") > 0 Then
                                    lSendMail = Mid(lSendMail, 1, InStr(lSendMail, ";") - 1)
                                End If
                                lSendMail = Trim(lSendMail)
                                If InStr(lSendMail, "@") > 0 Then
                                    .ReplyToList.Add(New MailAddress(lSendMail, lSendNm))
                                End If
                                ' Attachments are read from lFile(1) through lFile(lFileCnt), so
                                ' index 0 is never used; blank or missing paths (checked with Dir)
                                ' are skipped without error.
                                For fLoc = 1 To lFileCnt
                                    If Len(lFile(fLoc)) > 0 Then                  ' 不得為空
                                        If Len(Dir(lFile(fLoc))) > 0 Then         ' 必須存在
                                            .Attachments.Add(New Attachment(lFile(fLoc)))
                                        End If
                                    End If
                                Next
                                .Subject = RTrim(lSubject) + fSubject
                                ' The body is sent as HTML, so the line-break marker sRtnMark is
                                ' turned into <br> before trailing spaces are trimmed.
                                lContent = getReplace(lContent, sRtnMark, "<br>")
                                .Body = RTrim(lContent)
                                .IsBodyHtml = True  '== 信件是否為 html 格式
                                .Priority = MailPriority.Normal
                                Dim nSmtp As New SmtpClient
                                ' A positive configured port also switches on SSL; with port 0 the
                                ' client keeps its default port and sends unencrypted.
                                If sSmtpPort > 0 Then
                                    nSmtp.Port = sSmtpPort
                                    nSmtp.EnableSsl = True
                                End If

                                nSmtp.Host = sSmtpId
                                ' Mono's SmtpClient has no default credentials; it then sends without them.
                                Try
                                    nSmtp.UseDefaultCredentials = True
                                Catch ex As NotImplementedException
                                End Try
                                ' After Send, the attachments are disposed to release their file
                                ' handles and the client is disposed to close the connection.
                                nSmtp.Send(myMail)
                                ' 釋放附件檔案與連線
                                .Attachments.Dispose()
                                nSmtp.Dispose()
                                nSmtp = Nothing
                            Catch ex As Exception
                                ' The inner handler covers reply-to, attachment and send errors
                                ' and still releases the attachment files. The outer handler
                                ' catches errors from building From or the address lists. Both log
                                ' the SMTP name and host and return 0.
                                writeLog("電子郵件傳送錯誤1 (" + ex.Message + ")" + logMsg + ":" + sSmtpName + ":" + lRecMail + ":" + sSmtpId)
                                .Attachments.Dispose()
                                Return False
                            End Try
                        Catch ex As Exception
                            writeLog("電子郵件傳送錯誤2 (" + ex.Message + ")" + logMsg + ":" + sSmtpName + ":" + sSmtpId)
                            Return False
                        End Try
                    End If
                End With
            End If
        Next
        Return -1
    End Function
    Public Shared sysErrCnt As Long = 0
    Public Shared sysErrLog As String = ""
    Public Shared sysErrTime As Integer = 0
    ''' <summary>
    ''' Queues a message for a recipient id with impmark 0.
    ''' </summary>
    Public Shared Function insertMail(ByVal lSrl As Integer, ByVal lRecId As String, ByVal lSubject As String, ByVal lContent As String, ByVal lFile As String) As Integer
        Return insertMail(lSrl, lRecId, lSubject, lContent, lFile, 0)
    End Function
    ''' <summary>
    ''' Resolves an organisation or user id to a name and address, then queues through the
    ''' nine-argument insertMail. Only the id before the first ";" is looked up, and if nothing is
    ''' found the id itself is used as both name and address.
    ''' </summary>
    Public Shared Function insertMail(ByVal lSrl As Integer, ByVal lRecId As String, ByVal lSubject As String, ByVal lContent As String, ByVal lFile As String, ByVal lImpMark As Integer) As Integer
        Dim vDvs As DataTable
        Dim vDvsrow As DataRow
        Dim strSql As String
        Dim tid, recName As String
        Dim recMail As String '是否有手動寄信用的email
        tid = lRecId
        If InStr(tid, ";") > 0 Then
            tid = Mid(tid, 1, InStr(tid, ";") - 1)
        End If
        ' stc01 rows sort before std10 rows (srt 1, then 2). Each row visited sets the name, and
        ' the loop stops at the first ipmail containing "@", so the name comes from the row that
        ' supplied the address when one did.
        strSql = "select chiname,ipmail,1 srt from stc01 where orgid='" + Replace(tid, "'", "''") + "' "
        strSql = strSql + " union select username,email,2 srt from std10 where userid='" + Replace(tid, "'", "''") + "' "
        strSql = strSql + " order by srt"
        recName = lRecId
        recMail = lRecId
        If comDB.tableOpen(1, 79, strSql, "") Then
            vDvs = comDB.tableGetSource(79)
            For Each vDvsrow In vDvs.Rows
                recName = Trim(vDvsrow("chiname"))
                If InStr(vDvsrow("ipmail"), "@") > 0 Then
                    recMail = Trim(vDvsrow("ipmail"))
                    Exit For
                End If
            Next
            ' For a "|" list, lSrl 0 sends to all entries as a ";" list; otherwise entry lSrl
            ' (1-based) is chosen, and an empty choice falls back to the first. For "a@x|b@y",
            ' lSrl 2 gives b@y; lSrl 5 leaves the text as is for getIpAddress to choose from
            ' later.
            If InStr(recMail, "|") > 0 Then
                If lSrl = 0 Then
                    recMail = Replace(recMail, "|", ";")
                Else
                    Dim sMail() As String
                    sMail = Split(recMail, "|")
                    If lSrl <= sMail.Length Then
                        recMail = sMail(lSrl - 1)
                    End If
                    If Len(recMail) = 0 Then
                        recMail = sMail(0)
                    End If
                End If
            End If
        End If
        insertMail = insertMail(lSrl, "", "", recMail, recName, lSubject, lContent, lFile, lImpMark)

    End Function

    ''' <summary>
    ''' Works like insertMail by id, but looks up std10 users only and takes the first returned row;
    ''' if the query fails, lRecId is used for both name and address.
    ''' </summary>
    Public Shared Function insertMailUid(ByVal lSrl As Integer, ByVal lRecId As String, ByVal lSubject As String, ByVal lContent As String, ByVal lFile As String, ByVal lImpMark As Integer) As Integer
        Dim vDvsrow As DataRow
        Dim strSql As String
        Dim tid As String
        tid = lRecId
        If InStr(tid, ";") > 0 Then
            tid = Mid(tid, 1, InStr(tid, ";") - 1)
        End If
        strSql = "select username,email from std10 where userid='" + Replace(tid, "'", "''") + "' "
        If comDB.tableOpen(1, 79, strSql, "") Then
            vDvsrow = comDB.tableGetSource(79).Rows(0)
            insertMailUid = insertMail(lSrl, "", "", Trim(vDvsrow("email")), Trim(vDvsrow("username")), lSubject, lContent, lFile, lImpMark)
        Else
            insertMailUid = insertMail(lSrl, "", "", lRecId, lRecId, lSubject, lContent, lFile, lImpMark)
        End If
    End Function
    ''' <summary>
    ''' impmark 0 variant of the nine-argument queueing call.
    ''' </summary>
    Public Shared Function insertMail(ByVal lSrl As Integer, ByVal lSendMail As String, ByVal lSendNm As String,
                                      ByVal lRecMail As String, ByVal lRecNm As String,
                                      ByVal lSubject As String, ByVal lContent As String, ByVal lFile As String) As Integer
        Return insertMail(lSrl, lSendMail, lSendNm, lRecMail, lRecNm, lSubject, lContent, lFile, 0)
    End Function
    ''' <summary>
    ''' Queues one message: it writes the stn11 header and one stn12 row per existing attachment
    ''' file, then starts delivery. Any runtime error after the handler is set returns 0 and is
    ''' logged with the progress letters gathered in logMsg.
    ''' </summary>
    Public Shared Function insertMail(ByVal lSrl As Integer, ByVal lSendMail As String, ByVal lSendNm As String,
                                      ByVal lRecMail As String, ByVal lRecNm As String,
                                      ByVal lSubject As String, ByVal lContent As String, ByVal lFile As String, ByVal lImpMark As Integer) As Integer
        Dim fileCnt As Integer
        Dim afile() As String
        Dim checkStr As String
        Dim dbtime As Integer
        mailInit()
        If Len(sSmtpId) = 0 Then
            insertMail = -1
            Exit Function
        End If
        If Len(lSendNm) > 0 And Len(lSendMail) = 0 Then
            lSendMail = getMailIP(lSendNm)
        End If
        If Len(lRecNm) > 0 And Len(lRecMail) = 0 Then
            lRecMail = getMailIP(lRecNm)
        End If
        checkStr = "A"
        ' Any later error is logged and the function returns 0 (False).
        On Error GoTo SQLError
        ' When sCalrimexMode is positive, recipient text containing none of the four listed
        ' substrings is replaced with a fixed support address.
        If sCalrimexMode > 0 Then
            If InStr(1, lRecMail, "vendor") = 0 AndAlso
                InStr(1, lRecMail, "devuser") = 0 AndAlso
                InStr(1, lRecMail, "tester1") = 0 AndAlso
                InStr(1, lRecMail, "tester2") = 0 Then
                lRecMail = "support@vendor.example"
            End If
        End If
        Dim logMsg As String
        ' Checks that the cached tables still exist: a missing mailTable1, slot-76 database index,
        ' database entry or dataset table clears mailOpenMark so the block below reopens them.
        If mailOpenMark > 0 Then
            logMsg = logMsg + "@"
            If IsNothing(mailTable1) OrElse IsNothing(comDB.TblSet(76).dbidx) Then
                mailOpenMark = 0
            ElseIf IsNothing(comDB.DBSet(comDB.TblSet(76).dbidx)) Then
                mailOpenMark = 0
            ElseIf IsNothing(comDB.DBSet(comDB.TblSet(76).dbidx).DS.Tables(comDB.TblSet(76).tableid)) Then
                mailOpenMark = 0
            End If
        End If
        If mailOpenMark = 0 OrElse IsNothing(mailTable1) Then
            logMsg = logMsg + "$"
            mailInit()
            mailOpenMark = 1
            Dim rValue As Boolean
            ' The "0 =1" condition matches no rows, so these calls only load the stn11 and stn12
            ' column layouts into slots 76 and 77 for NewRow and tableInsert.
            rValue = comDB.tableOpen(1, 76, "select * from stn11 where sendkind=1 and senddt=0 and 0 =1 ", "stn11")
            rValue = comDB.tableOpen(1, 77, "select * from stn12 where sendkind=1 and senddt=0 and 0 =1 ", "stn12")
            mailTable1 = comDB.tableGetSource(76)
            mailTable2 = comDB.tableGetSource(77)

        End If
        ' Each message takes the next counter value as its sendseq; past 10000 it restarts at 0.
        mailCnt = mailCnt + 1
        If mailCnt > 10000 Then
            mailCnt = 0
        End If
        Dim msSendMail, msRecMail, savedSql As String
        ' curExecSql is saved here and restored only on the normal exit.
        savedSql = curExecSql
        If Len(lSendNm) = 0 And Len(lSendMail) = 0 Then
            lSendMail = sSmtpMail
            lSendNm = sSmtpName
        End If
        ' getIpAddress resolves "n:address|..." choices by lSrl; plain addresses pass through
        ' unchanged.
        msRecMail = getIpAddress(lSrl, lRecMail)
        msSendMail = getIpAddress(lSrl, lSendMail)

        dbtime = comDB.getServerDateTime()
        Dim dbseq As Integer = mailCnt
        ReDim afile(5)
        mailRow1 = mailTable1.NewRow()
        If Len(msSendMail) = 0 Then msSendMail = getIpAddress(lSrl, sUserMail)
        If Len(lSendNm) = 0 Then lSendNm = sUserName
        If Len(lRecMail) > 0 And Len(lRecNm) = 0 Then lRecNm = lRecMail
        logMsg = logMsg + "b0"

        ' sendmark is 0 (pending) on ordinary databases and 1 on mode-3 databases.
        mailRow1("sendkind") = 1
        mailRow1("sendmark") = 1
        Select Case comDB.DBSet(1).mode
            Case 3
            Case Else
                mailRow1("sendmark") = 0
        End Select
        ' senddt, sendtime (server time from comDB) and sendseq form the key shared with the
        ' attachment rows, which sendMail uses to fetch them.
        mailRow1("senddt") = sDate
        '20140430 ADD 防止與參數相同
        mailRow1("sendtime") = dbtime
        mailRow1("sendseq") = dbseq
        mailRow1("impmark") = lImpMark
        logMsg = logMsg + "b"
        mailRow1("sendid") = sUserid
        ' Parentheses are stripped from both address lists, and only the first sender address is
        ' kept.
        msSendMail = Replace(msSendMail, "(", "")
        msSendMail = Replace(msSendMail, ")", "")
        msRecMail = Replace(msRecMail, "(", "")
        msRecMail = Replace(msRecMail, ")", "")
        logMsg = logMsg + "b1"
        If InStr(msSendMail, ";") > 0 Then
            msSendMail = Trim(Mid(msSendMail, 1, InStr(msSendMail, ";") - 1))
        End If
        ' Trim(x + " ") yields an empty string rather than Nothing for a missing value. Mid then
        ' caps addresses and names at 250 characters, and subject and text at 2000.
        mailRow1("sendmail") = Mid(Trim(msSendMail + " "), 1, 250)
        mailRow1("sendnm") = Mid(Trim(lSendNm + " "), 1, 250)
        mailRow1("recmail") = Mid(Trim(msRecMail + " "), 1, 250)
        mailRow1("recnm") = Mid(Trim(lRecNm + " "), 1, 250)
        ' Line feeds and carriage returns in the subject become spaces.
        lSubject = getReplace(lSubject, vbLf, " ")
        lSubject = getReplace(lSubject, vbCr, " ")
        mailRow1("subject") = Mid(Trim(Trim(lSubject) + " "), 1, 2000)
        mailRow1("msgtext") = Mid(Trim(Trim(lContent) + " "), 1, 2000)
        mailRow1("rettext") = ""
        mailRow1("retid") = ""
        mailRow1("retdt") = 0
        mailRow1("rettime") = 0
        '寫入附件
        logMsg = logMsg + "c2"
        fileCnt = 0
        ' lFile is a ";" list of paths, and only non-empty entries that exist (Dir returns a name)
        ' are counted. Each one gets attachseq 1, 2, … and a stn12 row holding the bare file name
        ' and base64 content, and its path goes into afile for the direct send.
        If Len(lFile) > 0 Then
            Dim fStr As String
            Dim fPos As Integer
            fStr = lFile + ";"
            Do
                fPos = InStr(fStr, ";")
                If fPos > 0 Then
                    checkStr = Mid(fStr, 1, fPos - 1)
                    fStr = Mid(fStr, fPos + 1)
                Else
                    checkStr = fStr
                    fStr = ""
                End If
                If Len(checkStr) > 0 And Len(Dir(checkStr)) > 0 Then
                    fileCnt = fileCnt + 1
                    ' afile starts with bound 5 and grows by five when the count hits a multiple
                    ' of five: the fifth file raises the bound to 10 and then goes to index 5.
                    If fileCnt Mod 5 = 0 Then
                        ReDim Preserve afile(fileCnt + 5)
                    End If
                    afile(fileCnt) = checkStr
                    mailRow2 = mailTable2.NewRow()
                    mailRow2("sendkind") = 1
                    mailRow2("senddt") = sDate
                    mailRow2("sendtime") = dbtime
                    mailRow2("sendseq") = dbseq
                    mailRow2("attachseq") = fileCnt
                    mailRow2("filname") = Dir(checkStr)
                    mailRow2("content") = comDB.fileToBase64(checkStr)
                    Call comDB.tableInsert(77, mailRow2)
                End If
            Loop While Len(fStr) > 0
        End If
        logMsg = logMsg + "C"
        mailRow1("attachcnt") = fileCnt
        logMsg = logMsg + "d1"
        ' If the header insert fails, the code waits via comDB.setSleep(1), advances mailCnt and
        ' retries once with that value as sendseq. A second failure is logged with ErrStr and
        ' returns 0.
        If Not comDB.tableInsert(76, mailRow1) Then
            logMsg = logMsg + "F"
            comDB.setSleep(1)
            mailCnt = mailCnt + 1
            mailRow1("sendseq") = mailCnt
            If Not comDB.tableInsert(76, mailRow1) Then
                Call writeLog("新增郵件錯誤!! (" + ErrStr + ")")
                Return False
            End If
        End If
        logMsg = logMsg + "E"
        ' A counter landing on a multiple of 1000 restarts at 0.
        If mailCnt Mod 1000 = 0 Then
            mailCnt = 0
        End If
        ' Mode 3 triggers the remote queue run. Other modes send this message at once with the
        ' resolved addresses, the current user's name as sender name and the collected attachment
        ' paths.
        Select Case comDB.DBSet(1).mode
            Case 3
                sendMail()
            Case Else
                sendMail(msSendMail, sUserName, msRecMail, lRecNm, Trim(lSubject), Trim(lContent), fileCnt, afile)
        End Select
        curExecSql = savedSql
        insertMail = -1
        Exit Function
SQLError:
        Call writeLog("新增郵件錯誤!!" + logMsg + ":" + Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' Has an empty body, so calling it has no effect.
    ''' </summary>
    Public Shared Sub mailComplete()

    End Sub


    ''' <summary>
    ''' Picks one address from "n:address|n:address|..." text by the serial lSrl; text without "|"
    ''' is returned unchanged. Entries are scanned from last to first, and the first whose number
    ''' equals lSrl, equals lSrl rounded down to tens, or is 0 wins; if none match, the first
    ''' address is used.
    ''' </summary>
    Public Shared Function getIpAddress(ByVal lSrl As Integer, ByVal lOrgIP As String) As String
        If InStr(lOrgIP, "|") = 0 Then
            getIpAddress = lOrgIP
            Exit Function
        End If
        Dim fStr As String
        Dim fLoc As Integer
        Dim i As Integer
        Dim chkAry(10) As String
        Dim cntAry(10) As Integer
        fLoc = 1
        ' ":" closes the number of the current entry and "|" closes its address. An entry without
        ' an "n:" prefix keeps number 0, and the arrays hold entries 1 to 10.
        For i = 1 To Len(lOrgIP)
            Select Case Mid(lOrgIP, i, 1)
                Case ":"
                    cntAry(fLoc) = Val(fStr)
                    fStr = ""
                Case "|"
                    chkAry(fLoc) = Trim(fStr)
                    fStr = ""
                    fLoc = fLoc + 1
                Case Else
                    fStr = fStr + Mid(lOrgIP, i, 1)
            End Select
        Next
        ' Text after the last "|" is the final address. A trailing "|" leaves nothing there, so
        ' the count drops back to the last filled entry.
        If Len(fStr) > 0 Then
            chkAry(fLoc) = Trim(fStr)
        Else
            fLoc = fLoc - 1
        End If
        ' With "10:a@x|12:b@y", lSrl 12 picks b@y, lSrl 15 picks a@x through the tens rule, and
        ' lSrl 30 matches nothing and falls back to a@x. An unprefixed entry placed last would win
        ' for any lSrl.
        For i = fLoc To 1 Step -1
            ' 找到該IP，或者為整十部份
            If (lSrl = cntAry(i)) Or Int(lSrl / 10) * 10 = cntAry(i) Or cntAry(i) = 0 Then
                Return chkAry(i)
            End If
        Next
        Return chkAry(1)
    End Function

End Class
