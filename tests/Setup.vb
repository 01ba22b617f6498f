Imports Xunit
Imports garvavan.com

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'程式啟動: 與 garvavancom.exe 相同, 由命令列參數執行 common.sysInit
Public Module Setup
    Public WorkDir As String
    Private started As Boolean

    Public Sub Start()
        If started Then Return
        started = True
        WorkDir = IO.Path.Combine(IO.Path.GetTempPath(), "garvtest" & Process.GetCurrentProcess.Id)
        IO.Directory.CreateDirectory(WorkDir)
        common.sCommand = " dbmode=3 dbcon='http://127.0.0.2:9/XmlSvr.aspx' uid=tester SMSG=2 WRK=" & WorkDir
        common.sysInit()
    End Sub

    '工作目錄下的檔名
    Public Function WorkFile(name As String) As String
        Return IO.Path.Combine(WorkDir, name)
    End Function
End Module
