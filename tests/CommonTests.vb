Imports System.Security.Cryptography
Imports System.Text
Imports Xunit
Imports garvavan.com

'common: 命令列, 文字, 密碼, 加解密, 格式, 數值, 路徑 (C1-C11)
Public Class CommonTests
    ''' <summary>
    ''' Runs Setup.Start before every test, because xUnit builds a new instance for each Fact.
    ''' </summary>
    Public Sub New()
        Setup.Start()
    End Sub

    ''' <summary>
    ''' Builds the yyymmdd integer used for dates here: year minus 1911, times 10000, plus month
    ''' times 100 plus day; 1130307 in C7 has this layout (113, 03, 07).
    ''' </summary>
    Private Shared Function Roc(d As Date) As Integer
        Return (d.Year - 1911) * 10000 + d.Month * 100 + d.Day
    End Function

    <Fact>
    Public Sub C1_CommandLine()
        Assert.Equal("tester", common.sUserid)
        Assert.Equal("tester", common.sorgUserid)
        Assert.Equal(Setup.WorkDir & "\", common.sWorkPath)
        Assert.Equal(2, common.sshowMsg)
        Assert.Equal(3, common.getCmdAssignInt("dbmode"))
        ' getDecodeCmdExist returns -1 for a key on the decoded command line and 0 for a missing
        ' one; getCmdAssign gives an empty string for a missing key.
        Assert.Equal(-1, common.getDecodeCmdExist("uid"))
        Assert.Equal(0, common.getDecodeCmdExist("nokey"))
        Assert.Equal("", common.getCmdAssign("nokey"))
        ' The sample covers every quoting style (single quotes, nested braces, brackets, bars)
        ' that keeps spaces in a value; keys match without case, so N is found as n, and of k=1
        ' k=2 the last wins.
        Dim cmd As String = " a='x y' b={p{q}r} c=[s t] d=|u v| N=12 k=1 k=2 q='a b;c'"
        Assert.Equal("x y", common.getCmdItem("a", cmd))
        Assert.Equal("p{q}r", common.getCmdItem("b", cmd))
        Assert.Equal("s t", common.getDecodeCmdItem("c", cmd))
        Assert.Equal("u v", common.getCmdItem("d", cmd))
        Assert.Equal(12, common.getCmdItemInt("n", cmd))
        ' A dotted key is looked up by its part after the dot, so x.n finds N=12.
        Assert.Equal("12", common.getCmdItem("x.n", cmd))
        Assert.Equal("2", common.getCmdItem("k", cmd))
        ' getCmdXssItem strips the space and semicolon from 'a b;c', the same cleanup getXssItem
        ' does in C3.
        Assert.Equal("abc", common.getCmdXssItem("q", cmd))
        Assert.Equal("", common.getCmdItem("zz", cmd))
        ' The second call, with an empty value and a key differing only in case, leaves the first
        ' value in sUserOrg.
        common.sysDecodeAssign("uorg", "A01")
        common.sysDecodeAssign("UORG", "")
        Assert.Equal("A01", common.sUserOrg)
        '命令列最後一項 (sCommandPlus 結尾沒有空白) 也要指定
        Dim keep As String = common.sCommand
        Try
            ' sCommandMark is set to 0 before each getDecodeCmd call so that call parses the
            ' command line again and picks up sCommandPlus.
            common.sCommandMark = 0
            common.sCommandPlus = " uid=plususer"
            common.getDecodeCmd()
            Assert.Equal("plususer", common.sUserid)
            '剪貼簿: 五位長度 + 內容, 其餘留在剪貼簿
            System.Windows.Forms.Clipboard.SetText("00010 uid=clipuREST")
            common.sCommandMark = 0 : common.sCommandPlus = " CLP=1"
            common.getDecodeCmd()
            Assert.Equal("clipu", common.sUserid)
            Assert.Equal("REST", System.Windows.Forms.Clipboard.GetText())
        Finally
            ' Restores the globals this test changed; sCommand is also read by WithBcp in
            ' BulkTests, and C1 expects sUserid to be tester.
            common.sCommandPlus = "" : common.sCommand = keep : common.sUserid = "tester"
        End Try
    End Sub

    <Fact>
    Public Sub C2_CommandMacrosAndHiding()
        Dim today As Date = Date.Today
        Dim prev As Date = today.AddMonths(-1)
        Dim y13 As Date = today.AddMonths(-13)
        ' %dt1% is expected to be yesterday; on the first of a month the test expects day 31 of
        ' the previous month whatever its length, the previous yyymm times 100 plus 31.
        Dim dt1 As Integer = If(today.Day > 1, Roc(today.AddDays(-1)), (Roc(prev) \ 100) * 100 + 31)
        ' Macros inside %...% or $...$ become values relative to today: ym1 last month as yyymm,
        ' mm1 its month number, y13 the year 13 months back minus 1911, yy1 last year minus 1911,
        ' dt today and dt1 yesterday; %91%x%93% is expected as [x].
        Dim rtn As String = common.getChangeCommand(" a=%ym1% b=$mm1$ c=%y13% d=%yy1% e=%dt% f=%dt1% g=%91%x%93%")
        Assert.Equal(" a=" & (Roc(prev) \ 100) & " b=" & prev.Month & " c=" & (y13.Year - 1911) &
                     " d=" & (today.Year - 1912) & " e=" & Roc(today) & " f=" & dt1 & " g=[x]", rtn)
        ' setHideUserid removes the duid, dpwd, pwd and clp entries, while hideParm renames uid,
        ' dbmode and dbcon to id, mode and con and drops DPWD.
        Assert.Equal(" a=1 b=2", common.setHideUserid(" a=1 duid=u1 dpwd=p1 pwd=x clp=1 b=2"))
        Assert.Equal(" id=x mode=3 con='h'", common.hideParm(" uid=x dbmode=3 dbcon='h' DPWD=secret"))
        ' A password inside a connection-string value is removed as well.
        Assert.DoesNotContain("secret", common.hideParm(" dbcon='server=h;uid=sa;pwd=secret;database=d' k=1"))
        ' hideParm2 removes the connection keys, pgmnm and sql entries completely, keeping only
        ' the other keys.
        Assert.Equal(" k=1", common.hideParm2(" uid=x dbmode=3 dbcon='http://h/x' pgmnm='abc' sql='select 1' k=1"))
        ' &amp;lt; is expected to end as <, so escapes are undone beyond a single pass, and $$gt;
        ' is also read as >.
        Assert.Equal("a<b > A", common.getHtmlText("a&amp;lt;b $$gt; &#65;"))
        Assert.Equal("x中y", common.setChangeUnicode("x&#20013;y"))
        ' Both decimal &#...; and hex &h...; code points are converted; text without them comes
        ' back unchanged.
        Assert.Equal("A中文B中文", common.setChangeUnicode("A&#20013;&#25991;B&h4E2D;&h6587;"))
        Assert.Equal("plain", common.setChangeUnicode("plain"))
    End Sub

    <Fact>
    Public Sub C3_InputCleanUp()
        ' getXssItem drops the space, quote and semicolon and removes the whole <script> tag,
        ' keeping underscore and dot.
        Assert.Equal("abcd_1.2", common.getXssItem("a b'c;<script>d_1.2"))
        Assert.Equal("12.5", common.getXssItem("12.5"))
        Dim s As String = "it's--x  "
        ' getDBReplace doubles single quotes, removes the -- marker and trailing spaces, and
        ' changes its argument in place, since s itself is changed after the call; Nothing gives
        ' an empty string.
        Assert.Equal("it''sx", common.getDBReplace(s))
        Assert.Equal("it''sx", s)
        Assert.Equal("", common.getDBReplace(Nothing))
        ' The whole marker is replaced, leaving 21 between x and y; an empty marker returns the
        ' text as is.
        Assert.Equal("x21y", common.getParmReplace("x|20001:21|1y", "|20001:21|1", "20001"))
        Assert.Equal("abc", common.getParmReplace("abc", "", "z"))
        ' CRLF becomes $cr$ and a tab a space, so the text fits on one line.
        Assert.Equal("a$cr$b c", common.getAppendData("a" & vbCrLf & "b" & vbTab & "c"))
    End Sub

    <Fact>
    Public Sub C4_Passwords()
        ' The mode 20 stored form starts with # and equals getQxeEncode mode 20; getCheckQxe
        ' returns -1 for a matching password and 0 otherwise.
        Dim stored As String = common.getPwdEncode(20, "pw")
        Assert.StartsWith("#", stored)
        Assert.Equal(stored, common.getQxeEncode(20, "pw"))
        Assert.Equal(-1, common.getCheckQxe(0, "u", stored, "pw"))
        Assert.Equal(0, common.getCheckQxe(0, "u", stored, "px"))
        ' A gDefPwdMark of 25 must not stop a mode 20 value from checking; it is reset in Finally
        ' because it is a shared global.
        common.gDefPwdMark = 25
        Try
            Assert.Equal(-1, common.getCheckQxe(0, "u", stored, "pw"))
        Finally
            common.gDefPwdMark = 0
        End Try
        ' Values encoded with modes 25 and 10 are also accepted, and getPwdEncode mode 2 turns
        ' either back into the plain password.
        Assert.Equal(-1, common.getCheckQxe(0, "u", common.getQxeEncode(25, "pw"), "pw"))
        Assert.Equal(-1, common.getCheckQxe(0, "u", common.getQxeEncode(10, "pw"), "pw"))
        Assert.Equal("pw", common.getPwdEncode(2, common.getPwdEncode(10, "pw")))
        Assert.Equal("pw", common.getPwdEncode(2, common.getPwdEncode(25, "pw")))
        ' Mode 5 replaces the 2nd, 4th and 6th characters with * and keeps the rest.
        Assert.Equal("a*c*e*gh", common.getQxeEncode(5, "abcdefgh"))
        ' A blank password encodes to an empty string.
        Assert.Equal("", common.getQxeEncode(20, " "))
        ' Mode 30 gives 12 characters with a fixed character class at each position, as the
        ' pattern spells out.
        Assert.Matches("^[A-Z][a-z][A-Z][0-9][a-z][a-z][0-9][A-Z][0-9][a-z][0-9][A-Z]$", common.getQxeEncode(30, "x"))
    End Sub

    <Fact>
    Public Sub C5_EncryptDecryptHash()
        ' An empty key still encrypts and decrypts; decrypting with another key yields an empty
        ' string, and empty input encrypts to empty.
        Dim enc As String = common.getEncrypt("hello 中文", "")
        Assert.NotEqual("hello 中文", enc)
        Assert.Equal("hello 中文", common.getDecrypt(enc, ""))
        Assert.Equal("hello", common.getDecrypt(common.getEncrypt("hello", "k1"), "k1"))
        Assert.Equal("", common.getDecrypt(common.getEncrypt("hello", "k1"), "k2"))
        Assert.Equal("", common.getEncrypt("", ""))
        Assert.Equal("hello", common.getDecryptAes(common.getEncryptAes("hello", "k1"), "k1"))
        ' getDecryptAes returns its input unchanged when it is not Base64.
        Assert.Equal("not base64", common.getDecryptAes("not base64", "k1"))
        ' The expected cipher uses SHA-256 of ka as key and MD5 of kb as IV, so getDecryptUtf8
        ' must derive both the same way from its two arguments.
        Using aes As New AesCryptoServiceProvider
            aes.Key = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("ka"))
            aes.IV = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes("kb"))
            Dim b As Byte() = Encoding.UTF8.GetBytes("utf 中文")
            Dim c As String = Convert.ToBase64String(aes.CreateEncryptor.TransformFinalBlock(b, 0, b.Length))
            Assert.Equal("utf 中文", common.getDecryptUtf8(c, "ka", "kb"))
        End Using
        ' Hashes are taken over UTF-16 bytes and returned as Base64; getEncryptShaPlus drops =, +
        ' and /, getEncryptSha2 hashes the text with 003 appended using SHA-512, and getEncryptSha
        ' with 0 uses SHA-1.
        Dim sha As String = Convert.ToBase64String(SHA256.Create().ComputeHash(Encoding.Unicode.GetBytes("abc")))
        Assert.Equal(sha, common.getEncryptSha("abc"))
        Assert.Equal(sha.Replace("=", "").Replace("+", "").Replace("/", ""), common.getEncryptShaPlus("abc"))
        Assert.Equal(Convert.ToBase64String(SHA512.Create().ComputeHash(Encoding.Unicode.GetBytes("abc003"))), common.getEncryptSha2("abc"))
        Assert.Equal(Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes("abc"))), common.getEncryptSha(0, "abc"))
        ' getDeCode modes 1 and 2 undo each other, and text not made by mode 1 passes through mode
        ' 2 unchanged.
        Assert.Equal("secret", common.getDeCode(2, common.getDeCode(1, "secret")))
        Assert.Equal("plain", common.getDeCode(2, "plain"))
        Assert.Equal(0, common.checkAPId(Setup.WorkFile("ordinary.exe")))
        ' The word text must not appear in the encrypted file, and decrypting with the same empty
        ' key restores the Big5 content.
        comIO.writeFileTextBig5(Setup.WorkFile("plain.txt"), "中文 text")
        common.getEncryptFile(Setup.WorkFile("plain.txt"), Setup.WorkFile("cipher.txt"), "")
        Assert.DoesNotContain("text", comIO.readFileText(Setup.WorkFile("cipher.txt")))
        common.getDecryptFile(Setup.WorkFile("cipher.txt"), Setup.WorkFile("back.txt"), "")
        Assert.Equal("中文 text", comIO.readFileTextBig(Setup.WorkFile("back.txt"), ""))
    End Sub

    <Fact>
    Public Sub C6_WebPayloadEncoding()
        Dim cer As Integer
        ' Payloads start with their mode digit, which lets decodeText read a mode 2 payload while
        ' being called with mode 1.
        Dim e1 As String = common.encodeText(1, "hello 中文")
        Assert.StartsWith("1", e1)
        Assert.Equal("hello 中文", common.decodeText(1, e1, cer))
        Dim e2 As String = common.encodeText(2, "hello 中文")
        Assert.StartsWith("2", e2)
        Assert.Equal("hello 中文", common.decodeText(1, e2, cer))
        ' decodeStream returns the UTF-16 bytes of the text, and mode 0 is plain Base64 of those
        ' bytes without a prefix.
        Assert.Equal(Encoding.Unicode.GetBytes("hi"), common.decodeStream(1, common.encodeText(1, "hi"), cer))
        Assert.Equal(Convert.ToBase64String(Encoding.Unicode.GetBytes("hi")), common.encodeText(0, "hi"))
        Assert.Equal("", common.decodeText(1, "", cer))
        ' Mode 2 decoding also expands the #s$, #f$, #w$ and #e$ markers into select, from, where
        ' and =.
        Assert.Equal("select * from t where a=1", common.decodeText(2, "#s$ * #f$ t #w$ a#e$1", cer))
        ' checkCerVal returns -1 when both values agree and also when the first is 0; 100010001
        ' and 100010002 give 0.
        Dim v As Integer = common.getCerVal("hello")
        Assert.Equal(-1, common.checkCerVal(v, common.getCerVal("hello")))
        Assert.Equal(0, common.checkCerVal(100010001, 100010002))
        Assert.Equal(-1, common.checkCerVal(0, 5))
        ' convertText mode 0 turns the Chinese character into ?.
        Assert.Equal("abc?", New common().convertText(0, "abc中"))
    End Sub

    <Fact>
    Public Sub C7_Format()
        ' setFormat accepts strings and numbers; # places with no digit become spaces, so ##0 on 7
        ' gives two leading spaces.
        Assert.Equal("1,234.50", common.setFormat("1234.5", "#,##0.00"))
        Assert.Equal("1,234", common.setFormat(1234, "#,##0"))
        Assert.Equal("-3.5", common.setFormat(-3.5, "#0.0"))
        ' The s prefix puts the sign as (-) ahead of the padded number instead of a minus.
        Assert.Equal("(-)   1,234", common.setFormat("-1234", "s##,###,##0"))
        Assert.Equal("  7", common.setFormat(CObj(7), "##0"))
        ' With four arguments the third is a suffix, giving 12%; @ patterns leave text as is, and
        ' #00/00/00 puts slashes into a yyymmdd value.
        Assert.Equal("12%", common.setFormat("12", "", "%", "##0"))
        Assert.Equal("abc", common.setFormat("abc", "@@@@@@"))
        Assert.Equal("113/03/07", common.setFormat("1130307", "#00/00/00"))
        Assert.Equal("2024/02/29", common.getDateFormat(20240200))
        ' #NC1 spells the number in Chinese, and an empty pattern returns the input.
        Assert.Equal("一百二十三", common.setFormat("123", "#NC1"))
        Assert.Equal("x", common.setFormat("x", ""))
        ' setFormatTrim drops the padding spaces that ##### would add.
        Assert.Equal("12", common.setFormatTrim("12", "#####"))
        ' The time 930 is read as hhmm and shown as 09:30; a 0 date or time gives an empty string
        ' in each of these formatters.
        Assert.Equal("113/03/07 09:30", common.setDateTimeFormat("1130307", "930"))
        Assert.Equal("", common.setDateTimeFormat("0", "930"))
        Assert.Equal("", common.setDateFormat("0"))
        Assert.Equal("   113年03月07日", common.setDateFormatC("1130307"))
        Assert.Equal("14:30:15", common.setTimeFormat("143015"))
        Assert.Equal("", common.setTimeFormat("0"))
        Assert.Equal(10, common.getFormatLen("#,##0.00;(#,##0.00)"))
        ' getPointLen counts the digits after the point in the first section, 3 for #,##0.000 and
        ' 0 with no point.
        Assert.Equal(3, common.getPointLen("#,##0.000;x"))
        Assert.Equal(0, common.getPointLen("#0"))
        Assert.Equal("{21AB4xyz ", common.setStrFormat("ab", "xyz"))
        Assert.Equal("ababab", common.getIdent(3, "ab"))
        Assert.Equal("", common.getIdent(0, "ab"))
        ' One half-width space and two full-width spaces sum to 5 if full-width ones count as 2,
        ' as getTextLen counts 中 in C10.
        Assert.Equal(" 　　", common.getSpace(5))
        Assert.Equal("", common.getSpace(0))
    End Sub

    <Fact>
    Public Sub C8_ChineseNumerals()
        ' Mode 1 writes plain numerals and drops the leading one in 十五, mode 5 uses formal
        ' characters with 零 for skipped places, mode 3 makes each digit and dash full-width, and
        ' zero gives two full-width spaces.
        Assert.Equal("一千二百三十四", common.getNumToChi(1, "1234"))
        Assert.Equal("十五", common.getNumToChi(1, "15"))
        Assert.Equal("壹萬零貳百零參", common.getNumToChi(5, "10203"))
        Assert.Equal("１２－３", common.getNumToChi(3, "12-3"))
        Assert.Equal("　　", common.getNumToChi(1, "0"))
        ' getNumTransChi mode 2 writes 0 as a full-width digit.
        Assert.Equal("一０五", common.getNumTransChi(2, 105))
        ' getChiToNum reads both digit-by-digit (一二三) and place-value (十五) forms.
        Assert.Equal(123, common.getChiToNum(0, "一二三"))
        Assert.Equal(15, common.getChiToNum(0, "十五"))
        Assert.Equal("cba", common.getReverseString("abc"))
    End Sub

    <Fact>
    Public Sub C9_NumbersFromLooseText()
        ' getValue drops thousands separators, returns 0 for empty or Nothing, and turns a
        ' slash-separated date into yyymmdd with the year minus 1911.
        Assert.Equal("1234.5", common.getValue("1,234.5"))
        Assert.Equal("0", common.getValue(""))
        Assert.Equal("0", common.getValue(Nothing))
        ' Mode 0 keeps the first number of a range; mode 3 reads parentheses as a minus sign and
        ' drops commas and non-digit characters.
        Assert.Equal("10", common.getValuePlus(0, "10-20"))
        Assert.Equal("-12333", common.getValuePlus(3, "(12,333五)"))
        Assert.Equal("1130307", common.getValue("2024/03/07"))
        Dim pm As String = "", lm As String = ""
        ' getValuePlus2 also hands back the text before and after the number through its ByRef
        ' arguments.
        Assert.Equal("123", common.getValuePlus2("A123B", pm, lm))
        Assert.Equal("A", pm)
        Assert.Equal("B", lm)
        ' getDouble reads a leading number and ignores what follows, but a leading letter gives 0.
        Assert.Equal(-5.0, common.getDouble("-5kg"))
        Assert.Equal(0.0, common.getDouble("ab12"))
        Assert.Equal(3000000000L, common.getLong("3000000000"))
        ' getLong keeps 3000000000, while getInt is expected to give 852516352, which is
        ' 3000000000 - 2147483648.
        Assert.Equal(852516352, common.getInt("3000000000"))
        ' getIsNumeric accepts a leading sign but not an operator inside; isNumeric2 allows an
        ' inner space but not letters.
        Assert.Equal(-1, common.getIsNumeric("+1.5"))
        Assert.Equal(0, common.getIsNumeric("1+2"))
        Assert.Equal(-1, common.isNumeric2("1 234"))
        Assert.Equal(0, common.isNumeric2("12a"))
    End Sub

    <Fact>
    Public Sub C10_TextUtilities()
        ' getReplace returns empty for Nothing; getReplace2 changes its ByRef argument.
        Assert.Equal("a+b+c", common.getReplace("a-b-c", "-", "+"))
        Assert.Equal("", common.getReplace(Nothing, "a", "b"))
        Dim s As String = "a-b"
        common.getReplace2(s, "-", "=")
        Assert.Equal("a=b", s)
        ' getText, getText2 and getCodeText return the code before the dash and getTextName the
        ' part after it; getText3 keeps a two-part range such as A1-B2 and collapses 12-12 to 12.
        Assert.Equal("A01", common.getText("A01-Name'x"))
        Assert.Equal("A01", common.getText2("A01-x"))
        Assert.Equal("A1-B2", common.getText3("A1-B2-X"))
        Assert.Equal("100-200", common.getText3("100-200"))
        Assert.Equal("12", common.getText3("12-12"))
        Assert.Equal("Name", common.getTextName("A01-Name"))
        Assert.Equal("A01", common.getCodeText("A01-Name"))
        ' The Chinese character counts as 2, so ab中 has length 4; isChinese gives 1 with Chinese,
        ' 2 for letters and 3 for a number.
        Assert.Equal(4, common.getTextLen("ab中"))
        Assert.Equal(4, common.getlen("ab中"))
        Assert.Equal(1, common.isChinese("ab中"))
        Assert.Equal(2, common.isChinese("abc"))
        Assert.Equal(3, common.isChinese("12.5"))
        Assert.Equal("---", common.getTextString(3, "-"))
        Dim isNum As Integer
        ' After setDefFont, Chinese text gets 標楷體 and letters or digits Times New Roman, digits
        ' also set isNum to -1, and a non-empty second argument is returned instead.
        common.setDefFont()
        Assert.Equal("標楷體", common.setFontNamePlus("中文", "", isNum))
        Assert.Equal("Times New Roman", common.setFontNamePlus("abc", "", isNum))
        Assert.Equal("Times New Roman", common.setFontNamePlus("123", "", isNum))
        Assert.Equal(-1, isNum)
        Assert.Equal("Arial", common.setFontNamePlus("abc", "Arial", isNum))
        Dim parts() As String = Nothing
        ' A comma inside double quotes stays in one field and the quotes are dropped.
        common.getSplit("a,""b,c"",d", ",", parts)
        Assert.Equal({"a", "b,c", "d"}, parts)
        ' Entries that differ only in case are kept once, so b, a, B leave 2 entries, and
        ' gSortList is 1-based with index 0 left as Nothing.
        common.sortTextClear()
        common.sortTextAdd("b")
        common.sortTextAdd("a")
        common.sortTextAdd("B")
        common.sortText()
        Assert.Equal(2, common.gSortCnt)
        Assert.Equal({Nothing, "a", "b"}, common.gSortList)
        ' rightText returns the whole string when it is shorter than the count.
        Assert.Equal("ef", common.rightText("abcdef", 2))
        Assert.Equal("a", common.rightText("a", 2))
        Assert.Equal("p12", common.getPageId(12))
        Assert.Equal("3", common.getPageId(3))
        ' midB counts in bytes with Chinese as 2, so 2 bytes from byte 3 of AB中文 give 中.
        Assert.Equal("中", comIO.midB("AB中文", 3, 2))
        Assert.Equal("", comIO.midB("", 1, 2))
    End Sub

    <Fact>
    Public Sub C11_PathsAndTempNames()
        ' Each of these returns the work folder with a trailing backslash; getDirPath adds a
        ' backslash even after a slash path, and getPath keeps the folder with its trailing slash.
        Dim wrk As String = Setup.WorkDir & "\"
        Assert.Equal(wrk, common.getWorkPath())
        Assert.Equal(wrk, common.getWorkPath(""))
        Assert.Equal(wrk, common.getOutPath())
        Assert.True(IO.Directory.Exists(common.getExePath()))
        Assert.Equal("/tmp/a\", common.getDirPath("/tmp/a"))
        Assert.Equal(wrk, common.getDirPath(""))
        Assert.Equal("/tmp/a/", common.getPath("/tmp/a/b.xls"))
        Assert.Equal("", common.getPath(""))
        ' getDiskFree returns 0 for a drive that does not exist rather than throwing.
        Assert.True(common.getDiskFree("/") > 0)
        Assert.Equal(0L, common.getDiskFree("nodrive:\"))
        ' The argument picks the kind of value: 6 a ~tmp name in the work folder, 2 at least three
        ' digits, 80 six characters from letters and 1-9.
        Assert.StartsWith(wrk & "~tmp", common.getRandom(6))
        Assert.Matches("^[0-9]{3,}$", common.getRandom(2))
        Assert.Matches("^[A-Za-z1-9]{6}$", common.getRandom(80))
        Assert.InRange(common.getRandomInt(), 0, 79999)
        comIO.writeFileText(Setup.WorkFile("kfp1.tmp"), "x")
        comIO.writeFileText(Setup.WorkFile("kfp2.tmp"), "x")
        ' With sDate - 1 the matching files stay; with sDate + 1 both are deleted.
        common.killFileProc("kfp*.tmp", common.sDate - 1)
        Assert.True(IO.File.Exists(Setup.WorkFile("kfp1.tmp")))
        common.killFileProc("kfp*.tmp", common.sDate + 1)
        Assert.False(IO.File.Exists(Setup.WorkFile("kfp1.tmp")))
        Assert.False(IO.File.Exists(Setup.WorkFile("kfp2.tmp")))
    End Sub
End Class
