''' <summary>The receive jobs, each run as a process against the test server.</summary>
<Collection("sftp")>
Public Class ReceiveTests

    ''' <summary>
    ''' Both the SFTP login and the heartbeat file use this user ID, while the file names carry
    ''' KouCD then TenCD ("123456001"), which the INI defaults supply.
    ''' </summary>
    Private Const U As String = App.UserID
    ''' <summary>
    ''' This and NEW_DATE are the date-file contents. A job that checks dates is expected to take a
    ''' file only when the server's date is newer than the local one, and then to copy the server's
    ''' date to the local file.
    ''' </summary>
    Private Const OLD_DATE As String = "2026/01/01 00:00:00"
    Private Const NEW_DATE As String = "2026/12/01 00:00:00"
    Private ReadOnly Srv As TestServer
    Private ReadOnly Prog As App
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh App copy and an empty
    ''' Recv folder, while Srv is the one sshd shared by the "sftp" collection.
    ''' </summary>
    Private ReadOnly Recv As String

    Public Sub New(ByVal axSrv As TestServer)
        Srv = axSrv
        Prog = New App(Srv)
        Recv = Prog.Folder("recv")
    End Sub

    Private Function Run(ByVal asProcID As String, ByVal ParamArray asEntries() As String) As String
        ' PROC_ID and TARGET_DIR come first, so a later entry with the same key replaces them,
        ' because Ini removes earlier keys of that name. The result is CONNECT.TXT's text without
        ' its trailing line break, e.g. "OK,".
        Return Prog.Run(Prog.Ini({"FTP.PROC_ID=" & asProcID, "FTP.TARGET_DIR=" & Recv}.Concat(asEntries).ToArray()))
    End Function

    ''' <summary>The received files in TARGET_DIR, as name=content, sorted.</summary>
    Private Function Received() As String()
        ' Sorting by ordinal order makes the array comparable to a literal, whatever order the
        ' folder listing gives.
        Return Directory.GetFiles(Recv).Select(Function(f) Path.GetFileName(f) & "=" & File.ReadAllText(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Private Function Heartbeat(ByVal asID As String) As Boolean
        ' User deletes VAN_INFO_<ID>.txt first, so the file exists only if this run wrote it.
        Return File.Exists(TestServer.Root & "/kyotsu/info/VAN_INFO_" & asID & ".txt")
    End Function

    <Fact>
    Public Sub OroshiNohin_TakesDeliveryFilesAsCsvAndMarksThemOnTheServer()
        ' User wipes /U and recreates it with only "send", so files from another test cannot leak
        ' in.
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/22A.123456001.000001.dat", "first")
        Srv.Put("/" & U & "/send/22B.123456001.000002.dat", "second!")

        Assert.Equal("OK,", Run("卸納品"))

        ' Each name drops its dots and turns .dat into .csv: "22A.123456001.000001.dat" becomes
        ' "22A123456001000001.csv".
        Assert.Equal({"22A123456001000001.csv=first", "22B123456001000002.csv=second!"}, Received())
        ' On the server, each taken file is renamed with a "-SV" suffix rather than deleted.
        Assert.Equal({"22A.123456001.000001.dat-SV", "22B.123456001.000002.dat-SV"}, Srv.Names("/" & U & "/send"))
        Assert.True(Heartbeat(U))
    End Sub

    <Fact>
    Public Sub ZaikoKyoyu_TakesStockFileAndNewerRecommendationsLeavingTheServerAsItWas()
        Srv.User(U, "kyoyu")
        Srv.Put("/" & U & "/kyoyu/123456001KYOYU.tmp.Z", "stock")
        Srv.Put("/" & U & "/kyoyu/SUISYOU.date", NEW_DATE)
        Srv.Put("/" & U & "/kyoyu/999SUISYOU.tmp.Z", "recommended")
        Dim lsDates As String = Prog.Folder("dates")
        File.WriteAllText(lsDates & "SUISYOU.date", OLD_DATE)

        ' RCV_DATE_DIR holds the local copy of SUISYOU.date, which is OLD_DATE, against the
        ' server's NEW_DATE.
        Assert.Equal("OK,", Run("在庫共有受信", "DIRSET.RCV_DATE_DIR=" & lsDates))

        ' SUISYOU.date itself is not placed in TARGET_DIR. Only the stock file and the
        ' recommendation archive arrive.
        Assert.Equal({"123456001KYOYU.tmp.Z=stock", "999SUISYOU.tmp.Z=recommended"}, Received())
        Assert.Equal(NEW_DATE, File.ReadAllText(lsDates & "SUISYOU.date"))
        ' Unlike OroshiNohin, this job renames nothing, so the server listing is unchanged.
        Assert.Equal({"123456001KYOYU.tmp.Z", "999SUISYOU.tmp.Z", "SUISYOU.date"}, Srv.Names("/" & U & "/kyoyu"))
    End Sub

    <Fact>
    Public Sub Mother_TakesNewerMotherDataIntoTheExeFolderDate()
        Srv.User(U)
        ' /kyotsu/mother sits outside the user's folder, so User does not reset it. Folder makes
        ' it afresh, owned by root, for reading only.
        Srv.Folder("/kyotsu/mother")
        Srv.Put("/kyotsu/mother/999999001MOTHR.date", NEW_DATE)
        Srv.Put("/kyotsu/mother/999999001MOTHR.tmp.Z", "mother")
        ' For this job the local date file lives in the program's own folder, not in RCV_DATE_DIR.
        File.WriteAllText(Prog.Dir & "/999999001MOTHR.date", OLD_DATE)

        Assert.Equal("OK,", Run("マザー受信"))

        Assert.Equal({"999999001MOTHR.tmp.Z=mother"}, Received())
        Assert.Equal(NEW_DATE, File.ReadAllText(Prog.Dir & "/999999001MOTHR.date"))
    End Sub

    <Fact>
    Public Sub SougoRenkei_TakesTargetFilePatternUnderServerNames()
        Srv.User(U, "etc")
        Srv.Put("/" & U & "/etc/RENKEI01.dat", "r1")
        Srv.Put("/" & U & "/etc/RENKEI02.dat", "r2")

        ' TARGET_FILE is a wildcard, and the files keep their server names, with no .csv
        ' conversion.
        Assert.Equal("OK,", Run("相互連携受信", "FTP.TARGET_FILE=RENKEI*.dat"))

        Assert.Equal({"RENKEI01.dat=r1", "RENKEI02.dat=r2"}, Received())
        Assert.Equal({"RENKEI01.dat-SV", "RENKEI02.dat-SV"}, Srv.Names("/" & U & "/etc"))
    End Sub

    <Fact>
    Public Sub DenKoubai_TakesOrderSlipsForThisStore()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/2201.123456001.999998.dat", "slip1")
        Srv.Put("/" & U & "/send/2202.123456001.999998.dat", "slip2")

        Assert.Equal("OK,", Run("受注伝票受信購買"))

        ' Same joining as OroshiNohin, here for the 999998 slips of store 123456001.
        Assert.Equal({"2201123456001999998.csv=slip1", "2202123456001999998.csv=slip2"}, Received())
        Assert.Equal({"2201.123456001.999998.dat-SV", "2202.123456001.999998.dat-SV"}, Srv.Names("/" & U & "/send"))
    End Sub

    <Fact>
    Public Sub Barter_TakesBarterSlips()
        Srv.User(U, "barter")
        Srv.Put("/" & U & "/barter/2201.777777001.999998.dat", "b1")
        Srv.Put("/" & U & "/barter/2202.888888001.999998.dat", "b2")

        Assert.Equal("OK,", Run("バーター伝票受信"))

        ' Both files are taken although their retail codes differ from KouCD/TenCD, so this job
        ' does not filter on that code.
        Assert.Equal({"2201777777001999998.csv=b1", "2202888888001999998.csv=b2"}, Received())
        Assert.Equal({"2201.777777001.999998.dat-SV", "2202.888888001.999998.dat-SV"}, Srv.Names("/" & U & "/barter"))
    End Sub

    <Fact>
    Public Sub NohinKoubai_TakesDeliveriesByPositionButNotOrderSlips()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/2220261201120000.123456001.000001.dat", "n1")
        Srv.Put("/" & U & "/send/2220261201120001.123456001.000002.dat", "n2")
        ' The third part 999998 marks this file as an order slip, which this job must leave alone.
        ' The first part is 16 characters long here, against 3 in OroshiNohin.
        Srv.Put("/" & U & "/send/2220261201120002.123456001.999998.dat", "slip")

        Assert.Equal("OK,", Run("卸納品購買"))

        Assert.Equal({"2220261201120000123456001000001.csv=n1", "2220261201120001123456001000002.csv=n2"}, Received())
        ' The slip keeps its name without "-SV", showing it was neither taken nor marked.
        Assert.Equal({"2220261201120000.123456001.000001.dat-SV", "2220261201120001.123456001.000002.dat-SV",
                      "2220261201120002.123456001.999998.dat"}, Srv.Names("/" & U & "/send"))
    End Sub

    <Fact>
    Public Sub OTC_TakesOrdersOfThisRetailer()
        Srv.User(U, "otc")
        Srv.Put("/" & U & "/otc/1123456001.HATYU.1201120000.dat", "o1")
        ' Both names hold KouCD 123456 after the leading "1", but their store codes differ (001,
        ' 002), and both are expected.
        Srv.Put("/" & U & "/otc/1123456002.HATYU.1201120001.dat", "o2")

        Assert.Equal("OK,", Run("OTC受信"))

        Assert.Equal({"1123456001HATYU1201120000.csv=o1", "1123456002HATYU1201120001.csv=o2"}, Received())
        Assert.Equal({"1123456001.HATYU.1201120000.dat-SV", "1123456002.HATYU.1201120001.dat-SV"}, Srv.Names("/" & U & "/otc"))
    End Sub

    <Fact>
    Public Sub WholesaleReceives_TakeTheirOwnPrefixForTheWholesaler()
        ' Each entry pairs a job with the server prefix it takes. The other prefix, XXXXX, must be
        ' left alone by every job.
        For Each lsJob In {"発注受信=JUCHU", "H発注受信=JUCHU", "H検品受信=KENPN", "H支払受信=SIHAR", "支払受信=SIHAR",
                           "H返品受信=HENPN", "商品受信=SYOHN", "受領受信=JURYO"}
            Dim lsProcID As String = lsJob.Split("="c)(0)
            Dim lsPrefix As String = lsJob.Split("="c)(1)
            ' Running User on each pass wipes /70001, so the previous job's "-SV" file is gone.
            ' Recv is emptied by hand because Prog lasts across passes.
            Srv.User("70001", "send")
            Srv.Put("/70001/send/" & lsPrefix & ".2201.800.000001.dat", lsProcID)
            Srv.Put("/70001/send/XXXXX.2201.800.000001.dat", "other")
            For Each lsFile In Directory.GetFiles(Recv)
                File.Delete(lsFile)
            Next

            ' TARGET_CD gives two codes: the login user (70001, password "700010") and the code
            ' "800" that appears in the file names.
            Assert.Equal("OK,", Run(lsProcID, "FTP.TARGET_CD=70001,800"))

            ' The prefix and its dot are dropped but the other dots stay:
            ' "JUCHU.2201.800.000001.dat" becomes "2201.800.000001.csv".
            Assert.Equal({"2201.800.000001.csv=" & lsProcID}, Received())
            Assert.Equal({lsPrefix & ".2201.800.000001.dat-SV", "XXXXX.2201.800.000001.dat"}, Srv.Names("/70001/send"))
        Next
    End Sub

    <Fact>
    Public Sub Taiin_TakesDischargeArchives()
        Srv.User(U, "dock")
        Srv.Put("/" & U & "/dock/123456001A.snd.tar", "t1")
        Srv.Put("/" & U & "/dock/123456001B.snd.tar", "t2")

        Assert.Equal("OK,", Run("退院"))

        Assert.Equal({"123456001A.snd.tar=t1", "123456001B.snd.tar=t2"}, Received())
        Assert.Equal({"123456001A.snd.tar-SV", "123456001B.snd.tar-SV"}, Srv.Names("/" & U & "/dock"))
    End Sub

    <Fact>
    Public Sub VersionUp_TakesNewerVersionOfTheDlVersion()
        Srv.User(U)
        ' CONNECT.DLVER names the server folder /kyotsu/newver/<DLVER> that is read.
        Srv.Folder("/kyotsu/newver/V100")
        Srv.Put("/kyotsu/newver/V100/NewVersion.date", NEW_DATE)
        Srv.Put("/kyotsu/newver/V100/NewVersion.tar", "version")
        Dim lsDates As String = Prog.Folder("dates")
        File.WriteAllText(lsDates & "NewVersion.date", OLD_DATE)

        Assert.Equal("OK,", Run("バージョンアップ", "CONNECT.DLVER=V100", "DIRSET.RCV_DATE_DIR=" & lsDates))

        Assert.Equal({"NewVersion.tar=version"}, Received())
        Assert.Equal(NEW_DATE, File.ReadAllText(lsDates & "NewVersion.date"))

        ' The archive is deleted so that any second download would show up in Received.
        File.Delete(Recv & "NewVersion.tar")
        Assert.Equal("OK,", Run("バージョンアップ", "CONNECT.DLVER=V100", "DIRSET.RCV_DATE_DIR=" & lsDates))
        ' The local date now equals the server's NEW_DATE, and an equal date does not count as
        ' newer, so nothing is taken.
        Assert.Empty(Received())
    End Sub

    <Fact>
    Public Sub Backup_TakesBackupsLeavingTheServerAsItWas()
        Srv.User(U, "backup")
        Srv.Put("/" & U & "/backup/123456001.tar", "backup")
        Srv.Put("/" & U & "/backup/123456001old.tar", "older")

        Assert.Equal("OK,", Run("バックアップ受信"))

        Assert.Equal({"123456001.tar=backup", "123456001old.tar=older"}, Received())
        ' Backups are copied without the "-SV" rename.
        Assert.Equal({"123456001.tar", "123456001old.tar"}, Srv.Names("/" & U & "/backup"))
    End Sub

    <Fact>
    Public Sub HonbuRenkei_TakesOnlyStoresWithNewerDates()
        Srv.User(U, "honbu")
        For Each lsStore In {"123456002", "123456003"}
            Srv.Put("/" & U & "/honbu/" & lsStore & ".date", NEW_DATE)
            Srv.Put("/" & U & "/honbu/" & lsStore & ".tar", "store " & lsStore)
        Next
        Dim lsDates As String = Prog.Folder("dates")
        File.WriteAllText(lsDates & "123456002.date", OLD_DATE)
        ' Store 002 is older locally and is taken. Store 003 equals the server and is skipped.
        File.WriteAllText(lsDates & "123456003.date", NEW_DATE)

        Assert.Equal("OK,", Run("本部連携受信", "FTP.TARGET_CD=123456002,123456003", "DIRSET.RCV_DATE_DIR=" & lsDates))

        ' The .date files are not placed in TARGET_DIR. Only the chosen store's tar arrives.
        Assert.Equal({"123456002.tar=store 123456002"}, Received())
        Assert.Equal(NEW_DATE, File.ReadAllText(lsDates & "123456002.date"))
    End Sub

    <Fact>
    Public Sub HonbuRenkeiOverLan_CopiesNewerStoresFromTheSharedFolder()
        Srv.User(U)
        Dim lsShared As String = Prog.Folder("shared")
        Dim lsDates As String = Prog.Folder("dates")
        For Each lsStore In {"123456002", "123456003"}
            File.WriteAllText(lsShared & lsStore & ".date", NEW_DATE)
            File.WriteAllText(lsShared & lsStore & ".tar", "store " & lsStore)
        Next
        ' Store 002 has no local date file at all, and it is still expected to be copied, so a
        ' missing date counts as older.
        File.WriteAllText(lsDates & "123456003.date", NEW_DATE)

        ' With LAN_CONNECT=LAN, RCV_SV points the job at a local folder in place of the server.
        Assert.Equal("OK,", Run("本部連携受信", "CONNECT.LAN_CONNECT=LAN", "FTP.TARGET_CD=123456002,123456003",
                                "DIRSET.RCV_SV=" & lsShared, "DIRSET.RCV_DATE_DIR=" & lsDates))

        Assert.Equal({"123456002.tar=store 123456002"}, Received())
        Assert.Equal(NEW_DATE, File.ReadAllText(lsDates & "123456002.date"))
    End Sub

    <Fact>
    Public Sub Haisin_TakesEachCodesDeliveriesAsItsOwnUserWithoutHeartbeat()
        ' Each user's password is its ID followed by the sub code, e.g. "123450021".
        Srv.UserWithSub("12345002", "1", "dock")
        Srv.UserWithSub("12345003", "2", "dock")
        Srv.Put("/12345002/dock/123456002.rcv.tar", "to 2")
        Srv.Put("/12345003/dock/123456003.rcv.tar", "to 3")
        ' This run of User deletes the default user's VAN_INFO, so the heartbeat check below
        ' depends on this run alone.
        Srv.User(U)

        ' Each 10-character code is a 9-digit store code followed by the sub code: "1234560021"
        ' gives store 123456002 with sub code 1.
        Assert.Equal("OK,", Run("配信ファイル受信", "FTP.TARGET_CD=1234560021,1234560032"))

        Assert.Equal({"123456002.rcv.tar=to 2", "123456003.rcv.tar=to 3"}, Received())
        ' The taken file stays under its own name, with no "-SV" rename.
        Assert.Equal({"123456002.rcv.tar"}, Srv.Names("/12345002/dock"))
        ' The non-short-circuit Or checks both users, so neither may get a heartbeat file.
        Assert.False(Heartbeat(U) Or Heartbeat("12345002"))
    End Sub

    <Fact>
    Public Sub Mivirex_TakesItsFilesUnderServerNames()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/01A.123456001.999999.dat", "m1")
        Srv.Put("/" & U & "/send/01B.123456001.999999.dat", "m2")

        Assert.Equal("OK,", Run("大倉受信"))

        ' Unlike the 999998 slips, these 999999 files keep their server names, with no .csv
        ' conversion.
        Assert.Equal({"01A.123456001.999999.dat=m1", "01B.123456001.999999.dat=m2"}, Received())
        Assert.Equal({"01A.123456001.999999.dat-SV", "01B.123456001.999999.dat-SV"}, Srv.Names("/" & U & "/send"))
    End Sub

    <Fact>
    Public Sub Coop_TakesEveryFileNotYetTaken()
        Srv.User(U, "send")
        Srv.Put("/" & U & "/send/a.xml", "c1")
        Srv.Put("/" & U & "/send/b.xml", "c2")
        ' A name ending in "-SV" counts as already taken, so it is skipped and not renamed a
        ' second time.
        Srv.Put("/" & U & "/send/old.xml-SV", "taken")

        Assert.Equal("OK,", Run("コープ受信"))

        Assert.Equal({"a.xml=c1", "b.xml=c2"}, Received())
        Assert.Equal({"a.xml-SV", "b.xml-SV", "old.xml-SV"}, Srv.Names("/" & U & "/send"))
    End Sub

End Class
