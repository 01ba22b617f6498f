Option Compare Text
Imports System.Text
Imports System.Security.Cryptography
Partial Public Class common
    '單元執行狀態
    Public Shared sUnitMode As Integer

    '執行外部程式,在 Visual Studio 不起作用，如果只是要跑 URL 建議改用 System.Diagnostics.Process.Start(url);
    Public Shared Function apShell( _
    ByVal lOrgFile As String, _
    ByVal lWait As Boolean) As Integer

        '下列 try 功能不知何種情況會出現記憶體不足，問題先拆錯能出錯，不易得 24/05/16
        Dim lMinMk As Integer, ls, lArgs, lfile As String
        ' lArgs stays empty unless the command line is split below, so the smsg lookup further
        ' down then sees no arguments.
        lArgs = ""
        lfile = lOrgFile
        ls = lfile
        ' An empty command returns 0 before anything is launched, the same result a caught failure
        ' gives.
        If Len(lOrgFile) = 0 Then
            Return 0
        End If
        ' The line is split into program and arguments only when it has a space and the first 8
        ' characters hold no "my ". Option Compare Text makes these InStr tests case-insensitive.
        If InStr(ls, " ") > 0 And InStr(Mid(ls, 1, 8), "my ") = 0 Then
            '排除 ls 中有 "Program Files" 時會轉換成 "Program~1" 造成載入執行錯誤
            If InStr(1, Mid(ls, 1, 30), "Program Files", CompareMethod.Text) = 0 Then
                ' Example: "notepad c:\a.txt" gives ls "notepad" and lArgs "  c:\a.txt", and lfile
                ' becomes the quoted program name followed by the arguments.
                ls = Trim(Mid(lfile, 1, InStr(ls, " ") - 1))
                lArgs = " " & Mid(lfile, InStr(lfile, " "))
                lfile = Chr(34) & ls & Chr(34) & " " & lArgs
            End If
        End If
        Try
            ' Programs whose name holds curl or cmd skip this test. For everything else a URL or a
            ' listed document type is opened through its file association. The .xls, .csv, .rtf
            ' and .zip checks look at the whole original line, so these extensions also match when
            ' they appear only in the arguments.
            If InStr(1, ls, "curl", CompareMethod.Text) = 0 And InStr(1, ls, "cmd", CompareMethod.Text) = 0 _
            Then
                If InStr(1, ls, "http", CompareMethod.Text) > 0 _
                    Or InStr(1, lOrgFile, ".xls") > 0 Or InStr(1, lOrgFile, ".csv") > 0 _
                    Or InStr(1, ls, ".pdf") > 0 Or InStr(1, ls, ".ppt") > 0 Or InStr(1, ls, ".doc") > 0 _
                    Or InStr(1, lOrgFile, ".rtf") > 0 Or InStr(1, ls, ".png") > 0 Or InStr(1, ls, ".od") > 0 _
                    Or InStr(1, ls, ".xml") > 0 Or InStr(1, ls, ".sql") > 0 _
                    Or InStr(1, ls, ".txt") > 0 Or InStr(1, ls, ".log") > 0 _
                    Or InStr(1, lOrgFile, ".zip") > 0 Or InStr(1, ls, ".rar") > 0 Or InStr(1, ls, ".7z") > 0 Then
                    ' This passes the unquoted original line, and lWait has no effect on this
                    ' path.
                    System.Diagnostics.Process.Start(lOrgFile)
                    GoTo exitpoint
                End If
            End If
            lMinMk = 0
            ' A positive smsg value among the arguments asks for a minimized window that takes no
            ' focus.
            If Val(getCmdItem("smsg", lArgs)) > 0 Then
                lMinMk = 1
            End If

            ' Commands for curl, cmd or 7z always run minimized, whatever the arguments say.
            If InStr(1, ls, "curl", CompareMethod.Text) > 0 Or InStr(1, ls, "cmd", CompareMethod.Text) > 0 _
                Or InStr(1, ls, "7z", CompareMethod.Text) > 0 _
            Then
                lMinMk = 1
            End If
            If lMinMk > 0 Then
                ' A timeout of -1 makes Shell wait without limit when lWait is True.
                Shell(lfile, AppWinStyle.MinimizedNoFocus, lWait, -1)
            Else
                Shell(lfile, AppWinStyle.NormalFocus, lWait, -1)
            End If
' Both launch paths meet here and report success as -1.
exitpoint:
            Threading.Thread.Sleep(10) '等待 10 毫秒 24/05/16
            Return -1
        Catch ex As Exception
            ' Any launch failure is reported through sysStdMsg with the program part and the
            ' original line, and the function then returns 0.
            sysStdMsg("E000", "無法執行本程式, 請查明並解決問題後再重新執行本功能 ?" & sRtnMark & "程式:" & ls & sRtnMark & "錯誤原因:" & Err.Description & ":" & lOrgFile)
        End Try
        Return 0
    End Function

    '執行外部程式,在 Visual Studio 不起作用，如果只是要跑 URL 建議改用 System.Diagnostics.Process.Start(url);
    Public Shared Function htmlShell( _
    ByVal lOrgFile As String) As Integer

        Dim ls As String
        ls = lOrgFile

        Try
            ' In mode 3, a relative path is made absolute from the connection string with
            ' "XmlSvr.aspx" removed. For example, a connection ending in ".../app/XmlSvr.aspx"
            ' turns "doc/a.html" into ".../app/doc/a.html".
            If comDB.DBSet(1).mode = 3 Then
                If InStr(1, lOrgFile, "http:", CompareMethod.Text) = 0 _
                        And InStr(1, lOrgFile, "https:", CompareMethod.Text) = 0 Then
                    ls = getReplace(comDB.DBSet(1).connect, "XmlSvr.aspx", "") & ls
                End If
            End If
            ' Opened by association; success returns -1 and a failure returns 0 after a message.
            System.Diagnostics.Process.Start(ls)
            Return -1
        Catch ex As Exception
            sysStdMsg("E000", "無法執行本程式, 請查明並解決問題後再重新執行本功能 ?" & sRtnMark & "程式:" & lOrgFile & sRtnMark & "錯誤原因:" & Err.Description)
        End Try
        Return 0

    End Function

    Public Shared Function getCheckQxe( _
        ByVal lKind As Integer, _
        ByVal lUid As String, _
        ByVal lOrgQxe As String, _
        ByVal lQxe As String) As Integer

        ' The first character of the stored value lOrgQxe selects the scheme used to compare the
        ' typed value lQxe. The Boolean results convert to the Integer return type as -1 and 0.
        Dim ls, lUns, lcmp As String
        ls = lQxe

        '測試使用
        If ls = sQxeDef And InStr(1, ls, sQxeDef, CompareMethod.Binary) > 0 Then
            ' The = test is case-insensitive under Option Compare Text, so the binary InStr is
            ' what makes this match case-sensitive.
            Return True
        End If

        ' The input is normalized first: an encoded "%23" becomes "#" again, and Chr(3), CR, LF,
        ' tab and outer spaces are removed.
        lQxe = Trim(Replace(lQxe, "%23", "#"))
        lQxe = Trim(Replace(lQxe, Chr(3), ""))
        lQxe = Trim(Replace(lQxe, vbCr, ""))
        lQxe = Trim(Replace(lQxe, vbLf, ""))
        lQxe = Trim(Replace(lQxe, vbTab, ""))

        ' Stored values starting with "@" can be reversed, so they are decoded once with kind 2
        ' and compared as plain text in the loop.
        If Mid(lOrgQxe & " ", 1, 1) = "@" Then
            lUns = getPwdEncode(2, lOrgQxe)
        End If

        '進行各種可能轉換比對
        lcmp = lQxe
        ' Each pass encodes the current candidate and then rebuilds the candidate from lQxe for
        ' the next pass. Pass 1 tests the input as is. Step i's variant is tested in pass i+1: *
        ' to % (1), + to space (2), both (3), % to * (4), space to + (5), both (6), space to & (7,
        ' 8).
        For i As Integer = 1 To 8

            ' For "@" or an unknown first character, ls is not recomputed, so the check below
            ' compares the caller's raw lQxe with the stored value.
            Select Case Mid(lOrgQxe & " ", 1, 1)
                Case "@"
                    '混淆法不須轉換
                    If lcmp = lUns And InStr(1, lcmp, lUns, CompareMethod.Binary) > 0 Then
                        Return True
                    End If

                    '以下為轉單向的密碼法則
                Case "#"
                    ' The one-way kinds re-encode the candidate with the scheme the prefix names.
                    ' Their output carries that same prefix, so it can be compared with the whole
                    ' stored value.
                    ls = getPwdEncode(20, lcmp)
                Case "$"
                    ls = getPwdEncode(25, lcmp)
                Case "~"
                    ls = getPwdEncode(21, lcmp)
                Case "|"
                    ls = getPwdEncode(26, lcmp)
                Case "*"
                    ls = getPwdEncode(27, lcmp)
            End Select

            ' The same pairing of a case-insensitive = and a binary InStr gives an exact,
            ' case-sensitive match.
            If ls = lOrgQxe And InStr(1, ls, lOrgQxe, CompareMethod.Binary) > 0 Then
                Return True
            End If

            '各種系統解譯取回與資料一緻法則
            lcmp = lQxe
            If i = 1 Or i = 3 Then
                lcmp = getReplace(lcmp, "*", "%")
            End If

            If i = 2 Or i = 3 Then
                lcmp = getReplace(lcmp, "+", " ")
            End If

            If i = 4 Or i = 6 Then
                lcmp = getReplace(lcmp, "%", "*")
            End If

            If i = 5 Or i = 6 Then
                lcmp = getReplace(lcmp, " ", "+")
            End If

            If i = 7 Or i = 8 Then
                lcmp = getReplace(lcmp, " ", "&")
            End If
        Next

        If ls = lOrgQxe And InStr(1, ls, lOrgQxe, CompareMethod.Binary) > 0 Then
            Return True
        End If

        '最後跟登入密碼比對
        lUns = getPwdEncode(30, lUid)
        If ls = lUns And InStr(1, ls, lUns, CompareMethod.Binary) > 0 Then
            Return True
        End If

        ' Reached when no scheme or variant matched.
        Return False

    End Function

    '以傳出的密碼加密後存入資料庫
    Public Shared Function getPwdEncode(ByVal lKind As Integer, ByVal lOrgQxe As String) As String
        ' Only forwards to getQxeEncode.
        Return getQxeEncode(lKind, lOrgQxe)
    End Function

    '以傳出的密碼加密後存入資料庫
    Public Shared Function getQxeEncode(ByVal lKind As Integer, ByVal lOrgQxe As String) As String
        ' The kind selects the operation. Kinds 10, 20, 21, 25, 26 and 27 encode and prefix the
        ' result with "@", "#", "~", "$", "|" or "*", the markers getCheckQxe and kind 2 read
        ' back. Kind 2 reverses "@", "$" and "~" values, and any kind not listed returns the input
        ' unchanged.
        Dim ls, lrec, lCenter As String
        Dim i As Integer, lx, ly, lz As Long

        lrec = ""
        lCenter = lOrgQxe
        ls = lCenter

        ' When sUnitMode is 22, kind 26 (SHA-256) is promoted to kind 27 (SHA-512).
        If lKind = 26 Then
            Select Case sUnitMode
                Case 22
                    lKind = 27
            End Select
        End If

        ' -1 means FPWD has not been read yet, so the setting is loaded once and kept.
        If gDefPwdMark < 0 Then
            gDefPwdMark = getCmdAssignInt("FPWD")
        End If

        Select Case lKind
            Case 1, 10, 20, 21, 25, 26, 27
                ' Blank input yields "" for every encoding kind, so blanks never get a prefix.
                If Len(Trim(lOrgQxe)) = 0 Then
                    Return ""
                End If
                '指定的加密法優先, kind 1 才用預設加密法 gDefPwdMark
                If lKind = 1 Then lKind = gDefPwdMark
                ' Kind 1 has already been replaced by gDefPwdMark. If that value is none of the
                ' branch kinds, ls stays the input.
                If lKind = 10 Then
                    'do shift key encrypt
                    lx = Rnd() * 99 Mod 6 + 1
                    lrec = "@" & Format(lx, 0)
                    For i = 1 To Len(lCenter)
                        ' Each code is shifted by lx-10 and written in hex, and the next shift is
                        ' that result Mod 10. For example, with lx=3, "A" (65) gives 58 ("3A") and
                        ' lx=8. Then "B" (66) gives 64 ("40"). Codes outside 0–255 are written as
                        ' "@" plus the raw character.
                        ly = Asc(Mid(lCenter, i, 1)) + (lx - 10)
                        Select Case ly
                            Case 0 To 255
                                lrec = lrec & Hex(ly)
                                lx = ly Mod 10
                            Case Else
                                lrec = lrec & "@" & Mid(lCenter, i, 1)
                        End Select
                    Next
                    ls = lrec
                ElseIf lKind = 21 Then
                    ' The marker is added only to a non-empty result.
                    ls = getEncryptAes(lCenter, "")
                    If Len(ls) > 0 Then
                        ls = "~" & ls
                    End If
                ElseIf lKind = 25 Then
                    ' This uses Rijndael with the shared keys from setEncryptInit; an empty result
                    ' means failure and gets no marker.
                    ls = getEncrypt(lCenter, "")
                    If Len(ls) > 0 Then
                        ls = "$" & ls
                    End If
                ElseIf lKind = 26 Then
                    ' The "|" marker goes in front of a Base64 SHA-256 digest.
                    ls = getEncryptSha(lCenter)
                    If Len(ls) > 0 Then
                        ls = "|" & ls
                    End If
                ElseIf lKind = 27 Then
                    ' The "*" marker goes in front of a Base64 SHA-512 digest of the value plus
                    ' its length.
                    ls = getEncryptSha2(lCenter)
                    If Len(ls) > 0 Then
                        ls = "*" & ls
                    End If
                ElseIf lKind = 20 Then
                    Dim lChar As String
                    lChar = "calrimexCALRIMEX8168firstOnepeople521012sucessfuAbccdeGHIJKLMNopQrRStUV"
                    lrec = "#"
                    '當密碼小於5時，要補足一定的字串，否則容易被逆向破解 XR-CT00016-20171214
                    If Len(lCenter) < 5 And Len(lCenter) > 0 Then
                        lCenter = lCenter & Mid(lChar, Len(lCenter), 3) & lCenter
                    End If
                    ' Builds a running total that mixes each input character, weighted 2 to 4 by
                    ' position, with a filler character weighted by its distance from the end.
                    For i = 1 To Len(lCenter)
                        lx = lx + Asc(Mid(lCenter, i, 1)) * (i Mod 3 + 2)
                        ''繼續加上更多混淆字元
                        lx = lx + Asc(Mid(lChar, i, 1)) * (Len(lCenter) - i + 3)
                    Next
                    ' The divisor ly ranges from 3 to 12 and shrinks lx on each output step.
                    ly = lx Mod 10 + 3
                    For i = 1 To Len(lCenter)
                        ' Each output character comes from lx Mod 60: 0–9 map to digits, 10–35 to
                        ' "A"–"Z" and 36–59 to "a"–"x". For example, 12 gives "C" and 40 gives
                        ' "e". The output has one character per padded input character, after "#".
                        lz = lx Mod 60
                        ' The / division returns a Double, which is rounded back into the Long.
                        lx = lx / ly
                        lx = lx + (Asc(Mid(lCenter, i, 1)) * ((Len(lCenter) - i) * 30) + Asc(Mid(lChar, i, 1)))
                        Select Case lz
                            Case 0 To 9
                                lrec = lrec & Chr(lz + 48)
                            Case 10 To 35
                                lrec = lrec & Chr(lz + 55)
                            Case Else
                                lrec = lrec & Chr(lz + 61)
                        End Select
                    Next
                    ls = lrec
                End If

            Case 30
                'Do Encrypt V1.0
                lrec = ""
                ' Builds a 12-character random string without using the input: uppercase at
                ' positions 1, 3, 8 and 12, lowercase at 2, 5, 6 and 10, and digits elsewhere.
                For i = 1 To 12
                    Select Case i
                        Case 1, 3, 8, 12
                            lrec = lrec & Chr(Int(getCryptoRnd() * 26) + 65)
                        Case 2, 5, 6, 10
                            lrec = lrec & Chr(Int(getCryptoRnd() * 26) + 97)
                        Case Else
                            lrec = lrec & Chr(Int(getCryptoRnd() * 10) + 48)
                    End Select
                Next
                ls = lrec
            Case 2
                'do shift key encrypt
                Select Case Mid(lCenter, 1, 1)
                    Case "@"
                        lx = Val(Mid(lCenter, 2, 1))
                        For i = 3 To Len(lCenter) Step 2
                            If Mid(lCenter, i, 1) = "@" Then
                                lrec = lrec & Mid(lCenter, i + 1, 1)
                            Else
                                ' Reverses kind 10. For example, "@33A40" starts with lx=3. Then
                                ' "3A" (58) gives Chr(58-3+10)="A" and lx=8, and "40" (64) gives
                                ' "B".
                                ly = Val("&h" & Mid(lCenter, i, 2))
                                lrec = lrec & Chr(ly - lx + 10)
                                lx = ly Mod 10
                            End If
                        Next
                    Case "$"
                        lrec = getDecrypt(Mid(lCenter, 2), "")
                    Case "~"
                        lrec = getDecryptAes(Mid(lCenter, 2), "")
                    Case Else
                        lrec = lCenter
                End Select
                ls = lrec
            Case 3
                ' SHA-256 without a marker.
                ls = getEncryptSha(lCenter)
            Case 5
                '資料顯示時所做的密碼顯示,基本法
                Dim sb As New StringBuilder()
                For i = 1 To Len(lCenter)
                    Select Case i
                        Case 2, 4, 6
                            sb.Append("*")
                        Case Else
                            sb.Append(Mid(lCenter, i, 1))
                    End Select
                Next
                Return sb.ToString
            ' Kinds 4, 22 and 23 have no body and reach Return ls with the input unchanged. Kinds
            ' 24, 28 and 29 return the input directly.
            Case 4
            Case 22
            Case 23
            Case 24
                Return lOrgQxe
            Case 28
                Return lOrgQxe
            Case 29
                Return lOrgQxe
        End Select

        Return ls

    End Function

    '產生 0 以上小於 1 的亂數
    Private Shared Function getCryptoRnd() As Single
        ' The top 24 bits of 4 random bytes, from 0 to 16777215, are divided by 2^24. A Single
        ' holds them exactly, so the result is in [0,1) and never rounds up to 1.
        Dim lbt(3) As Byte
        Using lrng As RandomNumberGenerator = RandomNumberGenerator.Create()
            lrng.GetBytes(lbt)
        End Using
        Return CSng((BitConverter.ToUInt32(lbt, 0) >> 8) / 16777216.0)
    End Function

    '密碼加密初始化
    Public Shared Sub setEncryptInit()
        ' Runs once, because the mark is set even when hashing throws. In that case the keys stay
        ' Nothing and the Rijndael callers fail into their own Catch.
        If gDefAESMark = 0 Then
            Try
                Dim Lmd5 As New MD5CryptoServiceProvider
                ' Each key is the 16-byte MD5 of the UTF-16 text that kind 2 decodes from its
                ' constant. getEncrypt and getDecrypt use the first as the key and the second as
                ' the IV.
                gDefAESKey1 = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(getQxeEncode(2, "@23F686E574030332735436A486C73332C68492D6B355D322A31615449296D7370306E6E372E31323F5F344B462D747666305F344269476B546F2B2E6A3D2A4161645E446C4C3D6442706D61743F5D5E2D4460733E5C5D457370615F723D5B5C2B425E713C5A5B5D6064406063676B6E27532B716F2D2B40696F5861")))
                gDefAESKey2 = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(getQxeEncode(2, "@25F6A50375E303327352F47645D616F68463F5B6E414462515C2D694A6A6A4B6B503768466A71313830332A433471733E3976785E444067457370306263767779382F632F446D52434658756366604664373C295D296442706D36302F2F75736F6C36332B3C5A6F713A31652746656B5E5D")))
            Catch ex As Exception
            End Try
            gDefAESMark = 1
        End If
    End Sub

    '取出密碼加密
    Public Shared Function getEncryptSha(ByVal lVal As String) As String
        ' Hashes the UTF-16 bytes, so the Base64 result is always 44 characters.
        Dim Lsha As New SHA256CryptoServiceProvider
        Return Convert.ToBase64String(Lsha.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lVal)))
    End Function
    Public Shared Function getEncryptShaPlus(ByRef lVal As String) As String
        Dim ls As String
        ls = getEncryptSha(lVal)
        ' Strips "=", "+", "-", "\" and "/" from the Base64 text, so the length varies and the
        ' result can no longer be decoded.
        ls = getReplace(ls, "=", "")
        ls = getReplace(ls, "+", "")
        ls = getReplace(ls, "-", "")
        ls = getReplace(ls, "\", "")
        ls = getReplace(ls, "/", "")
        Return ls
    End Function
    '取出密碼加密
    Public Shared Function getEncryptSha(ByVal lKind As Integer, ByVal lVal As String) As String
        ' Kind 0 uses SHA-1; every other kind falls back to SHA-256.
        Select Case lKind
            Case 0
                Dim Lsha As New SHA1CryptoServiceProvider
                Return Convert.ToBase64String(Lsha.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lVal)))
        End Select
        Return getEncryptSha(lVal)
    End Function
    '密碼二次加密處理
    Public Shared Function getEncryptSha2(ByVal lVal As String) As String
        Dim ls As String
        Dim Lsha As New SHA512CryptoServiceProvider
        ' Example: "abc" is hashed as "abc003". Lengths of 1000 or more give four digits.
        ls = lVal & Format(Len(lVal), "000")
        Return Convert.ToBase64String(Lsha.ComputeHash(System.Text.Encoding.Unicode.GetBytes(ls)))
    End Function

    '加解密程式,出現 Base64 轉換錯誤時, 表示輸入的加密資料 lDecrypt 並非為 getEncrypt 的 repl
    Public Shared Function getEncrypt(ByVal lEncrypt As String, ByVal lKey As String) As String
        ' Empty input returns "" without building a cipher.
        If Len(lEncrypt) = 0 Then
            Return ""
        End If

        Try
            ' Rijndael with its default settings and 16-byte keys. A caller key replaces the
            ' shared pair with MD5(lKey) and MD5(lKey & "A" & lKey), the same pair the
            ' two-argument getDecrypt builds.
            Dim Lenc As New RijndaelManaged
            setEncryptInit()

            Dim Lbin() As Byte = System.Text.Encoding.Unicode.GetBytes(lEncrypt)
            Dim Ltransform As System.Security.Cryptography.ICryptoTransform = Lenc.CreateEncryptor(gDefAESKey1, gDefAESKey2)
            If Len(lKey) > 0 Then
                Dim Lmd5 As New MD5CryptoServiceProvider
                Dim Lkey1() As Byte = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKey))
                Dim Lkey2() As Byte = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKey & "A" & lKey))
                Ltransform = Lenc.CreateEncryptor(Lkey1, Lkey2)
            End If
            ' Any failure falls through to return "".
            Return Convert.ToBase64String(Ltransform.TransformFinalBlock(Lbin, 0, Lbin.Length))
        Catch ex As Exception
        End Try
        Return ""

    End Function

    '20170928 aes 新加密法成功
    Public Shared Function getEncryptAes(ByVal lEncrypt As String, ByVal lKey As String) As String

        '20170928 aes 新加密法成功
        Try
            Dim Laes1 As Aes = Aes.Create
            Dim Lsha2 As New SHA256CryptoServiceProvider
            ' An empty key falls back to sDesDefKey, and getDecryptAes makes the same choice.
            If Len(lKey) = 0 Then
                lKey = sDesDefKey
            End If
            ' The 32-byte key holds hash bytes 0–14 at 0–14, then hash bytes 0–15 at 15–30, and
            ' byte 31 stays 0. getDecryptAes builds it the same way, and both must stay identical
            ' for stored values to decrypt.
            Dim lKey1(31) As Byte
            Dim lhash() As Byte = Lsha2.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKey))
            Array.Copy(lhash, 0, lKey1, 0, 16)
            Array.Copy(lhash, 0, lKey1, 15, 16)

            Laes1.Key = lKey1
            ' ECB uses no IV, so equal inputs under equal keys give equal output.
            Laes1.Mode = CipherMode.ECB
            Laes1.Padding = PaddingMode.PKCS7

            Dim Ltransform As System.Security.Cryptography.ICryptoTransform = Laes1.CreateEncryptor
            Dim Lbin() As Byte = System.Text.Encoding.Unicode.GetBytes(lEncrypt)
            Return Convert.ToBase64String(Ltransform.TransformFinalBlock(Lbin, 0, Lbin.Length))
        Catch ex As Exception
        End Try
        ' On failure the input comes back unchanged, so kind 21 still puts "~" in front of it.
        Return lEncrypt

    End Function

    '20170928 aes 新加密法成功
    Public Shared Function getDecryptAes(ByVal lEncrypt As String, ByVal lKey As String) As String

        '20170928 aes 新加密法成功
        Try
            Dim Laes1 As Aes = Aes.Create
            Dim Lsha2 As New SHA256CryptoServiceProvider
            If Len(lKey) = 0 Then
                lKey = sDesDefKey
            End If
            Dim lKey1(31) As Byte
            Dim lhash() As Byte = Lsha2.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKey))
            Array.Copy(lhash, 0, lKey1, 0, 16)
            Array.Copy(lhash, 0, lKey1, 15, 16)

            Laes1.Key = lKey1
            Laes1.Mode = CipherMode.ECB
            Laes1.Padding = PaddingMode.PKCS7

            Dim Ltransform As System.Security.Cryptography.ICryptoTransform = Laes1.CreateDecryptor
            ' Input that is not Base64 throws here. The failure is logged only when DBSet(1)
            ' exists, and the input is returned unchanged.
            Dim Lbin() As Byte = Convert.FromBase64String(lEncrypt)
            Return System.Text.Encoding.Unicode.GetString(Ltransform.TransformFinalBlock(Lbin, 0, Lbin.Length))
        Catch ex As Exception
            If Not IsNothing(comDB.DBSet(1)) Then
                writeLog("getDecryptAes:" & ex.ToString)
            End If
        End Try
        Return lEncrypt

    End Function

    '密碼加密 Base64 字串
    Public Shared Function getDecrypt(ByVal lDecrypt As String, ByVal lKey As String) As String
        ' The second key is derived as lKey & "A" & lKey, matching getEncrypt. An empty lKey uses
        ' the shared keys.
        Return getDecrypt(lDecrypt, lKey, lKey & "A" & lKey)
    End Function
    '密碼加密 Base64 字串
    Public Shared Function getDecrypt(ByVal lDecrypt As String, ByVal lKeyA As String, ByVal lKeyB As String) As String
        Try
            Dim Lenc As New RijndaelManaged
            setEncryptInit()
            ' Bad Base64, wrong keys or bad padding all end in "".
            Dim Lbin() As Byte = Convert.FromBase64String(lDecrypt)
            Dim Ltransform As System.Security.Cryptography.ICryptoTransform = Lenc.CreateDecryptor(gDefAESKey1, gDefAESKey2)
            If Len(lKeyA) > 0 Then
                Dim Lmd5 As New MD5CryptoServiceProvider
                Dim Lkey1() As Byte = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKeyA))
                Dim Lkey2() As Byte = Lmd5.ComputeHash(System.Text.Encoding.Unicode.GetBytes(lKeyB))
                Ltransform = Lenc.CreateDecryptor(Lkey1, Lkey2)
            End If
            Dim lbt() As Byte = Ltransform.TransformFinalBlock(Lbin, 0, Lbin.Length)
            Return System.Text.Encoding.Unicode.GetString(lbt)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    '使用過渡期金鑰
    Public Shared gDefAESKey1 As Byte()
    ''' <summary>
    ''' This IV pairs with gDefAESKey1, and both stay Nothing until setEncryptInit runs.
    ''' </summary>
    Public Shared gDefAESKey2 As Byte()
    ''' <summary>
    ''' getCheckQxe accepts an exact match of this value whatever the stored password is.
    ''' </summary>
    Public Shared sQxeDef As String
    ''' <summary>
    ''' Line break used inside error messages.
    ''' </summary>
    Public Shared sRtnMark As String = vbCrLf
    ''' <summary>
    ''' Default AES key text used when the caller passes no key.
    ''' </summary>
    Public Shared sDesDefKey As String

    ''' <summary>
    ''' -1 marks the FPWD setting as not yet loaded.
    ''' </summary>
    Public Shared gDefPwdMark As Integer = -1
    ''' <summary>
    ''' 0 until setEncryptInit has run once.
    ''' </summary>
    Public Shared gDefAESMark As Integer

End Class
