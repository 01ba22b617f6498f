Option Compare Text

'登入畫面
Public Class syslogin
    Inherits Form
    Public userid As New TextBox With {.Left = 10, .Top = 10, .Width = 200}
    Public fpgmid As New TextBox With {.Left = 10, .Top = 40, .Width = 360, .ReadOnly = True}
    Public WithEvents cmdOk As New Button With {.Text = "確定", .Left = 210, .Top = 70}
    Public WithEvents cmdCancel As New Button With {.Text = "取消", .Left = 295, .Top = 70}

    Public Sub New()
        Text = "登入"
        ClientSize = New Drawing.Size(380, 100)
        Controls.AddRange({userid, fpgmid, cmdOk, cmdCancel})
        ' Enter triggers OK and Esc triggers Cancel.
        AcceptButton = cmdOk
        CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' Both sUserid and sorgUserid get the trimmed id and sLoginMark becomes 1, which is the only
    ''' change that tells OK apart from Cancel or closing the window; an empty id is accepted.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        common.sUserid = Trim(userid.Text)
        common.sorgUserid = common.sUserid
        common.sLoginMark = 1
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub
End Class
