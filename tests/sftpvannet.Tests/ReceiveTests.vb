''' <summary>The receive jobs, each run as a process against the test server.</summary>
<Collection("sftp")>
Public Class ReceiveTests

    Private Const U As String = App.UserID
    Private ReadOnly Srv As TestServer

    Public Sub New(ByVal axSrv As TestServer)
        Srv = axSrv
    End Sub

    <Fact>
    Public Sub OroshiNohin_TakesDeliveryFilesAsCsvAndMarksThemOnTheServer()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/22A.123456001.000001.dat", "first")
        Srv.Put("/" & U & "/send/22B.123456001.000002.dat", "second!")
        Dim lxApp As New App(Srv)
        Dim lsRecv As String = lxApp.Folder("recv")

        Assert.Equal("OK,", lxApp.Run(lxApp.Ini("FTP.PROC_ID=卸納品", "FTP.TARGET_DIR=" & lsRecv)))

        Assert.Equal("first", File.ReadAllText(lsRecv & "22A123456001000001.csv"))
        Assert.Equal("second!", File.ReadAllText(lsRecv & "22B123456001000002.csv"))
        Assert.Equal({"22A.123456001.000001.dat-SV", "22B.123456001.000002.dat-SV"}, Srv.Names("/" & U & "/send"))
        Assert.Equal({"VAN_INFO_" & U & ".txt"}, Srv.Names("/kyotsu/info").Where(Function(f) f.Contains(U)).ToArray())
    End Sub

End Class
