Option Compare Text

Imports System.Text
Imports System.Data.SqlClient

Partial Public Class common

    Public Class cmdBoxListCls
        Public cmdObj() As Button
        Public kind() As Integer
        Public cnt As Integer
    End Class

    ''' <summary>
    ''' Members have no explicit values, so they count up from 0. Inserting or reordering
    ''' members shifts the value of every later member.
    ''' </summary>
    Public Enum CmdMode
        Exe
        Hlp
        Lis
        Dsp
        Ins
        Upd
        Del
        Out
        Set1
        Cls
        Ext
        Prv
        Nxt
        Upp
        Dnp
        Prt
        Win
        Grp
        Fil
        Def
        Aux
        Fst
        Lst
        Pck
        Wrd
        Log
        R06
        R07
        R08
        Acs
        Sav
        U01
        U02
        U03
        U04
        U05
        U06
        U07
        U08
        U09
        U10

    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 is not a member.
    ''' </summary>
    Public Enum chartype
        Chinese = 1
        English = 2
        Numeric = 3
    End Enum


    Public Enum msg
        Normal = 0
        Wait = 1
        Process = 2
        Complete = 3
        CompleteErr = 5
        Message = 6
        StartWait = 8
        Err = 9
    End Enum

    Public Enum unitType
        moj = 1
        dgbasall = 2
        dgbas = 21
        edu = 3
        taipei = 5
        ncc = 6
        mof = 7
        hb01 = 8
        mohw = 9
        epa = 10
        cla = 11
        micst = 12
        mocsur = 13
        mocins = 14
        ''' <summary>
        ''' mocdb and fsc are both 31, so they compare equal and ToString cannot tell which one
        ''' was meant.
        ''' </summary>
        mocdb = 31
        vacrs = 15
        bli = 16
        bom = 17
        exam = 18
        mop = 19
        nfa = 20
        taiPower = 22
        cpa = 23
        audit = 25
        ticc = 30
        fsc = 31
        cy = 32
        other = 999

    End Enum

    ''' <summary>
    ''' Returns -1 (the VB True value) when the file name contains any of the entries 10 to 16
    ''' of comDB.sPassParm, and 0 otherwise.
    ''' </summary>
    Public Shared Function checkAPId(ByVal lFile As String) As Integer

        ' Any run-time error in this function is swallowed instead of being raised to the
        ' caller.
        On Error Resume Next

        ' Dir returns only the file name part, without its directory, so folder names never
        ' take part in the match.
        Dim vFile = Dir(lFile, vbNormal)

        ' Because of Option Compare Text, InStr here ignores case.
        If InStr(1, vFile, comDB.sPassParm(10)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(11)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(12)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(13)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(14)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(15)) > 0 OrElse
           InStr(1, vFile, comDB.sPassParm(16)) > 0 Then
            Return -1
        End If
        Return 0

    End Function

End Class

Public Class comCode

    Public Shared gSlfSpcMk As Integer

    ''' <summary>
    ''' The upper bound is 150, giving indices 0 to 150. codeAryMax must stay equal to this
    ''' bound.
    ''' </summary>
    Public Shared codeAry(150) As codeCls

    Public Shared codeAryMax As Integer = 150
    Public Shared gStatusNm As String = ""

    Public Shared gOrgReadMark As Integer = 0
    Public Shared gOrgRangeSql As String = ""
    Public Shared gCodeDBIdx As Integer = 1

    Public Shared c07MinYY As Integer

    Public Shared Sub genCodeAry(ByVal lMode As Integer, ByVal lSql As String)
        genCodeAry(lMode, lSql, "")
    End Sub

    Public Shared Sub genCodeAry(ByVal lMode As Integer, ByVal lSql As String, ByVal lFmt As String)
        ' The rows' columns are code, name, then up to 9 parms; the list of lMode is read anew.
        ' A query with no rows, or that fails, leaves an empty list.
        Dim i As Integer
        codeAry(lMode) = New codeCls
        With codeAry(lMode)
            .fmt = lFmt
            .reNew(0)
            If comDB.tableOpen(gCodeDBIdx, 197, lSql, "") <> 0 Then
                .reNew(comDB.tableGetSource(197).Rows.Count)
                For Each r As DataRow In comDB.tableGetSource(197).Rows
                    Dim w(10) As String
                    For i = 0 To Math.Min(10, r.Table.Columns.Count - 1)
                        w(i) = r(i) & ""
                    Next
                    .addItem(0, w(0), w(1), w(2), w(3), w(4), w(5), w(6), w(7), w(8), w(9), w(10))
                Next
            End If
            .readmk = 1
        End With
    End Sub

    Public Shared Function genCodeAry(ByVal lMode As Integer) As Object()
        ' The display items of lMode; a mode never read gives none.
        Dim i As Integer
        If codeAry(lMode) Is Nothing Then Return New Object() {}
        With codeAry(lMode)
            Dim wAry(.count2 - 1) As Object
            For i = 1 To .count2
                wAry(i - 1) = .codelist(i)
            Next
            Return wAry
        End With
    End Function

    ' The copy forms add the source's items after the ones the destination holds.
    Public Shared Sub setCombo(ByVal lSouObj As DataGridViewComboBoxColumn, ByVal lDestObj As DataGridViewComboBoxColumn)
        Dim wAry(lSouObj.Items.Count - 1) As Object
        lSouObj.Items.CopyTo(wAry, 0)
        lDestObj.Items.AddRange(wAry)
    End Sub

    Public Shared Sub setCombo(ByVal lSouObj As ComboBox, ByVal lDestObj As DataGridViewComboBoxColumn)
        Dim wAry(lSouObj.Items.Count - 1) As Object
        lSouObj.Items.CopyTo(wAry, 0)
        lDestObj.Items.AddRange(wAry)
    End Sub

    Public Shared Sub setCombo(ByVal lSouObj As ComboBox, ByVal lDestObj As ComboBox)
        Dim wAry(lSouObj.Items.Count - 1) As Object
        lSouObj.Items.CopyTo(wAry, 0)
        lDestObj.Items.AddRange(wAry)
    End Sub

    ''' <summary>
    ''' The column's list is replaced by the items of lMode whose code, as a number, lies from
    ''' lValF to lValT; the range is kept in prvValF / prvValT. An open edit in the grid is ended
    ''' first, so its box does not keep the old list.
    ''' </summary>
    Public Shared Sub setCombo(ByVal lMode As Integer, ByVal lGrid As DataGridView, ByVal lDestObj As DataGridViewComboBoxColumn, ByVal lValF As Double, ByVal lValT As Double)
        lGrid.EndEdit()
        setComboRange(lMode, lDestObj.Items, lValF, lValT)
    End Sub

    ''' <summary>
    ''' As the grid form: the list becomes the items of lMode with codes from lValF to lValT.
    ''' </summary>
    Public Shared Sub setCombo(ByVal lMode As Integer, ByVal lDestObj As ComboBox, ByVal lValF As Double, ByVal lValT As Double)
        setComboRange(lMode, lDestObj.Items, lValF, lValT)
    End Sub

    Private Shared Sub setComboRange(ByVal lMode As Integer, ByVal lItems As IList, ByVal lValF As Double, ByVal lValT As Double)
        Dim i As Integer
        lItems.Clear()
        If codeAry(lMode) Is Nothing Then Exit Sub
        With codeAry(lMode)
            .prvValF = lValF
            .prvValT = lValT
            For i = 1 To .count
                If Val(.value(0, i)) >= lValF AndAlso Val(.value(0, i)) <= lValT Then lItems.Add(.codelist(i))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this one is an instance method and needs a comCode object.
    ''' </summary>
    Public Sub setCombo(ByVal lCombo As ComboBox, ByVal lComboStr As String)
        ' lComboStr holds items joined by tabs, as getComboStringList gives them.
        If Len(lComboStr) > 0 Then lCombo.Items.AddRange(Split(lComboStr, vbTab))
    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByRef lObj As ComboBox)
        lObj.Items.AddRange(genCodeAry(lMode))
    End Sub

    Public Shared Sub setComboClear(ByVal lMode As Integer, ByRef lObj As ComboBox)
        lObj.Items.Clear()
        lObj.Items.AddRange(genCodeAry(lMode))
    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByRef lObj As DataGridViewComboBoxColumn)
        lObj.Items.AddRange(genCodeAry(lMode))
    End Sub

    ''' <summary>
    ''' Existing items are removed first, so the column ends up holding only the list for lMode.
    ''' </summary>
    Public Shared Sub setComboClear(ByVal lMode As Integer, ByRef lObj As DataGridViewComboBoxColumn)
        lObj.Items.Clear()
        lObj.Items.AddRange(genCodeAry(lMode))
    End Sub

    Public Class codeCls

        Public count As Integer = 0
        Public count2 As Integer = 0
        Public curpos As Integer = 0
        Public readmk As Integer = 0
        ''' <summary>
        ''' The bounds are inclusive, giving 11 by 51 entries.
        ''' </summary>
        Public value(10, 50) As String
        Public codelist() As String
        Public defMode As Integer = 0

        Public prvValF As Double
        Public prvValT As Double

        Public fmt As String = ""
        Public mapList(6) As String

        Public itemcol As Collection

        Public Sub reNew(ByVal lcount As Integer)
            ' Empties the list and sizes it for lcount items (1 to lcount).
            count = 0
            count2 = 0
            curpos = 0
            ReDim value(10, lcount)
            ReDim codelist(lcount)
            itemcol = New Collection
        End Sub

        Public Sub addItem(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String)
            addItem(lKind, lCodeVal, lName, lParm1, lParm2, lParm3, "", "", "", "", "", "")
        End Sub
        ''' <summary>
        ''' Stores the item at count + 1 (value(0..10) = code, name, parm1..parm9), keys it by code
        ''' in itemcol and adds its display text (fmt over the fields, "{0}-{1}" when empty) to
        ''' codelist. A code already listed is dropped through the Collection key, which ignores
        ''' case; curpos is the position of the code's item either way.
        ''' </summary>
        Public Sub addItem(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String, ByVal lParm4 As String, ByVal lParm5 As String, ByVal lParm6 As String, ByVal lParm7 As String, ByVal lParm8 As String, ByVal lParm9 As String)
            Dim i As Integer
            Dim w() As Object = {lCodeVal, lName, lParm1, lParm2, lParm3, lParm4, lParm5, lParm6, lParm7, lParm8, lParm9}
            If itemcol Is Nothing Then reNew(50)
            If itemcol.Contains(lCodeVal) Then
                curpos = itemcol(lCodeVal)
                Exit Sub
            End If
            count += 1
            If count > UBound(value, 2) Then ReDim Preserve value(10, count + 50)
            For i = 0 To 10
                value(i, count) = w(i)
            Next
            itemcol.Add(count, lCodeVal)
            curpos = count
            addItemName(String.Format(IIf(Len(fmt) = 0, "{0}-{1}", fmt), w))
        End Sub

        ''' <summary>
        ''' As addItem, then the item moves up before every item whose field lKind (0 code, 1 name)
        ''' sorts after its own; curpos is where it lands.
        ''' </summary>
        Public Sub addItemSort(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String)
            Dim i, j As Integer
            Dim w As String
            Dim wCnt As Integer = count
            addItem(lKind, lCodeVal, lName, lParm1, lParm2, lParm3)
            If count = wCnt Then Exit Sub
            For i = count To 2 Step -1
                If value(lKind, i - 1) <= value(lKind, i) Then Exit For
                For j = 0 To 10
                    w = value(j, i) : value(j, i) = value(j, i - 1) : value(j, i - 1) = w
                Next
                w = codelist(i) : codelist(i) = codelist(i - 1) : codelist(i - 1) = w
            Next
            curpos = i
            For j = i To count
                itemcol.Remove(value(0, j))
                itemcol.Add(j, value(0, j))
            Next
        End Sub

        Public Sub addItemName(ByVal lName As String)

            ' The counter is incremented before the store, so codelist(0) is never filled and
            ' count2 is the highest filled index. For example, the first call writes
            ' codelist(1).
            count2 += 1
            ReDim Preserve codelist(count2)
            codelist(count2) = lName

        End Sub

    End Class

    ''' <summary>
    ''' Lists the year-months (ROC year, yyyMM) from lKind years (at least 1) before lDefYm to as
    ''' many after it, and selects lDefYm; 0 or less for lDefYm is this month.
    ''' </summary>
    Public Shared Sub setYMCombo(ByVal lKind As Integer, ByVal lCombo As ComboBox, ByVal lDefYm As Integer)
        Dim i, wMon As Integer
        If lKind < 1 Then lKind = 1
        If lDefYm <= 0 Then lDefYm = getNowDate() \ 100
        wMon = (lDefYm \ 100) * 12 + lDefYm Mod 100 - 1
        lCombo.Items.Clear()
        For i = wMon - lKind * 12 To wMon + lKind * 12
            lCombo.Items.Add(Format((i \ 12) * 100 + i Mod 12 + 1, "0"))
        Next
        lCombo.SelectedIndex = lKind * 12
    End Sub

    Public Shared Function checkCombo(ByVal lType As Integer, ByRef lCombo As ComboBox) As Integer
        ' Checks the combo box's current Text.
        Return checkCombo(lType, lCombo, lCombo.Text)
    End Function

    ''' <summary>
    ''' The position (from 1) of the first item whose name (lType 1) or code (any other lType)
    ''' is that of lVal, split at "-" as getTextName / getCodeText do; 0 when none is.
    ''' </summary>
    Public Shared Function checkCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String) As Integer
        Dim i As Integer
        For i = 0 To lCombo.Items.Count - 1
            If lType = 1 AndAlso getTextName(lCombo.Items(i) & "") = getTextName(lVal) Then Return i + 1
            If lType <> 1 AndAlso getCodeText(lCombo.Items(i) & "") = getCodeText(lVal) Then Return i + 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The cell's item that lVal names, matched as checkCombo does; "" when none is.
    ''' </summary>
    Public Shared Function getCombo(ByVal lType As Integer, ByRef lCombo As DataGridViewComboBoxCell, ByVal lVal As String) As String
        For Each wItem As Object In lCombo.Items
            If lType = 1 AndAlso getTextName(wItem & "") = getTextName(lVal) Then Return wItem & ""
            If lType <> 1 AndAlso getCodeText(wItem & "") = getCodeText(lVal) Then Return wItem & ""
        Next
        Return ""
    End Function

    Public Shared Function getCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String) As String
        Dim i As Integer = checkCombo(lType, lCombo, lVal)
        If i = 0 Then Return ""
        Return lCombo.Items(i - 1) & ""
    End Function

    ''' <summary>
    ''' Field lType (0 code, 1 name, 2 to 10 parm1 to parm9) of each item of lMode, or the display
    ''' items for another lType, joined by lTag; "" for a mode never read.
    ''' </summary>
    Public Shared Function getComboList(ByVal lType As Integer, ByVal lMode As Integer, ByVal lTag As String) As String
        Dim wStr As New StringBuilder
        Dim i As Integer
        If codeAry(lMode) Is Nothing Then Return ""
        With codeAry(lMode)
            For i = 1 To .count
                If i > 1 Then wStr.Append(lTag)
                If lType >= 0 AndAlso lType <= 10 Then wStr.Append(.value(lType, i)) Else wStr.Append(.codelist(i))
            Next
        End With
        Return wStr.ToString()
    End Function

    Public Shared Function getComboStringList(ByVal lCombo As ComboBox, ByVal lTag As String) As String
        Dim wStr As New StringBuilder
        Dim i As Integer
        For i = 0 To lCombo.Items.Count - 1
            If i > 0 Then wStr.Append(lTag)
            wStr.Append(lCombo.Items(i))
        Next
        Return wStr.ToString()
    End Function

    Public Shared Function getComboStringList(ByVal lCombo As ComboBox) As String
        ' Uses a tab as the separator.
        Return getComboStringList(lCombo, vbTab)
    End Function

    Public Shared Sub setCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String)
        ' Selects the item checkCombo finds; a value not in the list leaves nothing selected.
        lCombo.SelectedIndex = checkCombo(lType, lCombo, lVal) - 1
    End Sub

    Public Enum codeMode

        type = 6
        kind = 7
        Kind2 = 8
        kind3 = 29
        cls = 9
        wrk = 10
        font = 11
        cyc = 12
        fun = 13
        opn = 14
        attr = 15
        frm = 16
        prc = 17
        opr = 18
        size = 19
        col = 20
        line = 21
        unitBlg = 22
        mOrg = 23
        unit = 24
        unitB = 25
        ''' <summary>
        ''' Values are not in declaration order (unitA 31, kind3 29). Check that a new member's
        ''' value is unused before adding it.
        ''' </summary>
        unitA = 31
        fld = 26
        trs = 27
        grp = 28

        cls2 = 58

        usr = 30
        ''' <summary>
        ''' sFrm is an alias, so it has the same value as frm (16).
        ''' </summary>
        sFrm = codeMode.frm

        Slf = 50
        Slf2 = 70

    End Enum

    Public Enum cstMode
        fld = 1
        cst = 2
        lin = 3
        shp = 4
        tbl = 5
        ssp = 6
        dup = 7
        srt = 8
        qry = 9

        cod = 11
        scd = 12
        sfc = 13
        sfr = 14
        opt = 15
        ocd = 16
        ops = 17
        chk = 18
        cmp = 19
        tmp = 20
        YMD = 21
        term = 22
        sou = 23
        sql = 24

        trs = 25

        ''' <summary>
        ''' Each band is 100,000,000 wide, so an id from 200000000 to 299999999 falls in the fld
        ''' band. The small members from 1 to 25 lie outside all three bands.
        ''' </summary>
        cstRangeF = 100000000
        cstRangeT = 199999999
        fldRangeF = 200000000
        fldRangeT = 299999999
        codeRangeF = 300000000
        codeRangeT = 399999999
    End Enum

    Public Enum selCodeMode

        org = 1
        orgAll = 16

    End Enum

End Class
