Option Compare Text

'程式進入點
Public Class Program
    <STAThread>
    Public Shared Sub Main()
        ' Main runs common.sysInit and then common.sysPgmEnd, in that order.
        common.sysInit()
        common.sysPgmEnd()
    End Sub
End Class
