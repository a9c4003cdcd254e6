''' <summary>Start-up rules and error paths, each through the program run as a process.</summary>
<Collection("sftp")>
Public Class StartupTests

    Private Const U As String = App.UserID
    ''' <summary>
    ''' Every INI error expects this whole line, so each case below is told apart only by the
    ''' setting it breaks.
    ''' </summary>
    Private Const NG_INI As String = "NG,エラーNo.02:INIファイルの設定に誤りがあります。通信処理が起動できませんでした。"
    Private ReadOnly Srv As TestServer
    Private ReadOnly Prog As App
    Private ReadOnly Recv As String

    Public Sub New(ByVal axSrv As TestServer)
        Srv = axSrv
        Prog = New App(Srv)
        Recv = Prog.Folder("recv")
    End Sub

    Private Function Receive(ByVal ParamArray asEntries() As String) As String
        ' This builds a valid receive INI without running it. Entries given here replace or remove
        ' its keys.
        Return Prog.Ini({"FTP.PROC_ID=卸納品", "FTP.TARGET_DIR=" & Recv}.Concat(asEntries).ToArray())
    End Function

    <Fact>
    Public Sub IniChoice_NamedOtcOrZaiko()
        Srv.User(U, "send")
        ' Each case is "arguments=INI file expected to be read". Only that INI is valid, and the
        ' others carry the rejected PROC_ID "未定", so "OK," proves which one was chosen.
        ' "OTHER.INI" is found for "other.ini" under MONO_IOMAP=all.
        For Each lsCase In {"INI:other.ini=OTHER.INI", "OTC=otc.ini", "=zaiko.ini"}
            Dim lsArgs As String = lsCase.Split("="c)(0)
            For Each lsIni In {"OTHER.INI", "otc.ini", "zaiko.ini"}
                File.WriteAllText(Prog.Dir & "/ini/" & lsIni, If(lsIni = lsCase.Split("="c)(1), Receive(), Receive("FTP.PROC_ID=未定")))
            Next

            Assert.Equal("OK,", Prog.Start(lsArgs))
        Next
    End Sub

    <Fact>
    Public Sub IniChecks_RejectBadSettings()
        ' In order, the cases are: a 5-digit KOUCD, a missing PROC_ID, an unknown PROC_ID, a
        ' wholesale job whose TARGET_CD lacks the second code, and a TARGET_DIR that does not
        ' exist.
        Assert.Equal(NG_INI, Prog.Run(Receive("SDNCD.KOUCD=12345")))
        Assert.Equal(NG_INI, Prog.Run(Receive("FTP.PROC_ID")))
        Assert.Equal(NG_INI, Prog.Run(Receive("FTP.PROC_ID=未定")))
        Assert.Equal(NG_INI, Prog.Run(Receive("FTP.PROC_ID=発注受信", "FTP.TARGET_CD=70001")))
        Assert.Equal(NG_INI, Prog.Run(Receive("FTP.TARGET_DIR=" & Prog.Data & "/none/")))
    End Sub

    <Fact>
    Public Sub MissingWorkFolderOrPasswordIssuer_EndNgEvenOverAnEarlierOk()
        ' An earlier "OK," is written first, so the NG result shows the file is rewritten.
        File.WriteAllText(Prog.Dir & "/CONNECT.TXT", "OK," & vbCrLf)
        Directory.Delete(Prog.Dir & "/sftp")
        Assert.StartsWith("NG,エラーNo.01:通信処理作業フォルダがありませんでした。", Prog.Run(Receive()))

        Directory.CreateDirectory(Prog.Dir & "/sftp")
        ' Removing SDNVANCom.dll makes the run end with No.34.
        File.Delete(Prog.Dir & "/SDNVANCom.dll")
        Assert.StartsWith("NG,エラーNo.34:パスワード発行用ファイルが見つかりません。", Prog.Run(Receive()))
    End Sub

    <Fact>
    Public Sub UnreachableServer_EndsNo06AfterTheRetries()
        Dim lxListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lxListener.Start()
        Dim liPort As Integer = CType(lxListener.LocalEndpoint, Net.IPEndPoint).Port
        ' The port is released before the run, so nothing listens on it and each attempt fails.
        lxListener.Stop()

        Assert.Equal("NG,エラーNo.06:センタへ接続できませんでした。", Prog.Run(Receive("CONNECT.PORTNO=" & liPort)))
        ' The log must show the fifth failed attempt before the run gives up.
        Assert.Contains("[DirCommand]SFTP接続に失敗しました( 5回目)", File.ReadAllText(Prog.Dir & "/log/sftpvannet.log"))
    End Sub

    <Fact>
    Public Sub HostKeyNotInTheCache_EndsNo06AndTakesNothing()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/22A.123456001.000001.dat", "first")

        Assert.Equal("NG,エラーNo.06:センタへ接続できませんでした。", Prog.Run(Receive("CONNECT.SFTPURL=localhost")))
        Assert.Empty(Directory.GetFiles(Recv))
    End Sub

    <Fact>
    Public Sub SendSizeNotAMultipleOfItsRecord_EndsNo20AndSendsNothing()
        Srv.User(U, "otc")
        Dim lsSend As String = Prog.Folder("send")
        File.WriteAllText(lsSend & "otc.dat", "0123456789")

        ' 10 characters is not a multiple of HATYU=7, and the message gives the expected record
        ' length.
        Assert.Equal("NG,エラーNo.20:発注データファイルのレコード長が違います。規定レコード長:7",
                     Prog.Run(Prog.Ini("FTP.PROC_ID=OTC送信", "FTP.TARGET_DIR=" & lsSend, "FTP.TARGET_FILE=otc.dat", "FIXSIZE.HATYU=7")))

        Assert.Empty(Srv.Names("/" & U & "/otc"))
        ' The rejected file is kept locally and nothing reaches the server.
        Assert.True(File.Exists(lsSend & "otc.dat"))
    End Sub

End Class
