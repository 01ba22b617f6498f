Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class comDB
    Public Shared tickBaseS As Long
    Public Shared gLogNum As Integer
    Public Shared SPgmEndMark As Integer
    Public Shared gCheckNet As Integer
    '伺服器時間與本機時間差 (ticks)
    Public Shared gServerTicks As Long

    '資料表位置
    Public Class TableCls
        Public tableid As String
        Public orgtbl As String
        Public dbidx As Integer
        Public dbMode As Integer
        Public sql As String
        Public openmk As Integer
        Public conn1 As SqlConnection
        Public reader1 As SqlDataAdapter
        Public conn2 As OleDbConnection
        Public reader2 As OleDbDataAdapter
        Public curPos As Integer
        Public curTable As DataTable
    End Class

    Public Class rtnTableCls
        Public table As New DataTable
        Public ds As DataSet
        Public tableId As String
        Public reOpen As Integer
    End Class

    Public Class RowReader
        Public conn As SqlConnection
        Public comm As SqlCommand
        Public Reader1 As SqlDataReader
        Public Reader2 As OleDbDataReader
        Public Table1 As DataTable
    End Class

    '資料庫連結
    Public Class DBCls
        Public connect As String
        Public mode As Integer
        Public DS As DataSet
        Public DBNM As String
        Public jspMk As Integer
    End Class

    '資料表主鍵
    Public Class DBIdxCls
        Public table As String
        Public count As Integer
        ''' <summary>
        ''' Each key holds up to 32 field names and attributes (indexes 0-31).
        ''' </summary>
        Public keyfld(31) As String
        Public attr(31) As Integer
        Public mark As Integer
        Public keyName As String
    End Class

    Public Class FieldCls
        '與 getDataType 相同的型態代碼
        Public Enum wkCls
            adInteger = 1
            adNumeric = 2
            adText = 10
            adBinary = 20
            adDate = 30
        End Enum
    End Class

    '開啟資料庫 1: dbcon/dbmode, 2-5: dbcon2/dbmode2 ...
    Public Shared Sub dataBaseOpen(ByVal lDb As Integer)
        ' Does nothing if the slot is already loaded. Index 1 reads dbcon and dbmode, and index n
        ' > 1 reads dbcon<n> and dbmode<n>. DBNM is the catalog item of the connection string,
        ' read after ";" is replaced by spaces.
        If Not IsNothing(DBSet(lDb)) Then Exit Sub
        Dim xNo As String = IIf(lDb > 1, Format(lDb, ""), "")
        DBSet(lDb) = New DBCls
        With DBSet(lDb)
            .connect = getCmdAssign("dbcon" & xNo)
            .mode = getCmdAssignInt("dbmode" & xNo)
            .DS = New DataSet
            .DBNM = getCmdItem("catalog", getReplace(.connect, ";", " "))
        End With
    End Sub

    Public Shared Function dbOpen(ByVal lDb As Integer) As Integer
        ' Returns lDb only if the slot is loaded, and 0 otherwise. This call does not open
        ' anything.
        If IsNothing(DBSet(lDb)) Then Return 0
        Return lDb
    End Function

    Public Shared Sub dataBaseClear()
        Dim xDb As Integer
        gTabReadList = Nothing
        For xDb = 0 To DBSet.Length - 1
            If Not IsNothing(DBSet(xDb)) Then DBSet(xDb).DS.Tables.Clear()
        Next
    End Sub

    Public Shared Sub closeAllDataBase()
        ' Pools are cleared and DBSet is replaced by six empty slots (0-5), so the next
        ' dataBaseOpen reads the settings again.
        SqlConnection.ClearAllPools()
        ReDim DBSet(5)
    End Sub

    '伺服器時間 HHmmss, 同時設定 sDate 民國年月日
    Public Shared Function getServerDateTime() As Integer
        Dim xNow As Date
        ' The server time is queried only once. Later calls add the stored gServerTicks offset to
        ' the local clock.
        If sServerDate = 0 Then
            '讀取中先以本機日期, 避免 webQuery 與記錄再次讀取
            sServerDate = getNowDate()
            Dim xStr As String = ""
            Try
                dataBaseOpen(1)
                Select Case DBSet(1).mode
                    Case 3
                        Dim xParm(2) As String
                        Dim xByte(0)() As Byte
                        xParm(1) = "select getdate()"
                        xParm(2) = ""
                        xStr = webQuery(1, 2, xParm, xByte)
                    Case Else
                        Dim xComm As Object = getSqlCommand(1, "select getdate()")
                        xStr = Format(xComm.ExecuteScalar(), "yyyy/MM/dd HH:mm:ss")
                        xComm.Connection.Close()
                End Select
            Catch ex As Exception
            End Try
            ' If the query fails or returns no date, the offset stays as it was, which is 0 at
            ' first, so local time is used.
            If IsDate(xStr) Then gServerTicks = CDate(xStr).Ticks - Now.Ticks
        End If
        xNow = Now.AddTicks(gServerTicks)
        ' sDate is the yyyyMMdd number minus 19110000, which shifts the year back by 1911.
        sDate = Format(xNow, "yyyyMMdd") - 19110000
        sServerDate = sDate
        Return Format(xNow, "HHmmss")
    End Function

    '查詢逾時秒數
    Public Shared Function getTimeOut(ByVal lTimeOut As Integer) As Integer
        ' Precedence is the explicit value, then gTimeOut, then 30 seconds.
        If lTimeOut > 0 Then Return lTimeOut
        If gTimeOut > 0 Then Return gTimeOut
        Return 30
    End Function

    Public Shared Function tableOpenTable(ByVal lDb As Integer, ByVal lSql As String, ByVal lTable As String) As rtnTableCls
        Dim xRtn As New rtnTableCls
        ' Slot 198 is used as scratch. If it does not exist afterwards, the returned object keeps
        ' its new empty DataTable.
        tableOpen(lDb, 198, lSql, lTable)
        If tableExists(198) Then xRtn.table = tableGetSource(198)
        Return xRtn
    End Function

End Class
