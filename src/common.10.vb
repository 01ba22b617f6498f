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

    End Sub

    Public Shared Function genCodeAry(ByVal lMode As Integer) As Object()
        Return New Object(1) {}
    End Function

    Public Shared Sub setCombo(ByVal lSouObj As DataGridViewComboBoxColumn, ByVal lDestObj As DataGridViewComboBoxColumn)

    End Sub

    Public Shared Sub setCombo(ByVal lSouObj As ComboBox, ByVal lDestObj As DataGridViewComboBoxColumn)

    End Sub

    Public Shared Sub setCombo(ByVal lSouObj As ComboBox, ByVal lDestObj As ComboBox)

    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByVal lGrid As DataGridView, ByVal lDestObj As DataGridViewComboBoxColumn, ByVal lValF As Double, ByVal lValT As Double)

    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByVal lDestObj As ComboBox, ByVal lValF As Double, ByVal lValT As Double)

    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this one is an instance method and needs a comCode object.
    ''' </summary>
    Public Sub setCombo(ByVal lCombo As ComboBox, ByVal lComboStr As String)

    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByRef lObj As ComboBox)

    End Sub

    Public Shared Sub setComboClear(ByVal lMode As Integer, ByRef lObj As ComboBox)

    End Sub

    Public Shared Sub setCombo(ByVal lMode As Integer, ByRef lObj As DataGridViewComboBoxColumn)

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

        End Sub

        Public Sub addItem(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String)
            addItem(lKind, lCodeVal, lName, lParm1, lParm2, lParm3, "", "", "", "", "", "")
        End Sub
        Public Sub addItem(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String, ByVal lParm4 As String, ByVal lParm5 As String, ByVal lParm6 As String, ByVal lParm7 As String, ByVal lParm8 As String, ByVal lParm9 As String)

        End Sub

        Public Sub addItemSort(ByVal lKind As Integer, ByVal lCodeVal As String, ByVal lName As String, ByVal lParm1 As String, ByVal lParm2 As String, ByVal lParm3 As String)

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

    Public Shared Sub setYMCombo(ByVal lKind As Integer, ByVal lCombo As ComboBox, ByVal lDefYm As Integer)

    End Sub

    Public Shared Function checkCombo(ByVal lType As Integer, ByRef lCombo As ComboBox) As Integer
        ' Checks the combo box's current Text.
        Return checkCombo(lType, lCombo, lCombo.Text)
    End Function

    Public Shared Function checkCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String) As Integer
        Return 0
    End Function

    Public Shared Function getCombo(ByVal lType As Integer, ByRef lCombo As DataGridViewComboBoxCell, ByVal lVal As String) As String
        Return ""
    End Function

    Public Shared Function getCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String) As String
        Return ""
    End Function

    Public Shared Function getComboList(ByVal lType As Integer, ByVal lMode As Integer, ByVal lTag As String) As String
        Return New StringBuilder().ToString()
    End Function

    Public Shared Function getComboStringList(ByVal lCombo As ComboBox, ByVal lTag As String) As String
        Return New StringBuilder().ToString()
    End Function

    Public Shared Function getComboStringList(ByVal lCombo As ComboBox) As String
        ' Uses a tab as the separator.
        Return getComboStringList(lCombo, vbTab)
    End Function

    Public Shared Sub setCombo(ByVal lType As Integer, ByRef lCombo As ComboBox, ByVal lVal As String)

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
