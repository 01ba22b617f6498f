Imports System.Windows.Forms
Imports Xunit
Imports garvavan.com

'Windows Forms 輔助 (C19 按鈕列, C20 代碼表到下拉框, C15 writeScreenLog), 在 Xvfb 上以真的控制項執行
Public Class FormsTests
    ''' <summary>
    ''' Every test instance calls Setup.Start first, as in the other test classes.
    ''' </summary>
    Public Sub New()
        Setup.Start()
    End Sub

    '建一個代碼表 (code, name, parm1), rows 為 "code|name|parm1"
    Private Shared Sub CodeTable(table As String, ParamArray rows() As String)
        ' Each row string is split on "|" and f(2) is always read, so every row needs two
        ' separators. For example, "3|丙|z" inserts code 3, name 丙 and parm1 z.
        comDB.executeSql("create table " & table & " (code nvarchar(10), name nvarchar(50), parm1 nvarchar(50))")
        For Each r As String In rows
            Dim f() As String = r.Split("|"c)
            Assert.Equal(1, comDB.executeSql("insert into " & table & " (code,name,parm1) values (N'" & f(0) & "',N'" & f(1) & "',N'" & f(2) & "')"))
        Next
    End Sub

    ''' <summary>
    ''' Turns any items collection into strings so whole lists can be compared.
    ''' </summary>
    Private Shared Function Items(c As IEnumerable) As String()
        Return c.Cast(Of Object).Select(Function(x) CStr(x)).ToArray
    End Function

    <Fact>
    Public Sub C20_CodeTablesIntoComboBoxes()
        CodeTable("c20code", "3|丙|z", "1|甲|x", "2|乙|y")
        ' Rows inserted as 3, 1, 2 are loaded in code order. The combo box and the grid column
        ' then both show "code-name" items.
        comCode.genCodeAry(comCode.codeMode.type, "select code,name,parm1 from c20code order by code")
        Using f As New Form With {.Width = 400, .Height = 300}
            Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            Dim grid As New DataGridView With {.Top = 40, .Height = 100, .AllowUserToAddRows = False}
            Dim col As New DataGridViewComboBoxColumn With {.Name = "code"}
            Dim ym As New ComboBox With {.Top = 150}
            grid.Columns.Add(col)
            f.Controls.AddRange({cmb, grid, ym})
            f.Show()
            comCode.setComboClear(comCode.codeMode.type, cmb)
            comCode.setCombo(comCode.codeMode.type, col)
            Assert.Equal({"1-甲", "2-乙", "3-丙"}, Items(cmb.Items))
            Assert.Equal({"1-甲", "2-乙", "3-丙"}, Items(col.Items))
            ' Selecting by code 2 shows "2-乙". checkCombo gives 2 for that selection and 3 when
            ' searching by the name 丙.
            comCode.setCombo(0, cmb, "2")
            Assert.Equal("2-乙", cmb.Text)
            Assert.Equal(2, comCode.checkCombo(0, cmb))
            Assert.Equal(3, comCode.checkCombo(1, cmb, "丙"))
            Assert.Equal("3-丙", comCode.getCombo(0, cmb, "3"))
            grid.Rows.Add()
            Dim cell As DataGridViewComboBoxCell = grid.Rows(0).Cells(0)
            cell.Value = comCode.getCombo(0, cell, "1")
            Assert.Equal("1-甲", grid.Rows(0).Cells(0).FormattedValue)
            ' Mode 0 joins the codes and mode 2 joins the parm1 values, using the given separator.
            Assert.Equal("1,2,3", comCode.getComboList(0, comCode.codeMode.type, ","))
            Assert.Equal("x;y;z", comCode.getComboList(2, comCode.codeMode.type, ";"))
            Assert.Equal("1-甲" & vbTab & "2-乙" & vbTab & "3-丙", comCode.getComboStringList(cmb))
            ' Around 11301, the list holds 25 values: 12 before it, 11301 itself (selected), and
            ' 12 after. Index 0 is 11201, index 11 is 11212, index 13 is 11302 and index 24 is
            ' 11401.
            comCode.setYMCombo(0, ym, 11301)
            Assert.Equal(25, ym.Items.Count)
            Assert.Equal({"11201", "11212", "11301", "11302", "11401"}, {CStr(ym.Items(0)), CStr(ym.Items(11)), ym.Text, CStr(ym.Items(13)), CStr(ym.Items(24))})
            Application.DoEvents()
        End Using
    End Sub

    '不在清單中的值, 空表, 錯的 SQL, 未讀的代碼, 範圍, 複製, 顯示格式
    <Fact>
    Public Sub C20_ListRules()
        CodeTable("c20rule", "10|甲|", "20|乙|", "30|丙|")
        comCode.genCodeAry(41, "select code,name from c20rule order by code")
        Dim cmb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        comCode.setCombo(41, cmb)
        comCode.setCombo(0, cmb, "20")
        ' A code not in the list gives 0 and an unknown name gives "". Setting code 40 leaves
        ' nothing selected (SelectedIndex -1).
        Assert.Equal(0, comCode.checkCombo(0, cmb, "40"))
        Assert.Equal("", comCode.getCombo(1, cmb, "丁"))
        comCode.setCombo(0, cmb, "40")
        Assert.Equal(-1, cmb.SelectedIndex)
        '範圍只留 code 20..30 的項目, 再次呼叫時換掉清單
        comCode.setCombo(41, cmb, 15, 30)
        ' Calling again with the range 15 to 30 replaced the list; code 10 is below 15, so only 20
        ' and 30 remain.
        Assert.Equal({"20-乙", "30-丙"}, Items(cmb.Items))
        Dim grid As New DataGridView
        Dim col As New DataGridViewComboBoxColumn
        grid.Columns.Add(col)
        ' Range 0 to 10 leaves only code 10 in the grid column, and codeAry(41) keeps that last
        ' range in prvValF and prvValT.
        comCode.setCombo(41, grid, col, 0, 10)
        Assert.Equal({"10-甲"}, Items(col.Items))
        Assert.Equal({0.0, 10.0}, {comCode.codeAry(41).prvValF, comCode.codeAry(41).prvValT})
        '複製與字串清單
        Dim copy As New ComboBox
        ' The ComboBox copy keeps cmb's two items, while filling the grid column from cmb yields
        ' all three codes.
        comCode.setCombo(cmb, copy)
        comCode.setCombo(cmb, col)
        Assert.Equal({"10-甲", "20-乙", "30-丙"}, Items(col.Items))
        Dim again As New ComboBox
        ' getComboStringList joins the items with tabs, and the string form of setCombo rebuilds
        ' them.
        Call New comCode().setCombo(again, comCode.getComboStringList(copy))
        Assert.Equal({"20-乙", "30-丙"}, Items(again.Items))
        '空表與錯的 SQL 得空清單, 從未讀過的代碼也是
        CodeTable("c20empty")
        ' An empty table and a bad query both leave an empty list, with the bad query's message in
        ' getDBMsg. Slot 44 was never loaded and is empty too, so clearing cmb with it leaves no
        ' items.
        comCode.genCodeAry(42, "select code,name from c20empty")
        Assert.Empty(comCode.genCodeAry(42))
        Assert.Equal("", comCode.getComboList(0, 42, ","))
        comCode.genCodeAry(43, "select code,name from c20nosuch")
        Assert.Empty(comCode.genCodeAry(43))
        Assert.Contains("c20nosuch", comDB.getDBMsg())
        Assert.Empty(comCode.genCodeAry(44))
        comCode.setComboClear(44, cmb)
        Assert.Empty(cmb.Items)
        '顯示格式
        comCode.genCodeAry(45, "select code,name from c20rule order by code", "{1}({0})")
        ' The format puts the name ({1}) before the code ({0}) in parentheses.
        Assert.Equal({"甲(10)", "乙(20)", "丙(30)"}, Items(comCode.genCodeAry(45)))
    End Sub

    '重複的代碼不加, 超過初始大小 50 時長大, 依欄位排序插入
    <Fact>
    Public Sub C20_CodeClsItems()
        ' Sixty items grow the list past its starting size. "K7" matches "k7" and is not added, so
        ' count stays 60 and curpos points at the existing item 7. value(column, position) is
        ' 1-based, so column 10 holds the eleventh text argument, p9.
        Dim c As New comCode.codeCls
        For i As Integer = 1 To 60
            c.addItem(0, "k" & i, "n" & i, "", "", "", "", "", "", "", "", "p9")
        Next
        c.addItem(0, "K7", "again", "", "", "")
        Assert.Equal(60, c.count)
        Assert.Equal(7, c.curpos)
        Assert.Equal({"k60", "n60", "p9"}, {c.value(0, 60), c.value(1, 60), c.value(10, 60)})
        Assert.Equal("k60-n60", c.codelist(60))
        ' After reNew(5), addItemSort places items by column 1, the name: na, nb, nb2, nc. curpos
        ' reports where each insert landed, for example nb2 at 3.
        c.reNew(5)
        c.addItemSort(1, "a", "nb", "", "", "")
        c.addItemSort(1, "b", "nc", "", "", "")
        c.addItemSort(1, "c", "na", "", "", "")
        Assert.Equal(1, c.curpos)
        c.addItemSort(1, "d", "nb2", "", "", "")
        Assert.Equal(3, c.curpos)
        Assert.Equal({"c-na", "a-nb", "d-nb2", "b-nc"}, c.codelist.Skip(1).Take(4).ToArray)
        ' itemcol maps each code to its current position, and it is updated when later inserts
        ' shift items down.
        Assert.Equal({1, 2, 3, 4}, {CInt(c.itemcol("c")), CInt(c.itemcol("a")), CInt(c.itemcol("d")), CInt(c.itemcol("b"))})
        ' Re-adding code a changes nothing: count stays 4 and curpos is a's position, 2.
        c.addItemSort(1, "a", "x", "", "", "")
        Assert.Equal({4, 2}, {c.count, c.curpos})
    End Sub

    '按鈕列: 左邊依序排, 右邊從寬度往左排, 停用的隱藏且不佔位置, 整組停用
    <Fact>
    Public Sub C19_ButtonBar()
        Using f As New Form With {.Width = 420, .Height = 120}
            Dim b(5) As Button
            For i As Integer = 1 To 5
                b(i) = New Button With {.Text = "b" & i, .Width = 60, .Left = 10}
                f.Controls.Add(b(i))
            Next
            f.Show()
            ' Buttons registered with 2 (b3, b5) are placed from the right and anchored Top/Right;
            ' the others run from the left. Disabled b2 is hidden and takes no space, so b4
            ' follows b1 at 10 + 60 + 2 = 72. On the right, b3 sits at 400 - 60 - 2 = 338 and b5
            ' at 338 - 62 = 276.
            common.setCmdInit(3, 5)
            common.setCmdList(3, b(1))
            common.setCmdList(3, b(2))
            common.setCmdList(3, b(3), 2)
            common.setCmdList(3, b(4), 3)
            common.setCmdList(3, b(5), 2)
            b(2).Enabled = False
            common.arrangeCmdList(3, 400)
            Assert.Equal({10, 72, 338, 276}, {b(1).Left, b(4).Left, b(3).Left, b(5).Left})
            Assert.False(b(2).Visible)
            Assert.True(b(4).Visible)
            Assert.Equal(1, common.cmdList(3).kind(4))
            Assert.Equal(AnchorStyles.Top Or AnchorStyles.Right, b(3).Anchor)
            ' Passing 0 disables and hides the whole group, and 1 re-enables it, bringing the
            ' earlier disabled b2 back too.
            common.setCmdList(3, 0)
            Assert.True(b.Skip(1).All(Function(x) Not x.Enabled AndAlso Not x.Visible))
            common.setCmdList(3, 1)
            Assert.True(b(2).Enabled AndAlso b(2).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub C15_WriteScreenLog()
        Using f As New Form With {.Text = "c15畫面", .Name = "c15form"}
            Dim p As New Panel
            p.Controls.Add(New TextBox With {.Name = "inpanel", .Text = "hidden"})
            f.Controls.AddRange({New TextBox With {.Name = "txt1", .Text = "abc"}, New numBox With {.Name = "num1", .Text = "123"},
                                 New ComboBox With {.Name = "cmb1", .Text = "1-甲"}, New CheckBox With {.Name = "chk1", .Text = "選項"},
                                 New Label With {.Name = "lbl1", .Text = "label"}, p})
            ' Writes one stl07 row. Its content1 starts with the form's text and name and lists
            ' "#name:text" entries for the text box, numBox, combo box and check box; the label
            ' and the panel's child are not written.
            common.writeScreenLog(f)
        End Using
        Dim t As DataTable = Setup.Query("select content1 from stl07 where content1 like '%(c15form)%'")
        Assert.Equal(1, t.Rows.Count)
        Dim s As String = t.Rows(0)(0)
        Assert.StartsWith("螢幕相關值 : c15畫面(c15form)", s)
        For Each part As String In {"#txt1:abc", "#num1:123", "#cmb1:1-甲", "#chk1:選項"}
            Assert.Contains(part, s)
        Next
        Assert.DoesNotContain("lbl1", s)
        Assert.DoesNotContain("inpanel", s)
    End Sub
End Class
