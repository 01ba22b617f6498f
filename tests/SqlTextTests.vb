Imports Xunit
Imports garvavan.com

'comDB 不需資料庫的工作: 日期, 錯誤訊息, SQL 條件與改寫, JSON (D10-D15), 郵件位址 (M5)
Public Class SqlTextTests
    ''' <summary>
    ''' Start gives comDB the database connection set up by sysInit, shared with ProgramTests.
    ''' </summary>
    Public Sub New()
        Setup.Start()
    End Sub

    <Fact>
    Public Sub D10_DateToInt()
        ' Kinds 0 and 3 convert in opposite directions between 20240307 and 1130307; kind 2 keeps
        ' the time 153000, kind 4 keeps a 13-digit value, kind 1 takes the first seven digits, and
        ' non-digits give 0.
        Assert.Equal(1130307L, comDB.getDateToInt(0, "20240307"))
        Assert.Equal(20240307L, comDB.getDateToInt(3, "1130307"))
        Assert.Equal(153000L, comDB.getDateToInt(2, "2024/03/07 15:30:00"))
        Assert.Equal(1130307153000L, comDB.getDateToInt(4, "1130307153000"))
        Assert.Equal(1130307L, comDB.getDateToInt(1, "11303071230"))
        Assert.Equal(0L, comDB.getDateToInt(0, "abc"))
    End Sub

    <Fact>
    Public Sub D11_ErrorTextSlots()
        Try
            ' setDBMsg drops the text up to ": " and returns the rest; slot idx stays empty until
            ' the next setDBMsg, while slot 0 keeps the first message.
            Assert.Equal("Invalid column name 'x'.", comDB.setDBMsg("SqlException: Invalid column name 'x'."))
            Assert.Equal("Invalid column name 'x'.", comDB.getDBMsg())
            Dim idx As Integer = comDB.getDBMsgIdx()
            Assert.Equal(idx, comDB.DBErrIdx)
            Assert.Equal("", comDB.getDBMsg(idx))
            comDB.setDBMsg("e: slot text")
            Assert.Equal("slot text", comDB.getDBMsg(idx))
            Assert.Equal("Invalid column name 'x'.", comDB.getDBMsg(0))
            ' With an explicit index of 400 or 301 the text comes back unchanged, prefix included.
            Assert.Equal("e: far", comDB.setDBMsg(400, "e: far"))
            Assert.Equal("e: edge", comDB.setDBMsg(301, "e: edge"))
            ' Two advances from 298 end at 1, so the index wraps rather than passing the top
            ' slots.
            comDB.DBErrIdx = 298
            comDB.setDBMsgIdx()
            comDB.setDBMsgIdx()
            Assert.Equal(1, comDB.DBErrIdx)
            comDB.showDBMessage("shown in the log")
        Finally
            ' Resetting index and text keeps this test's messages out of later tests.
            comDB.DBErrIdx = 0
            comDB.setDBMsg("")
        End Try
    End Sub

    <Fact>
    Public Sub D13_SqlConditionsFromFilterText()
        ' In filter text "a-b" becomes between, "!" negates, "(list)" becomes in, commas are or,
        ' and "&" intersects lists: "1,2,3&2,3,4" keeps 2 and 3. Kind 2 quotes as N'..' and
        ' doubles quotes; empty text gives "".
        Assert.Equal("  and ((amt between 1 and 10) and not (amt=5)) ", comDB.getDefSqlParse(0, " and", "amt", "1-10,!5"))
        Assert.Equal("  and (amt in (1,2,3)) ", comDB.getDefSqlParse(1, " and", "amt", "(1,2,3)"))
        Assert.Equal("  and (amt=2 or amt=3) ", comDB.getDefSqlParse(0, " and", "amt", "1,2,3&2,3,4"))
        Assert.Equal("  and (code=N'A' or code=N'B''C') ", comDB.getDefSqlParseItem(2, " and", "code", "A,B'C"))
        Assert.Equal("", comDB.getDefSqlParse(2, " and", "code", ""))
        ' Upper and lower bounds go between the prefix and suffix; an empty upper bound repeats
        ' the lower (5 And 5) and a blank lower bound gives "".
        Assert.Equal(" and code between N'A' and N'C' ", comDB.getSqlRange(2, " and code", "A", "C", ""))
        Assert.Equal(" and (name between N'A' and N'C') ", comDB.getSqlRange(2, "and (name", "A", "C", ")"))
        Assert.Equal(" and amt between 5 And 5 ", comDB.getSqlRange(0, " and amt", "5", "", ""))
        Assert.Equal("", comDB.getSqlRange(0, " and amt", " ", "", ""))
        ' An open range "100-" gives amt=100.
        Assert.Equal("  and (amt=100) ", comDB.getSqlSpcRange(0, " and", "amt", "100-", "", ""))
        Assert.Equal("", comDB.getSqlSpcRange(0, " and", "amt", " ", "", ""))
        '非數字: 由代碼表找出 id
        comDB.executeSql("create table d13spc (id int, nm nvarchar(10))")
        comDB.executeSql("insert into d13spc values (11,N'ab1'),(12,N'ab2'),(13,N'cd')")
        ' Text that is not a number is searched in the nm column of the given query, so ab1 and
        ' ab2 give ids 11 and 12 while cd is left out.
        Assert.Equal("and id in (11,12) ", comDB.getSqlSpcRange(0, "and", "id", "ab", "select id from d13spc", "nm"))
        Assert.Equal("  and ( not ( id in (11,12) )) ", comDB.getDefSqlParse(0, " and", "id", "!(11,12)"))
        ' Kinds 1 and 11 fill the last two digits with 00 and 99 (123456 gives 123400 to 123499);
        ' kind 21 gives equality, or >=0 for 0.
        Assert.Equal(" between 1200 And 1299 ", comDB.getDefSqlRange(1, "1200", 4))
        Assert.Equal(" between 123400 And 123499 ", comDB.getDefSqlRange(11, "123456", 2))
        Assert.Equal(" =1234", comDB.getDefSqlRange(21, "1234", 4))
        Assert.Equal(" >=0 ", comDB.getDefSqlRange(21, "0", 4))
        ' Kind 1 matches anywhere and kind 4 as a prefix; the stray quote is removed.
        Assert.Equal("name like N'%ab%'", comDB.getDefWord(1, "name", "ab'"))
        Assert.Equal("name like N'ab%'", comDB.getDefWord(4, "name", "ab"))
        Assert.Equal("", comDB.getDefWord(1, "name", ""))
        ' Commas join words with or, and "not" adds an and not term.
        Assert.Equal(" and ( ( name like N'%ab%')  or  ( name like N'%cd%')  and not  ( name like N'%ef%') ) ",
                     comDB.getDefWordSql(" and ", "name", "ab,cd not ef"))
        Assert.Equal("", comDB.getDefWordSqlAI(0, " and ", "name", ""))
        '異體字組 (stl29 kinds=5) 只換進引號內, 每字一次
        comDB.executeSql("insert into stl29 (kinds,word1,word2,cnt) values (5,N'台臺',N'',1)")
        Assert.Equal(" and ( ( name like N'%[台臺][台臺]%') ) ", comDB.getDefWordSqlAI(1, " and ", "name", "台臺"))
        ' %orgid% becomes an or list over sUserOrgBlg, while the '%y%' pattern is left as it is.
        common.sUserOrgBlg = "A01,A02"
        Assert.Equal("select * from t where 1=1  and   (orgid=N'A01' or orgid=N'A02')  and x like '%y%'",
                     common.getSqlCheck("select * from t where 1=1 %orgid% and x like '%y%'"))
        Assert.Equal("select 1", common.getSqlCheck("select 1"))
    End Sub

    <Fact>
    Public Sub D14_SqlTextRewriting()
        ' "--" comments outside quotes are removed, CRLF becomes LF and a final LF is added; text
        ' with neither is returned unchanged.
        Assert.Equal("select 1 " & vbLf & "from t where a='--x'" & vbLf,
                     comDB.getSqlInjection("select 1 -- c" & vbCrLf & "from t where a='--x'"))
        Assert.Equal("select 1", comDB.getSqlInjection("select 1"))
        ' Comments are cut, #mon# becomes 0 and &y& is removed.
        Assert.Equal("select   a from t where m=0 and x=1", comDB.clearSqlInjection("select /* c */ a from t where m=#mon# and x=&y&1"))
        Dim names() As String = Nothing, values() As String = Nothing, cnt As Integer
        Dim nl As String = Environment.NewLine
        ' The set lines are removed and their names and values returned (cnt 2); the values are
        ' put in, and gtMonAdd(202301,5) folds to 202306.
        Assert.Equal("declare @a int" & nl & "select 202306 from t" & nl,
                     comDB.getSqlselfVar("set #m = '202301' x" & vbLf & "set &n=5;" & vbLf & "declare @a int" & vbLf & "select dbo.gtMonAdd(#m,&n) from t", names, values, cnt))
        Assert.Equal(2, cnt)
        Assert.Equal({"#m", "&n"}, {names(0), names(1)})
        Assert.Equal({"202301", "5"}, {values(0), values(1)})
        Assert.Equal("select 202301" & nl, comDB.getSqlselfVar("declare #m int" & vbLf & "set #m = '202301'" & vbLf & "select #m"))
        ' Only literal months fold: 202311 plus 3 crosses into 202402, 202301 minus 1 gives
        ' 202212, and a column argument stays.
        Assert.Equal("x=202402 and y=202212 and z=dbo.gtMonAdd(a,1)", comDB.getFunConvert("x=dbo.gtMonAdd(202311, 3) and y=dbo.gtMonAdd(202301,-1) and z=dbo.gtMonAdd(a,1)"))
        ' The "and" right after where and the ",index=" hint are removed.
        Assert.Equal("select * from t where  x=1", comDB.getPreChangeSql("select * from t where  and x=1,index=pkey"))
        ' top(n) goes after select or select distinct; -1 gives top(0) and 0 changes nothing.
        Assert.Equal("select  top(5) a from t", comDB.getTop("select a from t", 5))
        Assert.Equal("select distinct  top(3) a from t", comDB.getTop("select distinct a from t", 3))
        Assert.Equal("select  top(0) a from t", comDB.getTop("select a from t", -1))
        Assert.Equal("select a from t", comDB.getTop("select a from t", 0))
        Assert.Equal(-1, comDB.checkSetTimeout("select * from stm01"))
        Assert.Equal(0, comDB.checkSetTimeout("select getdate()"))
        Assert.Equal(0, comDB.checkSetTimeout("select * from std10"))
        ' Kind 0 replaces the four characters with #-wrapped words; kind 5 returns "".
        Assert.Equal("a#plus#b#and#c#gt#d#lt#", comDB.SysWebConvertText(0, "a+b&c<d>"))
        Assert.Equal("", comDB.SysWebConvertText(5, "a"))
        Dim pos As Integer
        ' pos ends one past the match, 1-based: "<r><a>xy</a>" is 12 characters, giving 13; a miss
        ' in 8 characters gives 9.
        Assert.Equal("xy", comDB.sysGetXml(1, "<r><a>xy</a><b k=1 /></r>", "a", 0, 0, pos))
        Assert.Equal(13, pos)
        Assert.Equal("2", comDB.sysGetXml(2, "<a>1</a><a>2</a>", "a", 0, 0, pos))
        ' Kind 1 also reads name=value text, and kind 2 takes the second element.
        Assert.Equal("6", comDB.sysGetXml(1, " k=5 j=6", "j", 0, 0, pos))
        Assert.Equal("", comDB.sysGetXml(1, "<a>1</a>", "zz", 0, 0, pos))
        Assert.Equal(9, pos)
        ' Keywords and operators become $-wrapped codes with the spaces removed.
        Assert.Equal("$sel$a$frm$t$whr$b$sml$1$ad$c$big$2$p$1", comDB.getJspConvertSql("select a from t where b<1 and c>2+1"))
        ' Kind 1 puts @ into SQL words inside parameters, and kind 2 undoes it, so the round trip
        ' returns the body unchanged, Base64 value included.
        Assert.Equal(" p1=S@elect bas@e S@E", comDB.changeParm(1, " p1=Select base SE"))
        Dim body As String = " p1=1SelEcTfrOMfROmaNd p2=" & Convert.ToBase64String(Text.Encoding.Unicode.GetBytes("select * from std10"))
        Assert.Equal(body, comDB.changeParm(2, comDB.changeParm(1, body)))
    End Sub

    <Fact>
    Public Sub D15_DataTableToJson()
        Dim tb As New DataTable
        tb.Columns.Add("id", GetType(Integer))
        tb.Columns.Add("amt", GetType(Double))
        tb.Columns.Add("na me", GetType(String))
        tb.Rows.Add(1, 2.5, "a""b" & vbLf & "c")
        tb.Rows.Add(2, DBNull.Value, DBNull.Value)
        ' Spaces leave column names, double quotes become single, line feeds are dropped, nulls
        ' become 0 or "", and each row ends "  |$".
        Assert.Equal("{""id"":1,""amt"":2.5,""name"":""a'bc""}  |${""id"":2,""amt"":0,""name"":""""}  |$", comDB.getJson(tb))
        Dim nl As String = Environment.NewLine
        ' Kind 2 makes an array with rows on separate lines, kind 12 wraps lines in <p>, and no
        ' table gives "".
        Assert.Equal("[{""id"":1,""amt"":2.5,""name"":""a'bc""}" & nl & ",{""id"":2,""amt"":0,""name"":""""}" & nl & "]", comDB.getJson(2, tb))
        Assert.Contains("""name"":""<p>a'b</p><p>c</p>""", comDB.getJson(12, tb))
        Assert.Equal("", comDB.getJson(1, Nothing))
        Dim unit As Integer = common.sUnitMode
        ' sUnitMode 10 escapes the quote with a backslash instead; Finally restores the shared
        ' mode.
        common.sUnitMode = 10
        Try
            Assert.Contains("""name"":""a\""bc""", comDB.getJson(tb))
        Finally
            common.sUnitMode = unit
        End Try
        ' getJosin keeps column names as they are, writes every value as a string and ends rows "
        ' |$".
        Assert.Equal("{""id"":""1"",""amt"":""2.5"",""na me"":""a'bc""} |${""id"":""2"",""amt"":"""",""na me"":""""} |$", comDB.getJosin(tb))
        ' Kind 3 drops "(ACCT)" and puts x before a leading digit; kind 12 turns CRLF into <br>;
        ' kind 2 turns "-" into "_" and trims repeated underscores.
        Assert.Equal("x2024年", comDB.changeJson(3, "2024年(ACCT)"))
        Assert.Equal("收入", comDB.changeJson(3, "收入(ACCT)"))
        Assert.Equal("a<br>b", comDB.changeJson(12, "a" & vbCrLf & "b"))
        Assert.Equal("a_b", comDB.changeJson(2, "a-b___"))
    End Sub

    <Fact>
    Public Sub M5_AddressHelpers()
        Dim lst As String = "n1(a@x); b@y"
        ' The list argument is rewritten to names, or the bare address, while the addresses come
        ' back, each followed by ";".
        Assert.Equal("a@x;b@y;", comMail.getMailIP(lst))
        Assert.Equal("n1;b@y;", lst)
        ' Kind 1 marks each address #cc#, kind 2 #bcc#, and kind 0 returns the text as it is.
        Assert.Equal("a@x#cc#", comMail.getMailIP(1, "a@x"))
        Assert.Equal("a@x#bcc#;b@y#bcc#;", comMail.getMailIP(2, "a@x;b@y"))
        Assert.Equal("a", comMail.getMailIP(0, "a"))
        ' The entry with the matching key is chosen, an unknown key gives the first entry, and
        ' text without keys is returned whole.
        Assert.Equal("b@y", comMail.getIpAddress(12, "10:a@x|12:b@y"))
        Assert.Equal("a@x", comMail.getIpAddress(15, "10:a@x|12:b@y"))
        Assert.Equal("a@x", comMail.getIpAddress(5, "a@x"))
    End Sub
End Class
