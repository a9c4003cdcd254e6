Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>The send jobs, each run as a process against the test server.</summary>
<Collection("sftp")>
Public Class SendTests

    Private Const U As String = App.UserID
    Private ReadOnly Srv As TestServer
    Private ReadOnly Prog As App
    ''' <summary>
    ''' This is the local folder that holds the file each job sends. An empty folder afterwards
    ''' means the source was deleted.
    ''' </summary>
    Private ReadOnly Send As String

    Public Sub New(ByVal axSrv As TestServer)
        Srv = axSrv
        Prog = New App(Srv)
        Send = Prog.Folder("send")
    End Sub

    Private Function Run(ByVal asProcID As String, ByVal asFile As String, ByVal ParamArray asEntries() As String) As String
        ' TARGET_FILE names the local file, or a wildcard, to send. Later entries override the
        ' first three keys.
        Return Prog.Run(Prog.Ini({"FTP.PROC_ID=" & asProcID, "FTP.TARGET_DIR=" & Send, "FTP.TARGET_FILE=" & asFile}.Concat(asEntries).ToArray()))
    End Function

    ''' <summary>The server folder as name=content, sorted, with the one name that matches asPattern shown as the pattern.</summary>
    Private Function Sent(ByVal asFolder As String, Optional ByVal asPattern As String = "") As String()
        ' The names come from Names, already sorted. A name that fully matches the anchored regex
        ' is shown as the pattern text itself, so a timestamped name such as
        ' "1123456001.HATYU.1201120000.dat" compares equal to "1123456001\.HATYU\.\d{10}\.dat".
        Return Srv.Names(asFolder).Select(Function(f) If(asPattern <> "" AndAlso Regex.IsMatch(f, "^" & asPattern & "$"), asPattern, f) & "=" & Srv.Read(asFolder & "/" & f)).ToArray()
    End Function

    Private Function Local() As String()
        ' The order is left unsorted, so each assertion on it expects at most one name.
        Return Directory.GetFiles(Send).Select(Function(f) Path.GetFileName(f)).ToArray()
    End Function

    <Fact>
    Public Sub OroshiHachu_SendsOrderAndHeartbeatCarriesTheKakuteiMark()
        ' The heartbeat is expected to carry "sftpvannet.exe Ver:" followed by this FileVersion.
        Dim lsVersion As String = FileVersionInfo.GetVersionInfo(Prog.Dir & "/sftpvannet.exe").FileVersion
        For Each lsFlag In {"0", "1"}
            ' User runs on each pass, wiping recv and the heartbeat file, so the second pass sees
            ' only its own output.
            Srv.User(U, "recv")
            ' 20 characters with HATYU=10 make two whole records, and the size must be a multiple
            ' of the record length.
            File.WriteAllText(Send & "order.dat", "0123456789ABCDEFGHIJ")

            Assert.Equal("OK,", Run("卸発注", "order.dat", "FTP.KAKUTEIFLG=" & lsFlag, "FIXSIZE.HATYU=10",
                                    "CONNECT.DLVER=D2026", "CONNECT.DLVER_HONBU=H2026"))

            ' With KAKUTEIFLG=1, a "2" follows HATYU: "1123456001.HATYU2.<10 digits>.dat".
            Dim lsName As String = "1123456001\.HATYU" & If(lsFlag = "0", "", "2") & "\.\d{10}\.dat"
            Assert.Equal({lsName & "=0123456789ABCDEFGHIJ"}, Sent("/" & U & "/recv", lsName))
            Assert.Empty(Local())
            ' The heartbeat is read as code page 932 (Shift_JIS) and split on tabs. Only the
            ' fields from the fifth on are checked.
            Dim lsInfo() As String = Encoding.GetEncoding(932).GetString(File.ReadAllBytes(TestServer.Root & "/kyotsu/info/VAN_INFO_" & U & ".txt")).Split(ControlChars.Tab)
            ' In order: DLVER, program version, the kakutei mark (empty when the flag is 0),
            ' "ERR", DLVER_HONBU, and a trailing empty field.
            Assert.Equal({"D2026", "sftpvannet.exe Ver:" & lsVersion, If(lsFlag = "0", "", "KakuteiFlagON"), "ERR", "H2026", ""}, lsInfo.Skip(4).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub IdoAndKowakeHachu_SendTransferSlips()
        For Each lsProcID In {"分譲送信", "小分発注"}
            Srv.User(U, "recv")
            File.WriteAllText(Send & "ido.dat", "ABCDEF")

            ' "ABCDEF" with IDO=3 is two records, and both jobs produce the same IDO name.
            Assert.Equal("OK,", Run(lsProcID, "ido.dat", "FIXSIZE.IDO=3"))

            Assert.Equal({"2123456001\.IDO\.\d{10}\.dat=ABCDEF"}, Sent("/" & U & "/recv", "2123456001\.IDO\.\d{10}\.dat"))
            Assert.Empty(Local())
        Next
    End Sub

    <Fact>
    Public Sub ZaikoKyoyu_ReplacesTheStoresStockFile()
        Srv.User(U, "kyoyu")
        Srv.Put("/" & U & "/kyoyu/123456001.dat", "old stock")
        Srv.Put("/" & U & "/kyoyu/123456002.dat", "other store")
        File.WriteAllText(Send & "stock.dat", "new stock")

        Assert.Equal("OK,", Run("在庫共有送信", "stock.dat"))

        ' Only this store's file, 123456001.dat, is overwritten. Another store's file stays as it
        ' was.
        Assert.Equal({"123456001.dat=new stock", "123456002.dat=other store"}, Sent("/" & U & "/kyoyu"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub SougoRenkei_ReplacesTheFileUnderItsOwnName()
        Srv.User(U, "etc")
        Srv.Put("/" & U & "/etc/RENKEI.dat", "old")
        File.WriteAllText(Send & "RENKEI.dat", "new")

        Assert.Equal("OK,", Run("相互連携送信", "RENKEI.dat"))

        Assert.Equal({"RENKEI.dat=new"}, Sent("/" & U & "/etc"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub HonbuRenkei_ReplacesStoreArchiveAndItsDate()
        Srv.User(U, "honbu")
        Srv.Put("/" & U & "/honbu/123456001.tar", "old")
        Srv.Put("/" & U & "/honbu/123456001.date", "2000/01/01 00:00:00")
        File.WriteAllText(Send & "honbu.tar", "store archive")

        Assert.Equal("OK,", Run("本部連携", "honbu.tar"))

        ' The date file is expected to hold the send time as yyyy/MM/dd HH:mm:ss followed by CRLF,
        ' replacing the old 2000 date.
        Dim lsDate As String = "\d{4}/\d\d/\d\d \d\d:\d\d:\d\d" & vbCrLf
        Assert.Equal({"123456001.date", "123456001.tar"}, Srv.Names("/" & U & "/honbu"))
        Assert.Matches("^" & lsDate & "$", Srv.Read("/" & U & "/honbu/123456001.date"))
        Assert.Equal("store archive", Srv.Read("/" & U & "/honbu/123456001.tar"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub HonbuRenkeiOverLan_CopiesArchiveAndDateToTheSharedFolder()
        Srv.User(U)
        Dim lsShared As String = Prog.Folder("shared")
        File.WriteAllText(lsShared & "123456001.tar", "old")
        File.WriteAllText(Send & "honbu.tar", "store archive")

        Assert.Equal("OK,", Run("本部連携", "honbu.tar", "CONNECT.LAN_CONNECT=LAN", "DIRSET.SND_SV=" & lsShared))

        Assert.Equal({"123456001.date", "123456001.tar"}, Directory.GetFiles(lsShared).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Equal("store archive", File.ReadAllText(lsShared & "123456001.tar"))
        ' Over LAN, the source tar is removed but a "123456001.txt" is left in the send folder,
        ' unlike the SFTP path.
        Assert.Equal({"123456001.txt"}, Local())
    End Sub

    <Fact>
    Public Sub OTC_SendsOrder()
        Srv.User(U, "otc")
        File.WriteAllText(Send & "otc.dat", "otc order")

        Assert.Equal("OK,", Run("OTC送信", "otc.dat"))

        Assert.Equal({"1123456001\.HATYU\.\d{10}\.dat=otc order"}, Sent("/" & U & "/otc", "1123456001\.HATYU\.\d{10}\.dat"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Nohin_SendsDeliveryAsTheWholesaler()
        Srv.User("70001", "recv")
        File.WriteAllText(Send & "nohin.dat", "ABCDEF")

        ' The job logs in as 70001, and "800" from TARGET_CD appears in the name "NOHIN.22<14
        ' digits>.800.dat". "ABCDEF" over NOHN=3 is two records.
        Assert.Equal("OK,", Run("納品送信", "nohin.dat", "FTP.TARGET_CD=70001,800", "FIXSIZE.NOHN=3"))

        Assert.Equal({"NOHIN\.22\d{14}\.800\.dat=ABCDEF"}, Sent("/70001/recv", "NOHIN\.22\d{14}\.800\.dat"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Keppin_SendsShortagesAsTheWholesaler()
        Srv.User("70001", "recv")
        File.WriteAllText(Send & "keppin.dat", "ABCD")

        ' "ABCD" with KEPPIN=2 is two records.
        Assert.Equal("OK,", Run("H欠品送信", "keppin.dat", "FTP.TARGET_CD=70001,800", "FIXSIZE.KEPPIN=2"))

        Assert.Equal({"2800000\.KEPP\.\d{10}\.dat=ABCD"}, Sent("/70001/recv", "2800000\.KEPP\.\d{10}\.dat"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Nyuin_ReplacesTheAdmissionArchive()
        Srv.User(U, "dock")
        Srv.Put("/" & U & "/dock/123456001.rcv.tar", "old")
        File.WriteAllText(Send & "nyuin.tar", "admission")

        Assert.Equal("OK,", Run("入院", "nyuin.tar"))

        ' The admission archive overwrites <store>.rcv.tar, the name this program's delivery
        ' receive takes.
        Assert.Equal({"123456001.rcv.tar=admission"}, Sent("/" & U & "/dock"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Backup_ReplacesTheBackup()
        Srv.User(U, "backup")
        Srv.Put("/" & U & "/backup/123456001.tar", "old")
        File.WriteAllText(Send & "backup.tar", "backup")

        Assert.Equal("OK,", Run("バックアップ", "backup.tar"))

        Assert.Equal({"123456001.tar=backup"}, Sent("/" & U & "/backup"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Haisin_SendsToEachCodesUserWithoutHeartbeat()
        Srv.UserWithSub("12345002", "1", "dock")
        Srv.UserWithSub("12345003", "2", "dock")
        ' After the send, this taken copy is gone from 12345002's dock, leaving only the new
        ' <store>.snd.tar.
        Srv.Put("/12345002/dock/123456002.snd.tar-SV", "taken")
        Srv.User(U)
        File.WriteAllText(Send & "haisin.tar", "delivery")

        Assert.Equal("OK,", Run("配信ファイル送信", "haisin.tar", "FTP.TARGET_CD=1234560021,1234560032"))

        Assert.Equal({"123456002.snd.tar=delivery"}, Sent("/12345002/dock"))
        Assert.Equal({"123456003.snd.tar=delivery"}, Sent("/12345003/dock"))
        Assert.Empty(Local())
        ' The filter "1234500" also matches the default user 12345001, so no user here may get a
        ' heartbeat. User reset each of them first.
        Assert.Empty(Srv.Names("/kyotsu/info").Where(Function(f) f.Contains("1234500")))

        ' With every code skipped for its length nothing is sent, and the file is kept.
        File.WriteAllText(Send & "haisin.tar", "delivery")
        ' "123456002" has 9 characters and "12345600321" has 11, so both codes are skipped, yet
        ' the run still ends "OK,".
        Assert.Equal("OK,", Run("配信ファイル送信", "haisin.tar", "FTP.TARGET_CD=123456002,12345600321"))
        Assert.Equal({"haisin.tar"}, Local())
    End Sub

    <Fact>
    Public Sub Verup_SendsVersionAndItsDate()
        Srv.User(U)
        Srv.Folder("/kyotsu/newver/V200")
        ' Folder leaves the version folder owned by root. Giving it to U lets the program write
        ' there under its chroot.
        TestServer.Sh("chown " & U & ": " & TestServer.Root & "/kyotsu/newver/V200")
        Srv.Put("/kyotsu/newver/V200/NewVersion.tar", "old")
        File.WriteAllText(Send & "new.tar", "version 200")

        ' Here TARGET_CD names the version folder, and the job writes NewVersion.tar plus a fresh
        ' NewVersion.date.
        Assert.Equal("OK,", Run("バージョンアップ送信", "new.tar", "FTP.TARGET_CD=V200"))

        Assert.Equal({"NewVersion.date", "NewVersion.tar"}, Srv.Names("/kyotsu/newver/V200"))
        Assert.Equal("version 200", Srv.Read("/kyotsu/newver/V200/NewVersion.tar"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Mivirex_SendsTimestampedFile()
        Srv.User(U, "recv")
        File.WriteAllText(Send & "m.dat", "mivirex")

        Assert.Equal("OK,", Run("大倉送信", "m.dat"))

        ' "r" plus KouCD/TenCD, a 14-digit timestamp, then .dat.
        Assert.Equal({"r123456001\.\d{14}\.dat=mivirex"}, Sent("/" & U & "/recv", "r123456001\.\d{14}\.dat"))
        Assert.Empty(Local())
    End Sub

    <Fact>
    Public Sub Coop_SendsEveryMatchUnderItsOwnNameButNotTakenOnes()
        Srv.User(U, "recv")
        File.WriteAllText(Send & "a.xml", "c1")
        File.WriteAllText(Send & "b.xml", "c2")
        ' "*.xml" matches this file too, but a name holding "-SV" is skipped and stays in the
        ' folder.
        File.WriteAllText(Send & "old-SV.xml", "taken")

        Assert.Equal("OK,", Run("コープ送信", "*.xml"))

        Assert.Equal({"a.xml=c1", "b.xml=c2"}, Sent("/" & U & "/recv"))
        Assert.Equal({"old-SV.xml"}, Local())
    End Sub

End Class
