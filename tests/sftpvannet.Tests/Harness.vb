Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text

''' <summary>
''' The center's SFTP server for the tests: a real OpenSSH sshd on 127.0.0.1 at a free port, chrooted
''' to a root-owned folder that holds /&lt;UserID&gt;/... and /kyotsu/.... Needs root, like the CI run.
''' </summary>
Public Class TestServer
    Implements IDisposable

    Public Const Root As String = "/srv/sftpvannet-test"
    Public ReadOnly Port As Integer
    Private ReadOnly Sshd As Process

    Public Sub New()
        Dim lsConf As String = Path.Combine(Path.GetTempPath(), "sftpvannet-sshd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsConf)
        Sh("mkdir -p /run/sshd " & Root & "/kyotsu/info && chmod 755 /srv " & Root & " && chmod 1777 " & Root & "/kyotsu/info")
        Sh("ssh-keygen -q -t ed25519 -N '' -f " & lsConf & "/host_key")
        Dim lxListener As New TcpListener(IPAddress.Loopback, 0)
        lxListener.Start()
        Port = CType(lxListener.LocalEndpoint, IPEndPoint).Port
        lxListener.Stop()
        File.WriteAllText(lsConf & "/sshd_config", String.Join(vbLf, {
            "ListenAddress 127.0.0.1", "Port " & Port, "HostKey " & lsConf & "/host_key",
            "PidFile " & lsConf & "/sshd.pid", "PasswordAuthentication yes", "UsePAM no",
            "Subsystem sftp internal-sftp", "ForceCommand internal-sftp", "ChrootDirectory " & Root}) & vbLf)
        Sshd = Process.Start(New ProcessStartInfo("/usr/sbin/sshd", "-D -f " & lsConf & "/sshd_config") With {.UseShellExecute = False})
        For liTry As Integer = 1 To 100
            Try
                Using lxClient As New TcpClient("127.0.0.1", Port)
                    ' PuTTY's cache takes this server's host key once, as its administrator accepts it.
                    Sh("echo y | psftp -P " & Port & " -l x -pw x -b /dev/null 127.0.0.1 >/dev/null 2>&1; true")
                    Exit Sub
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New InvalidOperationException("sshd did not start on port " & Port)
    End Sub

    ''' <summary>A user whose password is the stand-in's (ID then sub code), with empty folders under /ID/.</summary>
    Public Sub User(ByVal asID As String, ByVal ParamArray asFolders() As String)
        UserWithSub(asID, "0", asFolders)
    End Sub

    Public Sub UserWithSub(ByVal asID As String, ByVal asSubCD As String, ByVal ParamArray asFolders() As String)
        Sh("id -u " & asID & " >/dev/null 2>&1 || useradd --badname -M -d / -s /usr/sbin/nologin " & asID)
        Sh("echo " & asID & ":" & asID & asSubCD & " | chpasswd")
        Sh("rm -rf " & Root & "/" & asID & " " & Root & "/kyotsu/info/VAN_INFO_" & asID & ".txt && mkdir -p " & Root & "/" & asID)
        For Each lsFolder In asFolders
            Sh("mkdir -p " & Root & "/" & asID & "/" & lsFolder)
        Next
        Sh("chown -R " & asID & ": " & Root & "/" & asID)
    End Sub

    ''' <summary>A folder under the chroot that the program only reads from (made afresh).</summary>
    Public Sub Folder(ByVal asPath As String)
        Sh("rm -rf " & Root & asPath & " && mkdir -p " & Root & asPath)
    End Sub

    Public Sub Put(ByVal asPath As String, ByVal asText As String)
        File.WriteAllText(Root & asPath, asText)
    End Sub

    Public Function Read(ByVal asPath As String) As String
        Return File.ReadAllText(Root & asPath)
    End Function

    ''' <summary>The file names in a server folder, sorted.</summary>
    Public Function Names(ByVal asPath As String) As String()
        Return Directory.GetFiles(Root & asPath).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    Public Shared Sub Sh(ByVal asCommand As String)
        Dim lxProc = Process.Start(New ProcessStartInfo("/bin/sh", "-c """ & asCommand.Replace("""", "\""") & """") With {.UseShellExecute = False})
        lxProc.WaitForExit()
        If lxProc.ExitCode <> 0 Then Throw New InvalidOperationException("failed: " & asCommand)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Sshd.HasExited Then Sshd.Kill()
    End Sub

End Class

<CollectionDefinition("sftp")>
Public Class SftpCollection
    Implements ICollectionFixture(Of TestServer)
End Class

''' <summary>
''' A copy of the built program in a folder of its own, with its ini, sftp and log folders, started
''' as the README starts it; Data is a folder for the INI's local folders.
''' </summary>
Public Class App

    Public Const KouCD As String = "123456"
    Public Const TenCD As String = "001"
    Public Const UserID As String = "12345001"

    Public ReadOnly Dir As String
    Public ReadOnly Data As String
    Private ReadOnly Srv As TestServer

    Public Sub New(ByVal axSrv As TestServer)
        Srv = axSrv
        Dim lsBase As String = Path.Combine(Path.GetTempPath(), "sftpvannet-" & Guid.NewGuid().ToString("N"))
        Dir = lsBase & "/app"
        Data = lsBase & "/data"
        Directory.CreateDirectory(Data)
        For Each lsFolder In {"ini", "sftp", "log"}
            Directory.CreateDirectory(Dir & "/" & lsFolder)
        Next
        For Each lsFile In Directory.GetFiles(Meta("Repo") & "src/bin/" & Meta("Configuration"))
            File.Copy(lsFile, Dir & "/" & Path.GetFileName(lsFile))
        Next
        TestServer.Sh("chmod +x " & Dir & "/PSFTP.exe")
    End Sub

    Private Shared Function Meta(ByVal asKey As String) As String
        Return GetType(App).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = asKey).Value
    End Function

    ''' <summary>A new folder under Data, returned with a trailing separator.</summary>
    Public Function Folder(ByVal asName As String) As String
        Directory.CreateDirectory(Data & "/" & asName)
        Return Data & "/" & asName & "/"
    End Function

    ''' <summary>
    ''' INI text from "SECTION.KEY=value" entries over the defaults: this machine's server and the
    ''' retail codes KouCD and TenCD. An entry with no "=" value removes that key.
    ''' </summary>
    Public Function Ini(ByVal ParamArray asEntries() As String) As String
        Dim lxKeys As New List(Of String) From {"CONNECT.SFTPURL=127.0.0.1", "CONNECT.PORTNO=" & Srv.Port, "SDNCD.KOUCD=" & KouCD, "SDNCD.TENCD=" & TenCD}
        For Each lsEntry In asEntries
            lxKeys.RemoveAll(Function(k) k.Split("="c)(0) = lsEntry.Split("="c)(0))
            If lsEntry.Contains("=") Then lxKeys.Add(lsEntry)
        Next
        Dim lxText As New StringBuilder
        For Each lxSection In lxKeys.GroupBy(Function(k) k.Split("."c)(0))
            lxText.Append("[" & lxSection.Key & "]" & vbLf)
            For Each lsKey In lxSection
                lxText.Append(lsKey.Substring(lsKey.IndexOf("."c) + 1) & vbLf)
            Next
        Next
        Return lxText.ToString()
    End Function

    ''' <summary>Writes ini/zaiko.ini, runs the program and returns CONNECT.TXT without its CRLF.</summary>
    Public Function Run(ByVal asIni As String, Optional ByVal asArgs As String = "", Optional ByVal asIniName As String = "zaiko.ini") As String
        File.WriteAllText(Dir & "/ini/" & asIniName, asIni)
        Return Start(asArgs)
    End Function

    Public Function Start(Optional ByVal asArgs As String = "") As String
        Dim lxInfo As New ProcessStartInfo("xvfb-run", "-a mono " & Dir & "/sftpvannet.exe " & asArgs) With {.UseShellExecute = False, .WorkingDirectory = Dir}
        lxInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        lxInfo.EnvironmentVariables("LANG") = "ja_JP.UTF-8"
        lxInfo.EnvironmentVariables("PATH") = Meta("Repo") & "stubs:" & Environment.GetEnvironmentVariable("PATH")
        Using lxProc = Process.Start(lxInfo)
            If Not lxProc.WaitForExit(300000) Then lxProc.Kill()
        End Using
        Return Encoding.GetEncoding(932).GetString(File.ReadAllBytes(Dir & "/CONNECT.TXT")).TrimEnd(ControlChars.Cr, ControlChars.Lf)
    End Function

End Class
