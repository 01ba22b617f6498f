Option Compare Text
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Text
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Partial Public Class common

    ''' <summary>
    ''' Protocol version that picks the encodeText layout. A value above 10000 is divided by 10000
    ''' first, so 20005 selects layout 2, and any result of 1 or less selects layout 1.
    ''' </summary>
    Public Shared sServerVer As Integer

    ''' <summary>
    ''' Derives the AES key from the SHA-256 hash of lKeyA (32 bytes, so AES-256) and the IV from
    ''' the MD5 hash of lKeyB (16 bytes, one AES block). It then decrypts the Base64 input and
    ''' decodes the plaintext as UTF-8.
    ''' </summary>
    Public Shared Function getDecryptUtf8(ByVal lDecrypt As String, ByVal lKeyA As String, ByVal lKeyB As String) As String
        Try
            Dim aesAlg As New AesCryptoServiceProvider
            Dim bytes() As Byte = Convert.FromBase64String(lDecrypt)
            Dim sha2 As New System.Security.Cryptography.SHA256CryptoServiceProvider()
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim sha2Result As Byte() = sha2.ComputeHash(Encoding.UTF8.GetBytes(lKeyA))
            Dim md5Result As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(lKeyB))
            aesAlg.Key = sha2Result
            aesAlg.IV = md5Result
            Dim ms As New MemoryStream
            ' The decryptor writes into the memory stream, and FlushFinalBlock processes the last
            ' block and its padding. Without it, the tail of the plaintext would be missing from
            ' ms.
            Dim crypStream As New CryptoStream(ms, aesAlg.CreateDecryptor, CryptoStreamMode.Write)
            crypStream.Write(bytes, 0, bytes.Length)
            crypStream.FlushFinalBlock()
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
        Catch ex As Exception
            ' Any failure, such as bad Base64, wrong keys or bad padding, is logged with at most
            ' the first 100 input characters, and the caller gets an empty string instead of an
            ' exception.
            writeLog("解密錯誤:" & ex.ToString & "   >>" & Mid(lDecrypt, 1, 100))
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Reads the whole input file, passes its text through getEncrypt and writes the result to
    ''' lOutFile.
    ''' </summary>
    Public Shared Sub getEncryptFile(ByVal lInpFile As String, ByVal lOutFile As String, ByVal lKey As String)
        Dim sAll As String = comIO.readFileTextBig(lInpFile, "")
        sAll = getEncrypt(sAll, "")
        comIO.writeFileText(lOutFile, sAll)
    End Sub

    ''' <summary>
    ''' Reverse of getEncryptFile: reads the text, passes it through getDecrypt and writes the
    ''' result with comIO.writeFileTextBig5.
    ''' </summary>
    Public Shared Sub getDecryptFile(ByVal lInpFile As String, ByVal lOutFile As String, ByVal lKey As String)
        Dim sAll As String = comIO.readFileText(lInpFile)
        sAll = getDecrypt(sAll, "")
        comIO.writeFileTextBig5(lOutFile, sAll)
    End Sub

    Public Shared Function getDeCode(ByVal lKind As Integer, ByVal lVal As String) As String
        Dim i, j As Integer
        Dim sOut As String
        Dim nBefore, nAfter As Integer
        Dim sChars As String = "H8EstMdAw7Gz01xkDeYlmWcgfV7hARSpqr5TU3vLyNX6781xkDeYlm123445WcgfV7hARS56756pqr567TU3vLyNXoB9C2bO4FPZau6nJIijKz01g69"
        Dim nPos As Integer
        If lKind <= 1 Then
            ' Rnd gives a value in [0,1), so nBefore is 1 to 3 and nAfter is 1 to 2. Each count is
            ' one digit, which lets the decoder read it from a fixed position.
            nBefore = CInt(Int(Rnd() * 3) + 1)
            nAfter = CInt(Int(Rnd() * 2) + 1)
            ' The four-character header is "@P", then the before-count, then the after-count.
            ' Example: nBefore=1 and nAfter=2 give "@P12".
            sOut = "@P" & Format(nBefore, "0") & Format(nAfter, "0")
            For i = 1 To Len(lVal)
                For j = 1 To nBefore
                    sOut &= Mid(sChars, CInt(Int(Rnd() * Len(sChars)) + 1), 1)
                Next
                sOut &= Mid(lVal, i, 1)
                For j = 1 To nAfter
                    sOut &= Mid(sChars, CInt(Int(Rnd() * Len(sChars)) + 1), 1)
                Next
            Next
            Return sOut
        ElseIf Mid(lVal, 1, 2) <> "@P" Then
            Return lVal
        Else
            nBefore = CInt(Val(Mid(lVal, 3, 1)))
            nAfter = CInt(Val(Mid(lVal, 4, 1)))
            sOut = ""
            ' The first real character sits after the 4-character header and nBefore filler
            ' characters. Each later one is nBefore+nAfter+1 further on. Example: "abc" with
            ' header "@P12" is 16 characters long, with real characters at 6, 10 and 14. After 14
            ' the position becomes 18, which is not below 16, so the loop stops.
            nPos = 5 + nBefore
            Do
                sOut &= Mid(lVal, nPos, 1)
                nPos += nBefore + nAfter + 1
            Loop While nPos < Len(lVal)
            Return sOut
        End If
    End Function

    ''' <summary>
    ''' Replaces numeric character references in the text with the characters they stand for:
    ''' "&amp;#65;" (decimal) and "&amp;h41;" (hex) both become "A".
    ''' </summary>
    Public Shared Function setChangeUnicode(ByVal lText As String) As String
        If InStr(lText, "&#") = 0 AndAlso InStr(lText, "&h") = 0 Then
            Return lText
        End If
        ' Errors, such as a code that ChrW rejects, are ignored and the scan continues.
        On Error Resume Next
        Dim nStart As Integer = 1
        Dim nEnd, nCode As Integer
        Dim sCode, sChar As String
        Do While InStr(nStart, lText, "&#") > 0
            nStart = InStr(nStart, lText, "&#")
            nEnd = InStr(nStart + 2, lText, ";")
            ' If no ";" is found, InStr returns 0, which is below nStart. A ";" more than 10
            ' characters away is also rejected. In either case a following space is used as the
            ' terminator.
            If nEnd < nStart OrElse nStart + 10 < nEnd Then
                nEnd = InStr(nStart + 2, lText, " ")
            End If
            ' The terminator must lie more than 3 characters past "&", so at least two digits are
            ' needed. Example: "&#65;" with nStart=1 has nEnd=5, which passes, while "&#9;" has
            ' nEnd=4 and is left as is.
            If nEnd - nStart < 10 AndAlso nEnd > nStart + 3 Then
                sCode = Mid(lText, nStart, nEnd - nStart + 1)
                ' Takes the digits between "&#" and the terminator. Example: "&#65;" gives "65",
                ' and ChrW(65) is "A".
                nCode = CInt(Val(Mid(sCode, 3, Len(sCode) - 3)))
                sChar = ChrW(nCode)
                lText = getReplace(lText, sCode, sChar)
                ' Together with the +2 below, the scan restarts one position after the inserted
                ' character, so the replacement is never rescanned.
                nStart = nStart - 1
            End If
            nStart = nStart + 2
        Loop
        nStart = 1
        ' Option Compare Text makes InStr match "&H" as well.
        Do While InStr(nStart, lText, "&h") > 0
            nStart = InStr(nStart, lText, "&h")
            nEnd = InStr(nStart + 2, lText, ";")
            If nEnd < nStart OrElse nStart + 10 < nEnd Then
                nEnd = InStr(nStart + 2, lText, " ")
            End If
            If nEnd - nStart < 10 AndAlso nEnd > nStart + 3 Then
                sCode = Mid(lText, nStart, nEnd - nStart + 1)
                ' Keeps the "&h" prefix and drops only the terminator, so Val reads the digits as
                ' hexadecimal. Example: "&h41" is 65.
                nCode = CInt(Val(Mid(sCode, 1, Len(sCode) - 1)))
                sChar = ChrW(nCode)
                lText = getReplace(lText, sCode, sChar)
                nStart = nStart - 1
            End If
            nStart = nStart + 2
        Loop
        Return lText
    End Function

    ''' <summary>
    ''' Builds unique-looking strings for names and codes, chosen by lType. They combine the clock
    ''' with a shared counter that increases on every call, so two calls within the same clock tick
    ''' still differ.
    ''' </summary>
    Public Shared Function getRandom(ByVal lType As Integer) As String
        ' gTmpFile is built once per process: work path, "~tmp", the day of month, a hex part from
        ' the clock ticks, and a suffix from the program id and command-line values. Types 6 and 7
        ' append to it.
        If Len(gTmpFile) = 0 Then
            sUniqeCode = Mid(gPgmId, 3, 2) & Hex(Val(getCmdAssign("RND")) + Val(getCmdAssign("PROCSEQ")) + Now.Ticks Mod 90) & "g"
            If Len(sUniqeCode) = 0 Then
                sUniqeCode = "t"
            End If
            gTmpFile = getWorkPath() & "~tmp" & Format(Now, "dd") & Hex(Int(Now.Ticks Mod comDB.tickBaseM)) & sUniqeCode
        End If
        ' The counter starts at a clock-derived value from 0 to 499. It is reset the same way once
        ' it passes 10,000,000, which keeps it well inside Integer range.
        If sHMSCounter = 0 Then
            sHMSCounter = CInt(Now.Ticks Mod 500)
        End If
        If sHMSCounter > 10000000 Then
            sHMSCounter = CInt(Now.Ticks Mod 500)
        End If
        sHMSCounter = sHMSCounter + 1
        Select Case lType
            Case 1
                Return "~" & Format(Now, "MMddHHmmssf") & Format(sHMSCounter Mod 100, "")
            Case 2
                Return Format(sHMSCounter, "000")
            Case 3
                Return sUserid & Format(Now, "HHmmss") & Format(sHMSCounter Mod 1000, "")
            Case 5
                Return "~tmp" & Format(Now, "MMddHmsfff") & "r" & Format(sHMSCounter Mod 100, "")
            Case 6
                Return gTmpFile & Format(sHMSCounter, "000")
            Case 7
                Return gTmpFile & "t" & Format(sHMSCounter, "000")
            Case 8
                ' Formats sDate with an empty format string, then appends hour, minutes and the
                ' last digit of the counter.
                Return Format(sDate, "") & Format(Now, "HHmm") & Format(sHMSCounter Mod 10, "")
            Case 9
                ' Five digits from 00000 to 79999. getRandomInt relies on this range to convert
                ' the result to an Integer.
                Return Format(sHMSCounter Mod 80000, "00000")
            Case 10
                Return Format(Now, "dHmsff") & Format(sHMSCounter Mod 100, "")
            Case 11
                Return CStr(Now.Ticks Mod 100000000) & CStr(Now.Ticks / comDB.tickBase Mod 100000)
            Case 20
                Return "tmp" & Format(Now, "yyMMddHHmmssff") & Format(sHMSCounter Mod 100, "")
            Case 21
                Return Format(Now, "yyMMddHHmmssff") & Format(sHMSCounter Mod 100, "")
            Case 60
                Return getOutPath() & "~t" & Format(Now, "yyMMddHHmmss") & "_" & Format(sHMSCounter Mod 1000, "000")
            ' Builds a 6-character code. By default odd positions are lowercase letters and even
            ' positions are digits. Positions nUpper1 (1 to 6 after CInt rounding) and nUpper2 (2
            ' to 7) become uppercase letters instead.
            Case 80
                Dim sCode As String = ""
                Dim nUpper1 As Integer = CInt(Rnd() * 5 + 1)
                Dim nUpper2 As Integer = CInt(Rnd() * 5 + 2)
                Dim i As Integer
                For i = 1 To 6
                    Select Case i
                        Case nUpper1, nUpper2, 10
                            sCode &= Chr(CInt(Int(Rnd() * 26) + 65))
                        Case 1, 3, 5, 7, 11
                            sCode &= Chr(CInt(Int(Rnd() * 26) + 97))
                        Case Else
                            sCode &= Chr(CInt(Int(Rnd() * 10) + 48))
                    End Select
                Next
                ' Replaces "o" with "Q" and "0" with "8", so the code has no characters that look
                ' alike.
                sCode = getReplace(sCode, "o", "Q")
                sCode = getReplace(sCode, "0", "8")
                Return sCode
            Case Else
                Return Format(Now, "MMddHHmmssfff")
        End Select
    End Function

    Public Shared Function getRandomInt() As Integer
        Return CInt(getRandom(9))
    End Function

    ''' <summary>
    ''' Trims lPath, falls back to the shared work path when it is empty, and ensures a trailing "\"
    ''' or "/".
    ''' </summary>
    Public Shared Function getWorkPath(ByVal lPath As String) As String
        lPath = Trim(lPath)
        If Len(lPath) = 0 Then
            lPath = getWorkPath()
        End If
        Dim sLast As String = Mid(lPath, Len(lPath), 1)
        If sLast <> "\" AndAlso sLast <> "/" Then
            lPath &= "\"
        End If
        Return lPath
    End Function

    ''' <summary>
    ''' Chooses the work folder once and caches it in sWorkPath. It tries "\calrimexWork\" on C: and
    ''' then on D:, and falls back to the TEMP or TMP environment folder.
    ''' </summary>
    Public Shared Function getWorkPath() As String
        If Len(sWorkPath) = 0 Then
            ' Errors are ignored, so MkDir failing on a folder that already exists does not stop
            ' the probe.
            On Error Resume Next
            Dim sDir As String = "\calrimexWork\"
            Dim sLogName As String = "calrimex.log"
            Dim nFree As Long = 0
            If nFree < 1000000000 Then
                nFree = getDiskFree("c:\")
                ' A drive needs more than 1,000,000,000 free bytes. A timestamp is then written as
                ' a test, and if the written file is shorter than 5 bytes, nFree is set to 0 so
                ' the next choice is tried.
                If nFree > 1000000000 Then
                    sWorkPath = "c:" & sDir
                    MkDir(sWorkPath)
                    comIO.writeFileText(sWorkPath & sLogName, Format(Now, ""))
                    If comIO.getFileLen(sWorkPath & sLogName) < 5 Then
                        nFree = 0
                    End If
                End If
            End If
            If nFree < 1000000000 Then
                nFree = getDiskFree("d:\")
                If nFree > 1000000000 Then
                    sWorkPath = "d:" & sDir
                    MkDir(sWorkPath)
                    comIO.writeFileText(sWorkPath & sLogName, Format(Now, ""))
                    If comIO.getFileLen(sWorkPath & sLogName) < 5 Then
                        nFree = 0
                    End If
                End If
            End If
            If nFree <= 1000000000 Then
                sWorkPath = Trim(Environ("TEMP"))
                If Len(Trim(sWorkPath)) = 0 Then
                    sWorkPath = Trim(Environ("TMP"))
                End If
                ' If the variable holds several folders separated by ";", only the first one is
                ' used.
                If InStr(sWorkPath, ";") > 0 Then
                    sWorkPath = Trim(Mid(sWorkPath, 1, InStr(sWorkPath, ";") - 1))
                End If
                sWorkPath &= "\"
            End If
        End If
        Return sWorkPath
    End Function

    Public Shared Function getDiskFree(ByVal lDrive As String) As Long
        Try
            ' Any failure, such as a missing drive letter, returns 0, which makes getWorkPath skip
            ' that drive.
            Return My.Computer.FileSystem.GetDriveInfo(lDrive).TotalFreeSpace
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' In auto or autogen mode the output folder is the cached work path. Otherwise it is the
    ''' configured printer output path, or sWorkPath when that is empty, plus any OUTPLUS suffix,
    ''' with a trailing "\" added.
    ''' </summary>
    Public Shared Function getOutPath() As String
        If getCmdAssignInt("auto") > 0 OrElse getCmdAssignInt("autogen") > 0 Then
            If Len(sOutPath) = 0 Then
                sOutPath = getWorkPath()
            End If
            Return sOutPath
        Else
            Dim sPath As String = getPgmValue(6, "printer", "outpath")
            If Len(sPath) = 0 Then
                sPath = sWorkPath
            End If
            If Len(getCmdAssign("OUTPLUS")) > 0 Then
                sPath &= getCmdAssign("OUTPLUS")
            End If
            Return getDirPath(sPath)
        End If
    End Function

    Public Shared Function getExePath() As String
        If Len(sExePath) = 0 Then
            ' Dir returns only the file name of the executable. Removing it from the full path
            ' leaves the folder with its trailing separator.
            sExePath = Application.ExecutablePath
            Dim sName As String = Dir(sExePath, FileAttribute.Normal)
            sExePath = getReplace(sExePath, sName, "")
        End If
        Return sExePath
    End Function

    ''' <summary>
    ''' Like getWorkPath(lPath), but only "\" counts as a trailing separator, so a path ending in
    ''' "/" also gets "\".
    ''' </summary>
    Public Shared Function getDirPath(ByVal lPath As String) As String
        lPath = Trim(lPath)
        If Len(lPath) = 0 Then
            lPath = getWorkPath()
        End If
        If Mid(lPath, Len(lPath), 1) <> "\" Then
            lPath &= "\"
        End If
        Return lPath
    End Function

    ''' <summary>
    ''' Encodes the string's UTF-16 bytes with the byte-array overload below. An empty string
    ''' returns "" without computing a check value.
    ''' </summary>
    Public Shared Function encodeText(ByVal lKind As Integer, ByRef lSou As String) As String
        If Len(lSou) = 0 Then
            Return ""
        Else
            Dim bSou As Byte() = New UnicodeEncoding().GetBytes(lSou)
            Return encodeText(lKind, bSou)
        End If
    End Function

    ''' <summary>
    ''' lKind 0 is plain Base64. Otherwise it writes a one-character layout digit, the 9-digit check
    ''' value from getCerVal as UTF-16 Base64 (18 bytes become exactly 24 characters), one random
    ''' uppercase letter, and the payload. The payload therefore always starts at character 27.
    ''' </summary>
    Public Shared Function encodeText(ByVal lKind As Integer, ByRef lSou() As Byte) As String
        If lKind = 0 Then
            Return Convert.ToBase64String(lSou)
        Else
            Dim nCer As Integer = getCerVal(lSou)
            Dim uni As New UnicodeEncoding
            Dim bCer As Byte() = uni.GetBytes(Format(nCer, "000000000"))
            Dim nVer As Integer = sServerVer
            If nVer > 10000 Then
                nVer = CInt(nVer / 10000)
            End If
            ' lKind 2 forces layout 2 whatever the server version is.
            If lKind = 2 Then
                nVer = lKind
            End If
            If nVer <= 1 Then
                Return "1" & Convert.ToBase64String(bCer) & Chr(CInt(Rnd() * 25 + 65)) & Convert.ToBase64String(lSou)
            Else
                Dim i As Integer
                Dim bText As Byte()
                Dim sb As New StringBuilder
                sb.Append("2" & Convert.ToBase64String(bCer) & Chr(CInt(Rnd() * 25 + 65)))
                bText = uni.GetBytes(Convert.ToBase64String(lSou))
                ' Layout 2 takes the low byte of each UTF-16 character of the Base64 text and
                ' writes its code minus 30 in decimal. Base64 characters (codes 43 to 122) each
                ' become two digits. Example: "A" (65) becomes "35", and decodeStream adds the 30
                ' back.
                For i = 0 To bText.Length - 1 Step 2
                    Select Case bText(i)
                        Case Is < 40
                            sb.Append("0").Append(bText(i) - 30)
                        Case Is < 140
                            sb.Append(bText(i) - 30)
                    End Select
                Next
                Return sb.ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' lKind 1 or less decodes a Base64 or digit payload through decodeStream into a UTF-16 string.
    ''' Higher kinds turn the "#x$" tokens from encodeInit back into their words. lSou is ByRef and
    ''' is overwritten with that result.
    ''' </summary>
    Public Shared Function decodeText(ByVal lKind As Integer, ByRef lSou As String, ByRef lCerVal As Integer) As String
        lCerVal = 0
        If Len(lSou) = 0 Then
            Return ""
        ElseIf lKind <= 1 Then
            Return New UnicodeEncoding().GetString(decodeStream(lKind, lSou, lCerVal))
        Else
            encodeInit()
            Dim i As Integer
            For i = 0 To gDBMapCnt - 1
                lSou = getReplace(lSou, gDBMapTo(i), gDBMapFrom(i))
            Next
            Return lSou
        End If
    End Function

    ''' <summary>
    ''' Fills the shared token table once, while gDBMapCnt is still 0. It holds 20 entries and the
    ''' arrays have 31 slots. decodeText replaces the entries in index order.
    ''' </summary>
    Public Shared Sub encodeInit()
        If gDBMapCnt <= 0 Then
            gDBMapFrom(gDBMapCnt) = "select"
            gDBMapTo(gDBMapCnt) = "#s$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "insert"
            gDBMapTo(gDBMapCnt) = "#i$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "update"
            gDBMapTo(gDBMapCnt) = "#u$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "delete"
            gDBMapTo(gDBMapCnt) = "#d$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "from"
            gDBMapTo(gDBMapCnt) = "#f$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "into"
            gDBMapTo(gDBMapCnt) = "#t$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "value"
            gDBMapTo(gDBMapCnt) = "#v$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "where"
            gDBMapTo(gDBMapCnt) = "#w$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "order"
            gDBMapTo(gDBMapCnt) = "#o$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "Or "
            gDBMapTo(gDBMapCnt) = "#r$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "And "
            gDBMapTo(gDBMapCnt) = "#n$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "="
            gDBMapTo(gDBMapCnt) = "#e$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "&"
            gDBMapTo(gDBMapCnt) = "#a$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "'"
            gDBMapTo(gDBMapCnt) = "#q$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "userid"
            gDBMapTo(gDBMapCnt) = "#id$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "lg"
            gDBMapTo(gDBMapCnt) = "#qy$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "exe"
            gDBMapTo(gDBMapCnt) = "#x$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = "msi"
            gDBMapTo(gDBMapCnt) = "#m$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = vbCr
            gDBMapTo(gDBMapCnt) = "#13$"
            gDBMapCnt = gDBMapCnt + 1
            gDBMapFrom(gDBMapCnt) = vbLf
            gDBMapTo(gDBMapCnt) = "#10$"
            gDBMapCnt = gDBMapCnt + 1
        End If
    End Sub

    ''' <summary>
    ''' Reverses encodeText. lKind 0 is plain Base64. Otherwise it reads the 24-character check
    ''' header at position 2, and the payload from position 27 as Base64 (layout "1") or as
    ''' two-digit codes (any other layout).
    ''' </summary>
    Public Shared Function decodeStream(ByVal lKind As Integer, ByRef lSou As String, ByRef lCerVal As Integer) As Byte()
        Dim uni As New UnicodeEncoding
        ' With Resume Next at L0, any failing statement is skipped and the next one runs. The
        ' function can therefore return Nothing instead of raising an error.
        On Error GoTo L0
        lCerVal = 0
        If lKind = 0 Then
            decodeStream = Convert.FromBase64String(lSou)
            Exit Function
        End If
        Dim bCer As Byte() = Convert.FromBase64String(Mid(lSou, 2, 24))
        Dim i, nCer As Integer
        Select Case Mid(lSou, 1, 1)
            Case "1"
                decodeStream = Convert.FromBase64String(Mid(lSou, 27))
            Case Else
                Dim sb As New StringBuilder
                For i = 27 To Len(lSou) Step 2
                    sb.Append(Chr(CInt(Val(Mid(lSou, i, 2)) + 30)))
                Next
                decodeStream = Convert.FromBase64String(sb.ToString())
        End Select
        nCer = CInt(Val(uni.GetString(bCer)))
        ' When checkCerVal returns 0, the mismatch is logged with the first 200 decoded
        ' characters, and lCerVal is set to -1 for the caller.
        If Not checkCerVal(lCerVal, nCer) Then
            writeLog("認證檢核錯誤 (" & Format(lCerVal, "") & ":" & Format(Val(uni.GetString(bCer)), "") & ">>" & Mid(uni.GetString(decodeStream), 1, 200))
            lCerVal = -1
        End If
        Exit Function
L0:
        Resume Next
    End Function

    ''' <summary>
    ''' Builds a 9-digit check value from three parts: the shared counter (1 to 5) times
    ''' 100,000,000, the server date part times 10,000, and a 4-digit byte sum. The largest possible
    ''' result, 599,999,999, fits in an Integer.
    ''' </summary>
    Public Shared Function getCerVal(ByRef lByte() As Byte) As Integer
        Dim i As Integer
        Dim nLast As Integer = lByte.Length - 1
        Dim nEnd As Integer
        ' The sum starts from the array length. An empty array gives nLast=-1 and a sum of 166.
        Dim nSum As Integer = nLast + nLast + 168
        If nLast < 0 Then
            nLast = 0
        End If
        nEnd = nLast
        Dim nDate As Integer
        ' Only arrays longer than 31 bytes add byte data: the first 16 and the last 16 bytes, each
        ' reduced by a modulus.
        If nLast > 30 Then
            nLast = 15
            For i = 0 To nLast
                nSum += Math.Abs(lByte(i)) Mod 68 + Math.Abs(lByte(nEnd - i)) Mod 67 + i Mod 13
            Next
        End If
        If nSum <= 0 Then
            nSum = nLast
        End If
        ' A zero sServerDate means no server date is known, and 99 is used instead.
        If sServerDate = 0 Then
            nDate = 99
        Else
            nDate = comDB.getServerDateTime()
            nDate = nDate Mod 10000
            If nDate = 0 Then
                nDate = 99
            End If
        End If
        ' Example: counter 7, nDate 99 and nSum 200 give 3*100000000 + 990000 + 200 = 300990200.
        nSum = (sHMSCounter Mod 5 + 1) * 100000000 + nDate * 10000 + nSum Mod 10000
        Return nSum
    End Function

    Public Shared Function getCerVal(ByRef lSou As String) As Integer
        Dim bSou As Byte() = New UnicodeEncoding().GetBytes(lSou)
        Return getCerVal(bSou)
    End Function

    ''' <summary>
    ''' Returns -1 (True) when lSou is 0 or less, or when its last four digits match those of lDest.
    ''' Otherwise it logs both values and returns 0 (False).
    ''' </summary>
    Public Shared Function checkCerVal(ByVal lSou As Integer, ByVal lDest As Integer) As Integer
        If lSou <= 0 Then
            Return -1
        ElseIf lSou Mod 10000 = lDest Mod 10000 Then
            Return -1
        Else
            writeLog("認證錯誤: " & Format(lSou, "") & " > " & Format(lDest, ""))
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Converts text to ASCII through Encoding.Convert. Characters outside ASCII are replaced by
    ''' the encoder's fallback character.
    ''' </summary>
    Public Function convertText(ByVal lKind As Integer, ByVal lSou As String) As String
        Dim ascii As Encoding = Encoding.ASCII
        Dim uni As Encoding = Encoding.Unicode
        Dim bUni As Byte() = uni.GetBytes(lSou)
        Dim bAscii As Byte() = Encoding.Convert(uni, ascii, bUni)
        Dim cText(ascii.GetCharCount(bAscii, 0, bAscii.Length) - 1) As Char
        ascii.GetChars(bAscii, 0, bAscii.Length, cText, 0)
        Return New String(cText)
    End Function

    ''' <summary>
    ''' The End statement stops the whole process at once.
    ''' </summary>
    Public Shared Sub processEnd()
        End
    End Sub


    Public Shared gPgmId As String
    ''' <summary>
    ''' Shared counter that getRandom advances and that getCerVal reads.
    ''' </summary>
    Public Shared sHMSCounter As Integer
    Public Shared sWorkPath As String
    Public Shared sExePath As String
    Public Shared sOutPath As String
    Public Shared gTmpFile As String
    Public Shared sUserid As String
    Public Shared sUniqeCode As String
    Public Shared sDate As Integer
    ''' <summary>
    ''' Token pairs for decodeText: gDBMapTo(i) is replaced by gDBMapFrom(i). gDBMapCnt holds the
    ''' number of filled slots.
    ''' </summary>
    Public Shared gDBMapFrom(30) As String
    Public Shared gDBMapTo(30) As String
    Public Shared gDBMapCnt As Integer
    Public Shared sServerDate As Integer


End Class
