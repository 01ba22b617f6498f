Option Compare Text

Partial Public Class common
    Public Shared ErrStr As String
    Public Shared sSmtpMail As String
    Public Shared sSmtpName As String
    Public Shared sSmtpId As String
    Public Shared sSmtpPort As Integer
    Public Shared gPgmFunid As String
    Public Shared gPgmId2 As String
    Public Shared sOpenTime As Integer
    Public Shared sOpenTime2 As Integer
    Public Shared sOpenCnt As Integer
    Public Shared sGenTempDB As Integer
    Public Shared sshowMsgCnt As Integer
    Public Shared sPMailFirst() As Integer = {0, 1}
    Public Shared gXmlPrvTick As Long
    Public Shared sServerIP As String
    Public Shared sServerCer As Integer
    Public Shared sQxeDef2 As String
    Public Shared gXmlNull As String
    Public Shared gString As String
    Public Shared gString1 As String
    Public Shared gString2 As String

    '今日 民國年月日
    Public Shared Function getNowDate() As Integer
        ' Subtracting 19110000 from the yyyyMMdd number takes 1911 off the year and leaves month
        ' and day in the last four digits, giving a Minguo date.
        Return Format(Now, "yyyyMMdd") - 19110000
    End Function

    '電腦名稱與 IP
    Public Shared Function getComputerName() As String
        sComputerName = Environment.MachineName
        Try
            ' First throws when DNS fails or returns no IPv4 address; the empty catch then leaves
            ' sComputerIP unchanged.
            sComputerIP = System.Net.Dns.GetHostAddresses(sComputerName).First(Function(a) a.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork).ToString
        Catch ex As Exception
        End Try
        Return sComputerName
    End Function

    '使用者名稱與 email (std10)
    Public Shared Sub getUserName()
        Dim xSql As String = "select username,email from std10 where userid=@userid@"
        Dim xTable As New DataTable
        ' Errors from here on are skipped, so a failed lookup leaves sUserName and sUserMail
        ' unchanged.
        On Error Resume Next
        ' Mode 3 appends the user id to the SQL text as |||@userid@[ plus its encoded value; other
        ' modes bind @userid@ on a command and close its connection after loading.
        If comDB.DBSet(1).mode = 3 Then
            xTable = comDB.tableGet(1, 91, xSql & "|||@userid@[" & encodeText(0, sUserid), "std10")
        Else
            Dim xComm As Object = comDB.getSqlCommand(1, xSql)
            xComm.Parameters.AddWithValue("@userid@", sUserid)
            xTable.Load(xComm.ExecuteReader())
            xComm.Connection.Close()
        End If
        If xTable.Rows.Count > 0 Then
            sUserName = Trim(xTable.Rows(0)("username"))
            sUserMail = Trim(xTable.Rows(0)("email"))
        End If
    End Sub
End Class
