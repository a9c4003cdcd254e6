' Wraps WinINet FTP calls and an ICMP echo behind methods that return only success or failure.
' FtpConnect opens an internet session and an FTP connection and keeps both handles in private
' fields. The directory change, rename, delete, transfer and search methods all act on that
' connection, and FtpDisconnect closes both handles. FtpModeSet belongs before FtpConnect, because
' the connect call reads the passive bit of the stored mode. A file search hands the caller a
' handle: FtpFindFile starts it, FtpFindNext advances it and FtpFindEnd closes it, while Ping
' opens its own ICMP handle for each attempt.
Option Explicit On
Imports System.Runtime.InteropServices

Class clsNetwork

    ' =========== TCP/IP関数用定義
    Private Const WAITTIME As Short = 100
    ''' <summary>
    ''' Retry limit for FtpConnect. The loop gives up only once its counter exceeds this value, so
    ''' at most ten connect attempts are made.
    ''' </summary>
    Private Const RETRY As Short = 8
    Private Const MAX_PATH As Short = 260
    Private Const INTERNET_OPEN_TYPE_PRECONFIG As Short = 0
    Private Const INTERNET_OPEN_TYPE_DIRECT As Short = 1
    Private Const INTERNET_INVALID_PORT_NUMBER As Short = 0
    Private Const INTERNET_DEFAULT_FTP_PORT As Short = 21
    Private Const INTERNET_SERVICE_FTP As Short = 1
    Private Const INTERNET_FLAG_PASSIVE As Integer = &H8000000 '/* used for FTP connections */
    ''' <summary>
    ''' Shares no bit with INTERNET_FLAG_PASSIVE, so masking a RELOAD mode with the passive flag in
    ''' FtpConnect gives 0 and the connection is made in active mode.
    ''' </summary>
    Private Const INTERNET_FLAG_RELOAD As Integer = &H80000000
    Private Const FTP_TRANSFER_TYPE_ASCII As Integer = &H1
    ''' <summary>
    ''' FtpFileRecv and FtpFileSend use binary transfer, so files are copied byte for byte with no
    ''' line-ending conversion.
    ''' </summary>
    Private Const FTP_TRANSFER_TYPE_BINARY As Integer = &H2
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const INFINITE As Integer = &HFFFF  ' Infinite timeout

    ' Ping用定数
    Private Const IP_SUCCESS As Integer = 0
    ''' <summary>
    ''' IcmpSendEcho status codes are offsets from this base. Ping tests only for status 0 and
    ''' treats any other status as a miss.
    ''' </summary>
    Private Const IP_STATUS_BASE As Integer = 11000
    Private Const IP_BUF_TOO_SMALL As Integer = (IP_STATUS_BASE + 1)
    Private Const IP_DEST_NET_UNREACHABLE As Integer = (IP_STATUS_BASE + 2)
    Private Const IP_DEST_HOST_UNREACHABLE As Integer = (IP_STATUS_BASE + 3)
    Private Const IP_DEST_PROT_UNREACHABLE As Integer = (IP_STATUS_BASE + 4)
    Private Const IP_DEST_PORT_UNREACHABLE As Integer = (IP_STATUS_BASE + 5)
    Private Const IP_NO_RESOURCES As Integer = (IP_STATUS_BASE + 6)
    Private Const IP_BAD_OPTION As Integer = (IP_STATUS_BASE + 7)
    Private Const IP_HW_ERROR As Integer = (IP_STATUS_BASE + 8)
    Private Const IP_PACKET_TOO_BIG As Integer = (IP_STATUS_BASE + 9)
    Private Const IP_REQ_TIMED_OUT As Integer = (IP_STATUS_BASE + 10)
    Private Const IP_BAD_REQ As Integer = (IP_STATUS_BASE + 11)
    Private Const IP_BAD_ROUTE As Integer = (IP_STATUS_BASE + 12)
    Private Const IP_TTL_EXPIRED_TRANSIT As Integer = (IP_STATUS_BASE + 13)
    Private Const IP_TTL_EXPIRED_REASSEM As Integer = (IP_STATUS_BASE + 14)
    Private Const IP_PARAM_PROBLEM As Integer = (IP_STATUS_BASE + 15)
    Private Const IP_SOURCE_QUENCH As Integer = (IP_STATUS_BASE + 16)
    Private Const IP_OPTION_TOO_BIG As Integer = (IP_STATUS_BASE + 17)
    Private Const IP_BAD_DESTINATION As Integer = (IP_STATUS_BASE + 18)
    Private Const IP_ADDR_DELETED As Integer = (IP_STATUS_BASE + 19)
    Private Const IP_SPEC_MTU_CHANGE As Integer = (IP_STATUS_BASE + 20)
    Private Const IP_MTU_CHANGE As Integer = (IP_STATUS_BASE + 21)
    Private Const IP_UNLOAD As Integer = (IP_STATUS_BASE + 22)
    Private Const IP_ADDR_ADDED As Integer = (IP_STATUS_BASE + 23)
    Private Const IP_GENERAL_FAILURE As Integer = (IP_STATUS_BASE + 50)
    Private Const MAX_IP_STATUS As Integer = IP_STATUS_BASE + 50
    Private Const IP_PENDING As Integer = (IP_STATUS_BASE + 255)
    Private Const PING_TIMEOUT As Integer = 500
    Private Const WS_VERSION_REQD As Integer = &H101
    Private Const MIN_SOCKETS_REQD As Integer = 1
    Private Const SOCKET_ERROR As Integer = -1
    Private Const INADDR_NONE As Integer = &HFFFFFFFF
    Private Const MAX_WSADescription As Integer = 256
    Private Const MAX_WSASYSStatus As Integer = 128

    ' ========== TCP/IP関数用構造体
    Private Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    ''' <summary>
    ''' Filled by FtpFindFirstFile and InternetFindNextFile. The ByValTStr attributes make the
    ''' marshaler copy the fixed-width name buffers into strings.
    ''' </summary>
    Private Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' FtpFindFile and FtpFindNext hand this field back as the found name.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> Public cFileName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternate As String
    End Structure

    Private Structure ICMP_OPTIONS ' Used in Ping
        Dim Ttl As Byte
        Dim Tos As Byte
        Dim Flags As Byte
        Dim OptionsSize As Byte
        Dim OptionsData As Integer
    End Structure

    ''' <summary>
    ''' Reply buffer for IcmpSendEcho. Ping passes the Len of this structure as the buffer size and
    ''' reads only status.
    ''' </summary>
    Private Structure ICMP_ECHO_REPLY
        Dim Address As Integer
        Dim status As Integer
        Dim RoundTripTime As Integer
        Dim DataSize As Integer
        Dim DataPointer As Integer
        Dim Options As ICMP_OPTIONS
        <VBFixedString(250), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=250)> Public Data() As Char
    End Structure


    ' ------------ Win32 API --------------
    Private Declare Sub Sleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' The ANSI entry point is used, so server names, paths and credentials in this class are
    ''' passed as ANSI strings.
    ''' </summary>
    Private Declare Function InternetOpen _
        Lib "wininet.dll" Alias "InternetOpenA" ( _
            ByVal lpszAgent As String, _
            ByVal dwAccessType As Integer, _
            ByRef lpszProxyName As String, _
            ByRef lpszProxyBypass As String, _
            ByVal dwFlags As Integer _
            ) As Integer
    Private Declare Function InternetCloseHandle _
        Lib "wininet.dll" ( _
            ByVal hInet As Integer _
            ) As Short
    Private Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" ( _
            ByVal hInternetSession As Integer, _
            ByVal sServerName As String, _
            ByVal nServerPort As Short, _
            ByVal sUsername As String, _
            ByVal sPassword As String, _
            ByVal lService As Integer, _
            ByVal lFlags As Integer, _
            ByVal lContext As Integer _
            ) As Integer

    Private Declare Function FtpSetCurrentDirectory Lib "wininet.dll" Alias "FtpSetCurrentDirectoryA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszDirectory As String _
        ) As Integer

    Private Declare Function FtpRenameFile Lib "wininet.dll" Alias "FtpRenameFileA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszExisting As String, _
        ByVal lpszNew As String _
        ) As Integer

    ''' <summary>
    ''' Declared as Boolean, so FtpFileDelete can return its result directly.
    ''' </summary>
    Private Declare Function FtpDeleteFile Lib "wininet.dll" Alias "FtpDeleteFileA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszFileName As String _
        ) As Boolean

    Private Declare Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszRemoteFile As String, _
        ByVal lpszNewFile As String, _
        ByVal fFailIfExists As Integer, _
        ByVal dwFlagsAndAttributes As Integer, _
        ByVal dwFlags As Integer, _
        ByVal dwContext As Integer _
        ) As Integer
    Private Declare Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszLocalFile As String, _
        ByVal lpszNewRemoteFile As String, _
        ByVal dwFlags As Integer, _
        ByVal dwContext As Integer _
        ) As Integer
    Private Declare Function FtpFindFirstFile Lib "wininet.dll" Alias "FtpFindFirstFileA" ( _
        ByVal hFtpSession As Integer, _
        ByVal lpszSearchFile As String, _
        ByRef lpFindFileData As WIN32_FIND_DATA, _
        ByVal dwFlags As Integer, _
        ByVal dwContent As Integer _
        ) As Integer
    Private Declare Function InternetFindNextFile Lib "wininet.dll" Alias "InternetFindNextFileA" ( _
        ByVal hConnect As Integer, _
        ByRef lpFindFileData As WIN32_FIND_DATA _
        ) As Integer
    ''' <summary>
    ''' Parses a dotted numeric address only and does no host name lookup.
    ''' </summary>
    Private Declare Function inet_addr Lib "wsock32" ( _
        ByVal s As String _
        ) As Integer
    Private Declare Function IcmpCreateFile Lib "icmp.dll" () As Integer
    Private Declare Function IcmpCloseHandle Lib "icmp.dll" (ByVal IcmpHandle As Integer) As Integer
    ''' <summary>
    ''' Returns the number of replies stored in the buffer, so zero means no reply arrived within
    ''' the timeout.
    ''' </summary>
    Private Declare Function IcmpSendEcho Lib "icmp.dll" ( _
        ByVal IcmpHandle As Integer, _
        ByVal DestinationAddress As Integer, _
        ByVal RequestData As String, _
        ByVal RequestSize As Integer, _
        ByVal RequestOptions As Integer, _
        ByRef ReplyBuffer As ICMP_ECHO_REPLY, _
        ByVal ReplySize As Integer, _
        ByVal Timeout As Integer _
        ) As Integer

    ' =================== END API ============

    ' ==================== private変数
    Private PlNetHandle As Integer
    ''' <summary>
    ''' Connection handle used by every FTP operation method. FtpConnect sets it, and it stays
    ''' nonzero only after a successful connect.
    ''' </summary>
    Private PlFtpHandle As Integer
    ''' <summary>
    ''' Holds a WinINet flag value, not the 0 or 1 passed to FtpModeSet.
    ''' </summary>
    Private PlFtpMode As Integer


    ''' <summary>
    ''' 1 selects passive; 0 and any other value select RELOAD. Until this is called the mode is 0.
    ''' The value is passed to FtpFindFirstFile in FtpFindFile and GetFtpFileSize, and its passive
    ''' bit to InternetConnect in FtpConnect.
    ''' </summary>
    Public Sub FtpModeSet(ByVal aiMode As Short)

        Select Case aiMode
        Case 0 : PlFtpMode = INTERNET_FLAG_RELOAD
        Case 1 : PlFtpMode = INTERNET_FLAG_PASSIVE
        Case Else : PlFtpMode = INTERNET_FLAG_RELOAD
        End Select

    End Sub

    ''' <summary>
    ''' Sends up to four echo requests, each carrying the four-byte text TEST with a one-second
    ''' timeout. Returns True at the first reply whose status is success.
    ''' </summary>
    Public Function Ping(ByVal asSvIP As String) As Boolean
        Dim tICMP_ECHO_REPLY As ICMP_ECHO_REPLY
        Dim liLoop As Short
        Dim liFlg As Short
        Dim llAddr As Integer
        Dim llHandle As Integer
        Dim llReturn As Integer
        Dim lsBin As String

        Ping = False
        llAddr = inet_addr(asSvIP)
        lsBin = "TEST"
        liFlg = 0
        For liLoop = 1 To 4
            ' A new ICMP handle is opened and closed around each attempt, so no handle outlives a
            ' pass of the loop.
            llHandle = IcmpCreateFile
            llReturn = IcmpSendEcho(llHandle, llAddr, lsBin, Len(lsBin), 0, tICMP_ECHO_REPLY, Len(tICMP_ECHO_REPLY), 1000)
            Call IcmpCloseHandle(llHandle)
            ' Both the reply count and the reply status must pass. A reply that arrives with a
            ' failed status still counts as a miss, and the loop tries again.
            If (llReturn <> 0) And (tICMP_ECHO_REPLY.status = 0) Then
                Ping = True
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' Opens a direct session with no proxy, then tries to connect to port 21 until it succeeds or
    ''' the retry limit passes. On success both handles stay in the fields for the other methods.
    ''' </summary>
    Public Function FtpConnect(ByVal asSvIP As String, ByVal asUsr As String, ByVal asPwd As String) As Boolean
        Dim liRtn As Short
        Dim liLoop As Short

        FtpConnect = False
        PlNetHandle = InternetOpen(vbNullString, INTERNET_OPEN_TYPE_DIRECT, vbNullString, vbNullString, 0)

        If PlNetHandle = 0 Then
            Exit Function
        End If

        liLoop = 0
        While True
            ' Lets the window process messages between the blocking connect attempts.
            System.Windows.Forms.Application.DoEvents()
            ' Only the passive bit of the stored mode reaches the connect flags: mode 1 gives
            ' &H8000000, and mode 0 gives 0.
            PlFtpHandle = InternetConnect(PlNetHandle, asSvIP, INTERNET_DEFAULT_FTP_PORT, asUsr, asPwd, INTERNET_SERVICE_FTP, PlFtpMode And INTERNET_FLAG_PASSIVE, 0)
            ' Trace: attempts run with liLoop at 0 through 9. A failure at 9 exceeds RETRY (8) and
            ' ends the loop, which makes ten attempts.
            If PlFtpHandle = 0 And liLoop > RETRY Then
                ' The session opened above is closed, so a failed connect leaves no handle.
                liRtn = InternetCloseHandle(PlNetHandle)
                PlNetHandle = 0
                Exit Function
            End If
            If PlFtpHandle <> 0 Then
                Exit While
            End If
            liLoop += 1
        End While

        FtpConnect = True

    End Function

    ''' <summary>
    ''' Closes the FTP handle before the session handle that owns it and skips any handle that is
    ''' zero. Returns True whatever the close calls report.
    ''' </summary>
    Public Function FtpDisconnect() As Boolean
        Dim liRtn As Integer

        FtpDisconnect = False

        If PlFtpHandle <> 0 Then
            liRtn = InternetCloseHandle(PlFtpHandle)
        End If

        If PlNetHandle <> 0 Then
            liRtn = InternetCloseHandle(PlNetHandle)
        End If

        FtpDisconnect = True

    End Function

    ''' <summary>
    ''' Sets the server's current directory for this connection, so later relative names in rename,
    ''' delete, transfer and search resolve against it.
    ''' </summary>
    Public Function FtpDirChange(ByVal asSvDir As String) As Boolean
        Dim liRtn As Integer

        FtpDirChange = False
        liRtn = FtpSetCurrentDirectory(PlFtpHandle, asSvDir)
        If liRtn = 0 Then
            Exit Function
        End If

        FtpDirChange = True
    End Function

    Public Function FtpFileRename(ByVal asSvName As String, ByVal asReName As String) As Boolean
        Dim liRtn As Integer

        FtpFileRename = False
        liRtn = FtpRenameFile(PlFtpHandle, asSvName, asReName)
        If liRtn = 0 Then
            Exit Function
        End If
        FtpFileRename = True
    End Function

    ''' <summary>
    ''' Passes the API's Boolean result straight back to the caller.
    ''' </summary>
    Public Function FtpFileDelete(ByVal asFileName As String) As Boolean
        FtpFileDelete = FtpDeleteFile(PlFtpHandle, asFileName)
    End Function

    ''' <summary>
    ''' Downloads in binary mode. fFailIfExists is 0, so an existing local file at asFilePath is
    ''' overwritten.
    ''' </summary>
    Public Function FtpFileRecv(ByVal asRecvName As String, ByVal asFilePath As String) As Boolean
        Dim liRtn As Integer
        FtpFileRecv = False
        liRtn = FtpGetFile(PlFtpHandle, asRecvName, asFilePath, 0, 0, FTP_TRANSFER_TYPE_BINARY, 0)
        If liRtn = 0 Then
            ' The message loop runs on both outcomes, so the window catches up after the blocking
            ' transfer.
            System.Windows.Forms.Application.DoEvents()
            Exit Function
        End If
        System.Windows.Forms.Application.DoEvents()
        FtpFileRecv = True
    End Function

    ''' <summary>
    ''' Uploads the local file under the given remote name in binary mode. Returns False when the
    ''' API reports failure.
    ''' </summary>
    Public Function FtpFileSend(ByVal asFilePath As String, ByVal asSendName As String) As Boolean
        Dim liRtn As Integer
        FtpFileSend = False
        liRtn = FtpPutFile(PlFtpHandle, asFilePath, asSendName, FTP_TRANSFER_TYPE_BINARY, 1)
        If liRtn = 0 Then
            System.Windows.Forms.Application.DoEvents()
            Exit Function
        End If
        System.Windows.Forms.Application.DoEvents()
        FtpFileSend = True
    End Function

    ''' <summary>
    ''' Starts a server search for a name or wildcard pattern and returns the first match's name
    ''' together with the search handle. The caller passes that handle to FtpFindNext and must close
    ''' it with FtpFindEnd.
    ''' </summary>
    Public Function FtpFindFile(ByVal asFindFile As String, ByRef rlHnd As Integer, ByRef rsFileName As String) As Boolean
        Dim llHnd As Integer
        Dim lsFileName As WIN32_FIND_DATA

        FtpFindFile = False
        ' The stored mode value is passed whole as the search flags, so RELOAD or PASSIVE also
        ' applies to the listing.
        llHnd = FtpFindFirstFile(PlFtpHandle, asFindFile, lsFileName, PlFtpMode, 0)

        If llHnd = 0 Then
            Exit Function
        End If

        rsFileName = lsFileName.cFileName
        rlHnd = llHnd

        FtpFindFile = True

    End Function

    ''' <summary>
    ''' Advances the search that FtpFindFile started. False means there is no further match or an
    ''' error occurred, and in that case rsFileName is left unchanged.
    ''' </summary>
    Public Function FtpFindNext(ByVal alHnd As Integer, ByRef rsFileName As String) As Boolean
        Dim llHnd As Integer
        Dim lsFileName As WIN32_FIND_DATA

        FtpFindNext = False
        llHnd = InternetFindNextFile(alHnd, lsFileName)

        If llHnd = 0 Then
            Exit Function
        End If

        rsFileName = lsFileName.cFileName

        FtpFindNext = True

    End Function

    ''' <summary>
    ''' Closes a search handle. This call is still needed after FtpFindNext returns False, because
    ''' FtpFindNext never releases the handle.
    ''' </summary>
    Public Function FtpFindEnd(ByVal alHnd As Integer) As Boolean
        Dim llHnd As Integer
        FtpFindEnd = False
        llHnd = InternetCloseHandle(alHnd)
        If llHnd = 0 Then
            Exit Function
        End If

        FtpFindEnd = True
    End Function

    ''' <summary>
    ''' Looks up a single file with a short-lived search and reports its size from the first match,
    ''' then closes that search.
    ''' </summary>
    Public Function GetFtpFileSize(ByVal asFileName As String, ByRef rlSize As Integer) As Boolean
        Dim sdata As WIN32_FIND_DATA
        Dim llHandle As Integer
        Dim llBet As Integer

        GetFtpFileSize = False
        'ファイル検索
        llHandle = FtpFindFirstFile(PlFtpHandle, asFileName, sdata, PlFtpMode, 0)
        If llHandle = 0 Then
            Exit Function
        End If
        ' The size comes from the low 32-bit half of the find data. It is set before the close, so
        ' rlSize is already filled even when the close fails and the method returns False.
        rlSize = sdata.nFileSizeLow

        'FIND CLOSE
        llBet = InternetCloseHandle(llHandle)
        If llBet = 0 Then
            Exit Function
        End If

        GetFtpFileSize = True
    End Function

    ''' <summary>
    ''' Cuts a string at its first null character. Trace: "ab" &amp; Chr(0) &amp; "x" gives position
    ''' 3, so liWrk is 2 and the result is "ab". A string with no null gives liWrk -1, and one
    ''' starting with a null gives 0; both return an empty string.
    ''' </summary>
    Private Function GetFtpFileName(ByVal asFileName As String) As String
        Dim liWrk As Integer

        liWrk = InStr(1, asFileName, Chr(0)) - 1
        If liWrk > 0 Then
            GetFtpFileName = Left(asFileName, liWrk)
            Exit Function
        End If
        GetFtpFileName = ""
    End Function

End Class
