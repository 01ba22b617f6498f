' Provides shared file helpers for a larger program: whole-file reads and writes in Big5 or UTF-8,
' numbered reader and writer slots held in shared arrays, a disk cache of query results keyed by a
' hash of the connection and SQL, FTP upload and download, chunked file upload through
' comDB.webQuery, and a byte-width substring helper. Slot use follows open, read or write, then
' close with the same index, and the slot arrays are shared by every caller in the process. Option
' Compare Text makes each InStr below that has no explicit compare argument case-insensitive.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports FileIO = Microsoft.VisualBasic.FileIO

Public Class comIO
    '   檔案處理模組
    ' ============================================================================================================
    Public Shared gReadStream() As StreamReader      '檔案代號宣告
    ''' <summary>
    ''' Highest reader index seen so far; gReadStream is only ever grown past it, never shrunk, so
    ''' readers opened at lower indexes keep their slots.
    ''' </summary>
    Public Shared gReadMax As Integer = 0      '檔案
    ''' <summary>
    ''' Writer slots indexed by the caller's chosen number, grown the same way as gReadStream
    ''' through gWriteMax.
    ''' </summary>
    Public Shared gWriteStream() As StreamWriter      '寫入檔案代號宣告
    Public Shared gWriteMax As Integer = 0      '寫入檔案

    Public Shared gKeepDate As Integer = 0
    Public Shared gKeepDate2 As Integer = 0
    ''' <summary>
    ''' Read by getDataFile: any value above 0 turns off the cached-result lookup, while 0 leaves it
    ''' on.
    ''' </summary>
    Public Shared gNoCheckDupMk As Integer = 0      '第三方檢查時 不做重複資料檢查0, 其他皆做  20200426
    ''' <summary>
    ''' Table names that checkDupTable must treat as excluded; each name is matched with a leading
    ''' comma, so the list has the form ",name1,name2".
    ''' </summary>
    Public Shared gNoCheckTable As String = ""      '第三方檢查時 不做哪些檔案 20200426

    ''' <summary>
    ''' Holds the last FTP upload error text; ftpUpload clears it at the start of each call.
    ''' </summary>
    Public Shared gFptMsg As String
    ''' <summary>
    ''' Path plus file-name prefix for cache files; set once per process on the first getDataFileCer
    ''' call and never recomputed, even if the month changes later.
    ''' </summary>
    Public Shared gDupPreFile As String = ""    '重複資料檔案前置目錄

    ''' <summary>
    ''' Maximum number of characters readFileData returns per call.
    ''' </summary>
    Public Shared gReadLen As Integer = 8000
    ' ============================================================================================================
    ' 刪除檔案
    Public Shared Sub killFile(ByVal lFile As String)
        ' Every failure (locked file, missing directory) is silently skipped.
        On Error Resume Next

        '加入檔名 20130422
        If InStr(lFile, "*") > 0 Then
            ' With a wildcard, all matches are deleted if Dir finds at least one; unlike the
            ' single-file branch, read-only attributes are not cleared first.
            If Len(Dir(lFile)) > 0 Then
                Kill(lFile)
            End If
            Exit Sub
        End If

        If My.Computer.FileSystem.FileExists(lFile) Then
            ' Clears read-only and similar attributes so Kill does not fail on them.
            SetAttr(lFile, vbNormal)
            Kill(lFile)
        End If
    End Sub

    ' ============================================================================================================
    ' GET 檔案大小
    Public Shared Function getFileLen(ByVal lFile As String) As Integer
        ' Wraps sizes of 2 GB or more into the Integer range: a 3,000,000,000-byte file gives
        ' 3,000,000,000 − 2,147,483,648 = 852,516,352.
        Return getFileLenB(lFile) Mod 2147483648.0
    End Function
    ' ============================================================================================================
    ' GET 檔案大小
    Public Shared Function getFileLenB(ByVal lFile As String) As Long
        ' Missing files and any I/O error both yield 0, so callers cannot tell an empty file from
        ' an unreadable one.
        Try
            If My.Computer.FileSystem.FileExists(lFile) Then
                Return My.Computer.FileSystem.GetFileInfo(lFile).Length() ' 第 2 種可使用
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ' ============================================================================================================
    ' GET 檔案日期時間 yyyymmddhhmmss
    Public Shared Function getFileTime(ByVal lFile As String) As Long
        If My.Computer.FileSystem.FileExists(lFile) Then
            Try
                ' The 14-digit yyyyMMddHHmmss string is converted to Long implicitly under Option
                ' Strict Off, so later files compare as larger numbers.
                getFileTime = Format(My.Computer.FileSystem.GetFileInfo(lFile).LastWriteTime, "yyyyMMddHHmmss") ' 第 2 種可使用
            Catch ex As Exception
                Return 0
            End Try
        Else
            getFileTime = 0
        End If
    End Function
    ''' <summary>
    ''' Appends one UTF-8 line: timestamp, optional "(ip) ", the text, then common.sRtnMark. There
    ''' is no Try, so write errors reach the caller; otherwise it returns -1.
    ''' </summary>
    Public Shared Function writeErrLog(lFile As String, lIp As String, lText As String) As Integer
        Dim vText As String
        vText = Format(Now, "yyyyMMdd HH:mm:ss ")
        If Len(lIp) > 0 Then vText &= "(" & lIp & ") "
        vText &= lText & common.sRtnMark
        My.Computer.FileSystem.WriteAllText(lFile, vText, True, System.Text.Encoding.UTF8)
        Return -1
    End Function
    Public Shared Function writeFileText(ByVal lFile As String, ByVal lText As String) As Integer
        ' Both this overload and writeFileTextBig5 use kind 1, meaning a Big5 file that is
        ' overwritten rather than appended.
        Return writeFileText(1, lFile, lText, 0)
    End Function
    Public Shared Function writeFileTextBig5(ByVal lFile As String, ByVal lText As String) As Integer
        Return writeFileText(1, lFile, lText, 0)
    End Function
    Public Shared Function writeFileTextUTF(ByVal lFile As String, ByVal lText As String) As Integer
        Return writeFileText(8, lFile, lText, 0)
    End Function
    ''' <summary>
    ''' lKind 0 or 1 writes Big5, 8 writes UTF-8, and any other value replaces the file through a
    ''' Big5 StreamWriter. lAppend nonzero appends for the first two kinds only. Returns -1 on
    ''' success and 0 on any exception.
    ''' </summary>
    Public Shared Function writeFileText(ByVal lKind As Integer, ByVal lFile As String, ByVal lText As String, ByVal lAppend As Integer) As Integer
        '   寫入資料
        Try
            If lKind <= 1 Then
                My.Computer.FileSystem.WriteAllText(lFile, lText, lAppend <> 0, Encoding.GetEncoding("Big5"))
            ElseIf lKind = 8 Then
                My.Computer.FileSystem.WriteAllText(lFile, lText, lAppend <> 0, Encoding.UTF8)
            Else
                Dim big5Encoding As Encoding = Encoding.GetEncoding("Big5")
                If System.IO.File.Exists(lFile) Then System.IO.File.Delete(lFile)
                Dim big5Sw As New StreamWriter(lFile, True, big5Encoding)
                ' Round-tripping through Big5 bytes turns characters with no Big5 mapping into the
                ' encoding's replacement character before writing.
                Dim big5Bytes As Byte() = Encoding.Convert(Encoding.Unicode, big5Encoding, Encoding.Unicode.GetBytes(lText))

                big5Sw.Write(big5Encoding.GetString(big5Bytes))
                big5Sw.Flush()
                big5Sw.Close()
            End If
            Return -1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ' ============================================================================================================
    '   讀取檔案
    Public Shared Function readFileText(ByVal lFile As String) As String
        Dim lText As String = ""
        Try
            ' Missing and zero-length files both give "" without attempting a read.
            If getFileLenB(lFile) > 0 Then
                ' No encoding given, so ReadAllText detects a byte-order mark and otherwise reads
                ' as UTF-8.
                lText = My.Computer.FileSystem.ReadAllText(lFile)
            End If
        Catch ex As Exception
            ' end of file 結尾時
        End Try
        Return lText
    End Function
    ''' <summary>
    ''' Same as the one-argument form, but returns lErrText only when the read throws; a missing
    ''' file still gives "".
    ''' </summary>
    Public Shared Function readFileText(ByVal lFile As String, ByVal lErrText As String) As String
        Dim lText As String = ""
        Try
            If getFileLenB(lFile) > 0 Then
                lText = My.Computer.FileSystem.ReadAllText(lFile)
            End If
        Catch ex As Exception
            ' end of file 結尾時
            Return lErrText
        End Try
        Return lText
    End Function
    Public Shared Function readFileTextAuto(ByVal lFile As String, ByVal lInText As String) As String
        Dim lText As String = ""
        Try
            If getFileLenB(lFile) > 0 Then
                lText = My.Computer.FileSystem.ReadAllText(lFile)
                ' lInText serves as a marker: if it is nonempty and absent from the default decode
                ' (case-insensitive), the file is read again as Big5, on the assumption that the
                ' first decode failed.
                If Len(lInText) > 0 AndAlso InStr(lText, lInText, vbTextCompare) = 0 Then
                    lText = My.Computer.FileSystem.ReadAllText(lFile, Encoding.GetEncoding("Big5"))
                End If
            End If
        Catch ex As Exception
            ' end of file 結尾時
            Return ""
        End Try
        Return lText
    End Function
    Public Shared Function readFileTextBig(ByVal lFile As String, ByVal lInText As String) As String
        Dim lText As String = ""
        Try
            If getFileLenB(lFile) > 0 Then
                ' Returns lInText only on an exception; a missing or empty file returns "".
                lText = My.Computer.FileSystem.ReadAllText(lFile, Encoding.GetEncoding("Big5"))
            End If
        Catch ex As Exception
            ' end of file 結尾時
            Return lInText
        End Try
        Return lText
    End Function
    Public Shared Function readFileOpenUTF(ByVal lIdx As Integer, ByVal lFile As String) As Integer
        ' readFileOpenUTF and the two-argument readFileOpen both map to kind 2, UTF-8.
        Return readFileOpen(2, lIdx, lFile)
    End Function
    Public Shared Function readFileOpen(ByVal lIdx As Integer, ByVal lFile As String) As Integer
        Return readFileOpen(2, lIdx, lFile)
    End Function
    Public Shared Function readFileOpenBig(ByVal lIdx As Integer, ByVal lFile As String) As Integer
        Return readFileOpen(3, lIdx, lFile)
    End Function
    ''' <summary>
    ''' lKind 0 or 1 uses the reader's default encoding, 2 uses UTF-8, and 3 or higher uses Big5.
    ''' The reader is stored in gReadStream(lIdx) and must later be released with
    ''' readFileClose(lIdx).
    ''' </summary>
    Public Shared Function readFileOpen(ByVal lKind As Integer, ByVal lIdx As Integer, ByVal lFile As String) As Integer
        '   開啟檔案
        '   (1) = 檔案代號
        '   (2) = 檔案名稱
        '   return 0=讀取檔案錯誤 -1=正確
        If gReadMax < lIdx Then
            gReadMax = lIdx
            ' Grows the slot array to lIdx + 2 entries while keeping readers already open at lower
            ' indexes.
            ReDim Preserve gReadStream(gReadMax + 1)
        End If
        ' Up to three open attempts are made: lTimes becomes 1 and 2 on the first two failures
        ' (retry after comDB.setSleep(10)), and 3 on the third, which returns 0.
        Dim lTimes As Integer = 0

RETRY_OPEN:
        Try
            If lKind <= 1 Then
                gReadStream(lIdx) = My.Computer.FileSystem.OpenTextFileReader(lFile)
            ElseIf lKind = 2 Then
                gReadStream(lIdx) = My.Computer.FileSystem.OpenTextFileReader(lFile, Encoding.GetEncoding("utf-8"))
            Else
                gReadStream(lIdx) = My.Computer.FileSystem.OpenTextFileReader(lFile, Encoding.GetEncoding("Big5"))
            End If
            readFileOpen = -1
        Catch ex As Exception
            lTimes = lTimes + 1
            comDB.setSleep(10)
            ' Keeps the latest failure text in common.sErrStr so callers can report why 0 was
            ' returned.
            common.sErrStr = ex.ToString
            If lTimes > 2 Then
                readFileOpen = 0
                Exit Function
            End If
            GoTo RETRY_OPEN
        End Try
    End Function
    ' ============================================================================================================
    '   讀取檔案行
    Public Shared Function readFileLine(ByVal lIdx As Integer, ByRef lLine As String) As Integer
        '   讀取檔案
        '   (1) = 檔案代號
        '   (2) = 資料
        '   return 0=讀取檔案錯誤或已達檔案尾 -1=正確
        lLine = ""
        Try
            ' A slot that was never opened throws here and is reported as 0, the same as end of
            ' file.
            If gReadStream(lIdx).EndOfStream = True Then Return 0 ' 檔案結尾
            lLine = gReadStream(lIdx).ReadLine
            ' Removes every ChrW(31) unit-separator character from the line before returning it.
            If InStr(lLine, ChrW(31)) > 0 Then
                lLine = common.getReplace(lLine, ChrW(31), "")
            End If
            Return -1
        Catch ex As Exception
            ' end of file 結尾時
            Return 0
        End Try
    End Function
    Public Shared Function readFileData(ByVal lIdx As Integer, ByRef lLine As String) As Integer
        '   讀取檔案
        '   (1) = 檔案代號
        '   (2) = 資料
        '   return 0=讀取檔案錯誤或已達檔案尾 -1=正確
        Dim vBuf As New StringBuilder
        Dim vLen As Integer = 0

        lLine = ""
        Try
            ' Reads character by character until gReadLen characters or end of stream. At end of
            ' stream it returns -1 with an empty lLine, so a loop over this needs to stop on an
            ' empty result, not on 0.
            Do While gReadStream(lIdx).EndOfStream = False AndAlso vLen < gReadLen
                If gReadStream(lIdx).EndOfStream = True Then Return 0 ' 檔案結尾
                vBuf.Append(ChrW(gReadStream(lIdx).Read()))
                vLen += 1
            Loop
            lLine = vBuf.ToString
            Return -1
        Catch ex As Exception
            ' end of file 結尾時
            Return 0
        End Try
    End Function
    Public Shared Sub readFileClose(ByVal lIdx As Integer)
        '   關閉檔案
        '   (1) = 檔案代號
        Try
            ' Close errors, including an empty slot, are ignored; the slot keeps its reference
            ' until it is reopened.
            gReadStream(lIdx).Close()
        Catch ex As Exception
        End Try
    End Sub
    ' ============================================================================================================
    ' 開啟寫入檔案
    Public Shared Function writeFileOpen(ByVal lIdx As Integer, ByVal lFile As String) As Integer
        '   開啟檔案
        '   (1) = 檔案代號
        '   (2) = 檔案名稱
        '   return 0=開啟檔案錯誤 -1=正確
        If gWriteMax < lIdx Then
            gWriteMax = lIdx
            ReDim Preserve gWriteStream(gWriteMax + 1)
        End If
        Try
            ' Always truncates (append False); unlike readFileOpen there is no retry, and one
            ' failure returns 0.
            gWriteStream(lIdx) = My.Computer.FileSystem.OpenTextFileWriter(lFile, False)
            Return -1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ' ============================================================================================================
    '   寫入檔案行
    Public Shared Sub writeFileLine(ByVal lIdx As Integer, ByRef lLine As String)
        '   寫入檔案
        '   (1) = 檔案代號
        '   (2) = 資料
        Try
            ' Write errors, including an unopened slot, are silently dropped.
            gWriteStream(lIdx).WriteLine(lLine)
        Catch ex As Exception
        End Try
    End Sub
    '   寫入檔案
    Public Shared Sub writeFile(ByVal lIdx As Integer, ByRef lLine As String)
        '   寫入檔案
        '   (1) = 檔案代號
        '   (2) = 資料
        Try
            ' Same as writeFileLine but adds no line break.
            gWriteStream(lIdx).Write(lLine)
        Catch ex As Exception
        End Try
    End Sub
    ' ============================================================================================================
    '   關閉寫入檔案
    Public Shared Sub writeFileClose(ByVal lIdx As Integer)
        '   關閉檔案
        '   (1) = 檔案代號
        Try
            ' Closing flushes buffered text; data written without this close may never reach disk.
            gWriteStream(lIdx).Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds the cache file name for one SQL text. On the first call it also derives gDupPreFile
    ''' and may empty the cache when the source tables hold newer data. On Error Resume Next means
    ''' any failing query or file step is skipped and the path is still returned.
    ''' </summary>
    Public Shared Function getDataFileCer(ByVal lSql As String) As String
        '   取出資料檔案
        '   增加重複資料庫保留2個月份
        '   將最大交易日期與原來的檔案相比, 減少資料庫.
        On Error Resume Next
        Dim lRtn As String = ""
        Dim lText As New System.Text.StringBuilder
        Dim lTab As String
        Dim lKeyText As String

        If Len(gDupPreFile) = 0 Then
            ' The prefix embeds the two-digit current month, so each month uses a different set of
            ' cache file names.
            gDupPreFile = common.getWorkPath() & "~tmp" & Format(Now, "MM") & "sl"
            Dim lBDate = Val(readFileText(common.getWorkPath() & "staitsdup.wrk"))
            lTab = "select max(transdate) t1 from stc07 where transdate>" & Format(lBDate, "0")
            ' The stc09 column is compared at 1000 times the stored value and divided by 1000 in
            ' the result, so both selects return values on the same scale; descending order puts
            ' the larger maximum in row 0.
            lTab &= " union select max(trsdate/1000) t1 from  stc09  where trsdate>" & Format(lBDate * 1000, "0") & " order by t1 desc "
            If comDB.tableOpenNoErr(1, 51, lTab, "") Then
                If Not IsDBNull(comDB.tableGetSource(51).Rows(0)(0)) Then
                    lBDate = comDB.tableGetSource(51).Rows(0)(0)
                    ' A new maximum is saved back to staitsdup.wrk and all cache files with the
                    ' current prefix are deleted, so results cached before this data arrived are
                    ' not served.
                    If lBDate > 0 Then
                        writeFileText(common.getWorkPath() & "staitsdup.wrk", Format(lBDate, ""))

                        If Len(Dir(gDupPreFile & "*.*")) > 0 Then
                            Kill(gDupPreFile & "*.*")
                        End If
                    End If
                End If

            End If
        End If

        ' Database name and connection string are part of the key, so the same SQL against another
        ' database gets a different file.
        If Not IsNothing(comDB.DBSet(1)) Then
            lText.Append(comDB.DBSet(1).DBNM)
            lText.Append(comDB.DBSet(1).connect)
        End If
        lKeyText = lText.ToString & lSql ' 原來檔案
        lText.Clear()

        ' The key text is hashed with common.getEncryptShaPlus, giving a fixed-form file name
        ' instead of raw SQL.
        lTab = common.getEncryptShaPlus(lKeyText)
        lRtn = gDupPreFile & lTab

        ' Caps the path at 230 characters before adding ".dat", keeping the full path within
        ' common Windows path limits.
        If Len(lRtn) > 230 Then
            lRtn = Mid(lRtn, 1, 230)
        End If
        Return lRtn & ".dat"
    End Function
    '   取出資料檔案
    '   (1) = 檔案種類
    '   (2) = 條件
    '   (3) = 資料表   stc01 - stc09   stq01 - stq09 ....
    Public Shared Function getDataFile(ByVal lKind As Integer, ByVal lSql As String, ByVal lTable As String) As String
        ' Returns "" both when caching is switched off and when no cached file exists or it is
        ' empty, so callers treat "" as a miss.
        If gNoCheckDupMk > 0 Then Return ""
        Return readFileText(getDataFileCer(lSql))
    End Function
    Public Shared Sub setDataFile(ByVal lKind As Integer, ByVal lSql As String, ByVal lTable As String, ByVal lData As String)
        On Error GoTo L_END
        ' Writes UTF-8, which readFileText in getDataFile decodes by default; errors are ignored
        ' through Resume Next.
        Dim lFile = getDataFileCer(lSql)
        writeFileTextUTF(lFile, lData)
        Exit Sub
L_END:
        Resume Next
    End Sub
    Public Shared Function checkDupTable(ByVal lTable As String) As Integer
        ' A table listed in gNoCheckTable returns 0 before any other test; the match is a
        ' substring search for "," plus the name.
        If Len(gNoCheckTable) > 0 AndAlso InStr(gNoCheckTable, "," & lTable, vbTextCompare) > 0 Then Return 0
        ''增加日期
        If InStr(lTable, "stc0") > 0 Then
            ' Matching is by substring and ignores case, so a name such as "STC01X" also returns
            ' -1 here.
            If InStr(lTable, "stc01") > 0 OrElse
                InStr(lTable, "stc02") > 0 OrElse
                InStr(lTable, "stc03") > 0 OrElse
                InStr(lTable, "stc04") > 0 OrElse
                InStr(lTable, "stc06") > 0 OrElse
                InStr(lTable, "stc07") > 0 OrElse
                InStr(lTable, "stc09") > 0 OrElse
                InStr(lTable, "stc19") > 0 Then
                Return -1
            End If

        End If
        ' Names containing inc0, src0 or mapcode return -1; every name not matched above returns
        ' 0.
        If (InStr(lTable, "inc0") > 0) OrElse (InStr(lTable, "src0") > 0) Then
            Return -1           ' 外幣檔案
            '(2)外幣檔案
        ElseIf InStr(lTable, "mapcode") > 0 Then
            Return -1
            '比對資料 不寫入 不更新時間	20181106
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' 主機上傳
    ''' </summary>
    Public Shared Function ftpUpload(ByVal lFtpUrl As String, ByVal lFptFile As String, ByVal lFtpUid As String, ByVal lFtpPwd As String) As Integer
        '增加判斷SSL 20241001
        Return ftpUpload(lFtpUrl, lFptFile, lFptFile, lFtpUid, lFtpPwd, 0)
    End Function
    ''' <summary>
    ''' lFptSSL uses two digits: a nonzero ones digit enables SSL, and 10 or more switches to active
    ''' mode. For example, 11 gives SSL active, 1 gives SSL passive, and 10 gives plain active.
    ''' Returns -1 on success and 0 on failure.
    ''' </summary>
    Public Shared Function ftpUpload(ByVal lFtpUrl As String, ByVal lFptFile As String, ByVal lftpFileT As String, ByVal lFtpUid As String, ByVal lFtpPwd As String, ByVal lFptSSL As Integer) As Integer
        '增加判斷SSL 20241001
        Dim lUploadFile = Dir(lftpFileT)

        gFptMsg = ""
        If Len(lFtpUrl) > 0 Then
            lFtpUrl &= "/"
        End If
        Try
            Dim lFtpReq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(lFtpUrl & lUploadFile)

            If lFptSSL Mod 10 > 0 Then
                ' This callback is set on ServicePointManager, so it applies process-wide to every
                ' later SSL request, not only this one. It accepts a certificate only when there
                ' are no policy errors.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) errors = SslPolicyErrors.None
            End If

            lFtpReq.Credentials = New NetworkCredential(lFtpUid, lFtpPwd)
            lFtpReq.Method = WebRequestMethods.Ftp.UploadFile '設定FTP為上傳模式
            lFtpReq.UsePassive = True '被動模式(此模式會使用隨機的通訊埠，而非21Port，如非必要，請盡量使用被動模式)
            If lFptSSL >= 10 Then lFtpReq.UsePassive = False
            If lFptSSL Mod 10 > 0 Then lFtpReq.EnableSsl = True

            lFtpReq.Timeout = 360000 '設定上傳的TimeOut為6分鐘
            ' The whole file is read into memory before upload, so memory use grows with file
            ' size.
            Dim lFileBytes As Byte() = System.IO.File.ReadAllBytes(lFptFile)
            Dim lStmFtpReq As IO.Stream = lFtpReq.GetRequestStream '取得資料流
            lStmFtpReq.Write(lFileBytes, 0, lFileBytes.Length) '開始上傳檔案
            lStmFtpReq.Close()
            lStmFtpReq.Dispose()
            Return -1
        Catch ex As Exception
            '顯示錯誤訊息
            gFptMsg = "無法上傳檔案(" & lFtpUrl & ":" & lFptFile & ")" & ex.ToString &
                " u:" & lFtpUid & " p:***:" & Format(lFptSSL, "")
            ' The failure is both queued as a mail through comMail.insertMail and written to the
            ' program log.
            comMail.insertMail(0, common.sSmtpMail, common.sSmtpName, "support@mail.example", "", "無法上傳檔案", gFptMsg, "")
            common.writeLog(gFptMsg)
            Return 0
        End Try


    End Function
    ''' <summary>
    ''' Downloads one remote file to lPath\lFile, using a name from common.getRandom when lFile is
    ''' empty. The local path is returned even when the download fails, so callers need to check
    ''' that the file exists.
    ''' </summary>
    Public Shared Function ftpDownLoadFile(ByVal lFtpUrl As String, ByVal lFptFile As String, ByVal lPath As String, ByVal lFile As String, ByVal lFtpUid As String, ByVal lFtpPwd As String, ByVal lFptSSL As Integer) As String

        If Len(lFtpUrl) > 0 Then
            lFtpUrl &= "/"
        End If
        If Len(lPath) > 0 Then
            lPath &= "\"
        End If
        '增加下載檔名 空白時 使用亂數 20160608
        Try

            ' Errors are ignored, so an already existing folder does not stop the download.
            MkDir(lPath)
        Catch ex As Exception
        End Try

        If Len(lFile) = 0 Then lFile = common.getRandom(1)
        Try
            ' 建立一個FtpWebRequest物件(會指定使用者要求的檔案是什麼?!)
            Dim lFtpReq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(lFtpUrl & lFptFile)

            '設定使用者密碼(此為FTP上的密碼，並非個人電腦或是虛擬主機後台密碼)
            lFtpReq.Credentials = New NetworkCredential(lFtpUid, lFtpPwd)

            If lFptSSL Mod 10 > 0 Then
                System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) errors = SslPolicyErrors.None
            End If

            ' 認證使用者帳號密碼
            lFtpReq.Credentials = New NetworkCredential(lFtpUid, lFtpPwd)

            ' 設定 FTP要求方法為下載檔案
            lFtpReq.Method = WebRequestMethods.Ftp.DownloadFile '定FTP為下載模式
            ' Passive mode stays at the FtpWebRequest default unless lFptSSL is 10 or more,
            ' matching the flag rules of ftpUpload.
            If lFptSSL >= 10 Then lFtpReq.UsePassive = False
            If lFptSSL Mod 10 > 0 Then lFtpReq.EnableSsl = True

            ' 用 FtpWebResponse 來取得 FTP 回應
            Dim lFtpResp As System.Net.FtpWebResponse = lFtpReq.GetResponse

            ' 用 Stream 來接收 FTP 伺服器傳過來的檔案資料內容
            Dim lResStream As System.IO.Stream = lFtpResp.GetResponseStream()

            ' 將 Stream 的內容全部讀出來放到 lContent 裡面 (位元組原樣, 不轉碼)
            Dim lContent As New System.IO.MemoryStream
            ' The bytes are copied unchanged, with no text decoding, so binary files survive
            ' intact.
            lResStream.CopyTo(lContent)

            ' Deletes any existing target first, clearing read-only attributes through killFile.
            killFile(lPath & lFile)
            My.Computer.FileSystem.WriteAllBytes(lPath & lFile, lContent.ToArray, False)

            '關閉檔案資料流
            lResStream.Close()

            '關閉 FTP 連線
            lFtpResp.Close()
        Catch ex As Exception
            '顯示錯誤訊息
            common.writeLog("無法下載檔案(" & lFtpUrl & ":" & lPath & ":" & lFile & ")" & ex.ToString)
        End Try
        Return lPath & lFile
    End Function
    ''' <summary>
    ''' Lists remote folder lDir and downloads each listed file into local folder lFptPath, without
    ''' SSL options. Returns the raw list of names, including any that were skipped or failed.
    ''' </summary>
    Public Shared Function ftpDownLoad(ByVal lFtpUrl As String, ByVal lDir As String, ByVal lFptPath As String, ByVal lFtpUid As String, ByVal lFtpPwd As String) As String()
        Dim ldown() As String
        If Len(lFtpUrl) > 0 Then
            lFtpUrl &= "/"
        End If
        If Len(lFptPath) > 0 Then
            lFptPath &= "\"
        End If
        Try

            MkDir(lFptPath)
        Catch ex As Exception
        End Try
        '測試連線
        Try
            ' 建立一個FTP連線
            Dim lFtp As System.Net.FtpWebRequest = System.Net.WebRequest.Create(lFtpUrl & lDir)

            '設定使用者密碼(此為FTP上的密碼，並非個人電腦或是虛擬主機後台密碼)
            lFtp.Credentials = New NetworkCredential(lFtpUid, lFtpPwd)
            ' 設定WebRequestMethod為ListDirectory
            lFtp.Method = WebRequestMethods.Ftp.ListDirectory

            ' 取得下回應
            Dim lResFtpResp As FtpWebResponse = lFtp.GetResponse()

            ' The listing is read with the StreamReader's default UTF-8 decoding.
            Dim lListing$ = New System.IO.StreamReader(lResFtpResp.GetResponseStream()).ReadToEnd()
            lResFtpResp.Close()

            ' Converts CRLF and then bare LF to CR, so one Split on CR handles every line-ending
            ' style.
            lListing = common.getReplace(lListing, vbCrLf, vbCr)
            lListing = common.getReplace(lListing, vbLf, vbCr)

            ldown = lListing.Split(CChar(vbCr))

        Catch ex As Exception
            '顯示錯誤訊息
            common.writeLog("無法下載檔案(" & lFtpUrl & ":" & lDir & ":" & lFptPath & ")" & ex.ToString)
            ' On a listing failure, returns a two-element array of Nothing entries rather than an
            ' empty array.
            ReDim ldown(1)
            Return ldown
        End Try

        ' Stops before the last split piece, which is empty when the listing ends with a line
        ' break.
        For kk As Integer = 0 To ldown.Length - 2
            ' Names that would resolve outside lFptPath (for example containing "..\") are logged
            ' and not downloaded, so the listing cannot direct writes elsewhere.
            If Len(ldown(kk)) > 0 AndAlso Not isInsideFolder(lFptPath, ldown(kk)) Then
                common.writeLog("無法下載檔案(" & lFtpUrl & ":" & lDir & ":" & lFptPath & ":" & ldown(kk) & ")")
            ElseIf Len(ldown(kk)) > 0 Then
                Try
                    ' A bare name from the listing is fetched from the listed directory lDir.
                    Dim lFtpReq As System.Net.FtpWebRequest = System.Net.WebRequest.Create(lFtpUrl & If(Len(lDir) > 0 AndAlso InStr(ldown(kk), "/") = 0, lDir.TrimEnd("/"c) & "/", "") & ldown(kk))

                    ' 認證使用者帳號密碼
                    lFtpReq.Credentials = New NetworkCredential(lFtpUid, lFtpPwd)

                    ' 設定 FTP要求方法為下載檔案
                    lFtpReq.Method = WebRequestMethods.Ftp.DownloadFile

                    ' 用 FtpWebResponse 來取得 FTP 回應
                    Dim lFtpResp As System.Net.FtpWebResponse = lFtpReq.GetResponse

                    ' 用 Stream 來接收 FTP 伺服器傳過來的檔案資料內容
                    Dim lResStream As System.IO.Stream = lFtpResp.GetResponseStream()

                    ' 將 Stream 的內容全部讀出來放到 lContent 裡面 (位元組原樣, 不轉碼)
                    Dim lContent As New System.IO.MemoryStream
                    lResStream.CopyTo(lContent)

                    ' Overwrites any existing local file of the same name; each file's failure is
                    ' logged and the loop goes on to the next name.
                    My.Computer.FileSystem.WriteAllBytes(lFptPath & ldown(kk), lContent.ToArray, False)

                    '關閉檔案資料流
                    lResStream.Close()
                    '關閉 FTP 連線
                    lFtpResp.Close()
                Catch ex As Exception
                    '顯示錯誤訊息
                    common.writeLog("無法下載檔案(" & lFtpUrl & ":" & lDir & ":" & lFptPath & ")" & ex.ToString)
                End Try
            End If
        Next
        ftpDownLoad = ldown
    End Function
    ''' <summary>
    ''' Resolves both paths to absolute form and requires the file to lie strictly below the base.
    ''' For example, base "dl\" with "..\x.txt" resolves to the parent folder and gives False.
    ''' </summary>
    Private Shared Function isInsideFolder(ByVal lBase As String, ByVal lFile As String) As Boolean
        Try
            Dim vBase As String = Path.GetFullPath(If(Len(lBase) > 0, lBase, "."))
            ' The trailing separator prevents a sibling such as "C:\dlx\f" from matching base
            ' "C:\dl".
            If Not vBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then vBase &= Path.DirectorySeparatorChar
            Dim vFile As String = Path.GetFullPath(lBase & lFile)
            ' The length check rejects a name that resolves to the base folder itself; invalid
            ' path characters raise an exception and give False.
            Return vFile.StartsWith(vBase, StringComparison.OrdinalIgnoreCase) AndAlso vFile.Length > vBase.Length
        Catch ex As Exception
            Return False
        End Try
    End Function
    '   上傳檔案至Class
    Public Shared Function uploadFile(ByVal lKind As Integer, ByVal lOrgFile As String,
        ByVal lDestPath As String, ByVal lDestFile As String) As Integer
        ' Defaults to database slot 1.
        Return uploadFile(1, lKind, lOrgFile, lDestPath, lDestFile)
    End Function
    Public Shared Function uploadFile(ByVal lDB As Integer, ByVal lKind As Integer, ByVal lOrgFile As String,
        ByVal lDestPath As String, ByVal lDestFile As String) As Integer
        '   上傳檔案至Class
        '   (1) = 種類 1=上行檔案
        '       = 檔案類
        '       = 登入者    1=分公司
        '   (2) = 原始檔案
        '   (3) = 儲存位置
        '   (4) = 檔案名稱
        '   return 0=資料錯誤  -1=成功
        '   上傳檔案
        Dim lParams(3) As String
        ' Only element 1 is used; it carries each byte chunk to comDB.webQuery.
        Dim lBin As Byte()()

        Dim lOffset As Integer
        ' Chunk size in bytes comes from comDB.sXmlBuf, capped below at the file's size range.
        Dim lLen As Integer = comDB.sXmlBuf

        Dim lFileSize As Integer

        Try
            Dim lFileStr As New System.IO.FileStream(lOrgFile, System.IO.FileMode.Open,
               System.IO.FileAccess.Read)
            Dim lReader As System.IO.BinaryReader = New System.IO.BinaryReader(lFileStr)

            ReDim lBin(1)
            lFileSize = lFileStr.Length * 2
            If lLen > lFileSize Then lLen = lFileSize
            lParams(1) = lDestFile
            lParams(3) = lDestPath

            Dim lFilVal As String
            For lOffset = 0 To lFileSize - 1 Step lLen
                'bin 欄位, 是檔案
                lBin(1) = lReader.ReadBytes(lLen)
                If lOffset = 0 Then
                    ' Query 80 starts the remote file with the first chunk and query 81 sends each
                    ' later chunk, so the order of calls matters on the receiving side.
                    lFilVal = comDB.webQuery(lDB, 80, lParams, lBin)
                Else
                    lFilVal = comDB.webQuery(lDB, 81, lParams, lBin)
                End If
                ' An empty reply is reported through common.sysStdMsg but does not stop the loop
                ' or change the -1 result.
                If Len(lFilVal) = 0 Then
                    common.sysStdMsg("E000", "上傳檔案錯誤! (" & lDestFile & ":" & lFilVal & ")")
                End If
            Next
            lReader.Close()
            lFileStr.Close()
        Catch ex As Exception
            ' Only exceptions, such as a missing source file, return 0.
            common.sysStdMsg("E000", "上傳檔案錯誤! (" & lDestFile & ") >> " & ex.ToString)
            Return 0
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Substring by display width: characters with Asc codes 0–255 count as one column and all
    ''' others as two. lPos and lLen are widths, not character counts.
    ''' </summary>
    Public Shared Function midB(ByVal lSou As String,
        ByVal lPos As Integer, ByVal lLen As Integer) As String
        '   取出字串
        Dim lPosit As Integer
        Dim lWidth As Integer
        Dim lChr As Integer
        '   取出字串
        Dim lPart As String

        If lLen = 0 OrElse Len(lSou) = 0 Then
            Return ""
        End If
        lWidth = 0
        For lPosit = 1 To Len(lSou)
            lChr = Asc(Mid(lSou, lPosit, 1))
            Select Case lChr
                Case 0 To 255
                    lWidth += 1
                Case Else
                    lWidth += 2
            End Select
            ' Starts at the first character whose running width reaches lPos. For example, "AB中文"
            ' with lPos 3 reaches width 4 at "中", so "中文" is taken.
            If lWidth >= lPos Then
                lPart = Mid(lSou, lPosit, lLen)
                Exit For
            End If
        Next
        lWidth = 0
        For lPosit = 1 To Len(lPart)
            lChr = Asc(Mid(lPart, lPosit, 1))
            Select Case lChr
                Case 0 To 255
                    lWidth += 1
                Case Else
                    lWidth += 2
            End Select
            ' Trims the taken piece where its width reaches lLen. Continuing the example, "中"
            ' alone has width 2 ≥ 2, so the result is "中".
            If lWidth >= lLen Then
                lPart = Mid(lPart, 1, lPosit)
                Exit For
            End If
        Next

        Return lPart
    End Function
    Public Shared Sub fileCopy2(ByRef lSouFile As String, ByRef lDestFile As String)
        '   複製檔案   VB function
        '   (1) - 來源檔案
        '   (2) - 目的檔案
        '   return None
        On Error GoTo L_Error
        ' Deleting first clears read-only attributes that could block the overwrite; any error in
        ' either step is skipped via Resume Next.
        killFile(lDestFile)
        FileIO.FileSystem.CopyFile(lSouFile, lDestFile, True)
        Exit Sub
L_Error:
        Resume Next
    End Sub
    '=============================================================================================================
End Class
