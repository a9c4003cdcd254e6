' Drives the PSFTP command-line client to upload, download, list, rename and delete files on an
' SFTP server, with one batch session per operation. Each public command writes a batch file into
' the work directory set by SetWorkDir and runs it through NetCommand. While the shared status
' file PSFTPRET.txt is absent, it relaunches up to five times, then reads that file for NG or OK.
' Listing runs redirect PSFTP's console output into FileSize.txt, which the CreateFileList
' functions parse into rows of split2 fields that GetCommand later consumes. Errors are logged and
' reported through the global Gs_ErrMsg, which the PROC_ERR blocks only fill when no earlier step
' has.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The work directory is the only instance state; connection settings, paths and the error text are
''' globals (Gs_SysPath, Gs_INI_*, Gs_ConnUrl, Gs_ErrMsg) read or written directly.
''' </summary>
Friend Class clsSftp
    ''' <summary>
    ''' Batch file names, each created in Ps_WorkDir. FILE_NET_DIR is written by both DirCommand and
    ''' RenCommand_DirRetry, and RenCommand copies it into the log folder on later verification
    ''' passes.
    ''' </summary>
    Private Const FILE_NET_GET As String = "get.txt"                                    'SFTPコマンドファイル（GET用）
    Private Const FILE_NET_PUT As String = "put.txt"                                    'SFTPコマンドファイル（PUT用）
    Private Const FILE_NET_DIR As String = "dir.txt"                                    'SFTPコマンドファイル（DIR用）
    Private Const FILE_NET_REN As String = "ren.txt"                                    'SFTPコマンドファイル（REN用）
    Private Const FILE_NET_DEL As String = "del.txt"                                    'SFTPコマンドファイル（DEL用）
    ''' <summary>
    ''' Bounds both the launch loop of every command and RenCommand's verification loop. Each failed
    ''' launch is followed by a one-second Sleep, so a server that never connects costs five PSFTP
    ''' launches and five seconds of waiting.
    ''' </summary>
    Private Const MAX_RETRY As Integer = 5                                              'リトライ数
    ''' <summary>
    ''' Ends with a backslash once SetWorkDir has run. Every command, status and list file path is
    ''' this string plus a bare file name, so SetWorkDir must be called before any command.
    ''' </summary>
    Private Ps_WorkDir As String

    ''' <summary>
    ''' Win32 Sleep blocks the calling thread for the given milliseconds without pumping window
    ''' messages; the commands use it for the one-second pause between launch attempts.
    ''' </summary>
    <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)>
    Private Shared Sub Sleep(ByVal dwMilliseconds As Integer)
    End Sub

    ''' <summary>
    ''' Appends a backslash only when one is missing: C:\work becomes C:\work\ and C:\work\ stays as
    ''' it is. An empty argument yields a lone backslash.
    ''' </summary>
    Public Sub SetWorkDir(ByRef asWorkDir As String)
        Ps_WorkDir = asWorkDir & IIf(Right(asWorkDir, 1) = "\", "", "\")

    End Sub

    Public Function GetWorkDir() As String
        GetWorkDir = Ps_WorkDir
    End Function

    ''' <summary>
    ''' Rereads the settings through Gf_ReadIni on each call, then joins at most the first five
    ''' characters of Gs_INI_KouCD with Gs_INI_TenCD. For example, ABCDEFG and 12 give ABCDE12, and
    ''' a shorter KouCD is used whole.
    ''' </summary>
    Private Function GetUserID() As String
        '設定ファイルの読込
        Gf_ReadIni()

        GetUserID = Mid(Gs_INI_KouCD, 1, 5) & Gs_INI_TenCD

    End Function

    ''' <summary>
    ''' Builds a single cmd /c command line for PSFTP.exe in Gs_SysPath and runs it hidden through
    ''' xFILE.WaitShell. It returns True only when WaitShell returns 0. Whether the SFTP commands
    ''' themselves worked is judged by the callers from the status file, not here. asCmdFile is the
    ''' batch script path, and obUseList sends PSFTP's console output into FileSize.txt.
    ''' </summary>
    Private Function NetCommand(ByRef asCmdFile As String, Optional ByRef obUseList As Boolean = False) As Boolean
        Dim lsCmdLine As String
        Dim lsFileLst As String
        Dim liRet As Integer

        NetCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("NetCommand", "処理開始")

        Dim lsErr As String
        Dim lsErrKBN As String

        lsErrKBN = ""
        lsErr = ""
        '-sshb:SSH2用の実行コマンド
        lsCmdLine = "cmd /c " & Gs_SysPath & "\PSFTP.exe"
        'ポートNO
        If Gs_INI_PortNo <> "" Then
            ' Port and session options are added only when their settings are non-empty; otherwise
            ' PSFTP's defaults or the loaded session's values apply.
            lsCmdLine = lsCmdLine & " -P " & Gs_INI_PortNo
        End If
        'セッション
        If Gs_INI_Session <> "" Then
            lsCmdLine = lsCmdLine & " -load " & Gs_INI_Session
        End If
        'ユーザーID
        lsCmdLine = lsCmdLine & " -l " & Gs_UserID
        'パスワード
        lsCmdLine = lsCmdLine & " -pw " & Gs_Password
        'SSH2の接続
        lsCmdLine = lsCmdLine & " -2"
        'IPv6無効
        lsCmdLine = lsCmdLine & " -4"
        'BATCHモードの指定
        lsCmdLine = lsCmdLine & " -b " & asCmdFile
        'SFTP接続先のURL
        lsCmdLine = lsCmdLine & " " & Gs_ConnUrl
        'ホスト鍵がキャッシュにない・異なる場合は接続を中止(No.txtは空行=Return)
        lsCmdLine = lsCmdLine & " < " & Gs_SysPath & "\No.txt"
        'ファイル一覧取得の場合は以下を追加
        If obUseList Then
            ' Every caller that passes True writes to the same FileSize.txt, replacing the
            ' previous listing. DelCommand passes True as well, so a listing must be parsed before
            ' any later delete or rename run overwrites it.
            lsFileLst = Ps_WorkDir & "FileSize.txt"
            lsCmdLine = lsCmdLine & " > " & lsFileLst
        End If

        ' The script runs with -b. In batch mode PSFTP stops at the first command that fails, so
        ' the closing echo OK line is reached only when every cd, put, get, dir, ren or del before
        ' it succeeded.
        pf_LogOutput("NetCommand", "PSFTP.exe 起動")
        ' The result is read as 0 for a finished run, 1 for a timeout and any other value for a
        ' launch failure. Callers test the status file right after this returns, so they rely on
        ' the call not returning before PSFTP exits.
        liRet = xFILE.WaitShell(lsCmdLine, AppWinStyle.Hide)
        If liRet Then
            If liRet = 1 Then
                lsErr = "SFTP通信タイムアウト"
                ' This message is set unconditionally, so it replaces any earlier Gs_ErrMsg, and
                ' the PROC_ERR block below then keeps it.
                Gs_ErrMsg = "エラーNo.05:通信プログラム(PSFTP.exe)がタイムアウトしました。★★エグザンプル社へ連絡してください。★★"
            Else
                lsErr = "SFTP起動エラー"
                Gs_ErrMsg = "エラーNo.05:通信プログラム(PSFTP.exe)の起動時にエラーが発生しました。★★エグザンプル社へ連絡してください。★★"
            End If
            GoTo PROC_ERR
        End If
        pf_LogOutput("NetCommand", "PSFTP.exe 終了")

        pf_LogOutput("NetCommand", "処理終了")
        NetCommand = True

        On Error GoTo 0

        Exit Function

' Reached in two ways: by a runtime error, with Err.Number set, or by the GoTo above, with
' Err.Number 0 and lsErr set. The generic error 21 text is written only when no message is
' pending.
PROC_ERR:
        If Err.Number Then
            pf_LogOutput("NetCommand", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("NetCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:通信プログラム起動処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:通信プログラム起動処理にてエラーが発生しました。"
            End If
        End If

    End Function
    ''' <summary>
    ''' Uploads every entry of avSendFIles to asFolder in one PSFTP session. Entries are read from
    ''' index 1, so slot 0 is ignored, and each must be a "local,remote" string; without a comma,
    ''' lsTmp(1) raises an error and control lands in PROC_ERR. With abTmpFlg, the remote name
    ''' becomes xFILE.GetFileName of the remote part plus .tmp. That is the same name RenCommand
    ''' renames from when its flag is 1, so the upload can later be switched to its real name.
    ''' </summary>
    Public Function PutCommand(ByRef asFolder As String, ByRef avSendFIles As Object, ByRef abTmpFlg As Boolean) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsLocalFile As String
        Dim lsRemoteFile As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim liLoop As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String
        Dim lsTmp As Object
        Dim lsVoid As String

        PutCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("PutCommand", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String
        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        ' After a launch, the mere existence of the status file is taken as proof that the session
        ' started, so a leftover copy must be removed first. If it cannot be deleted, the call
        ' aborts with error 25.
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        lsCmdFile = Ps_WorkDir & FILE_NET_PUT
        'コマンドファイル作成
        fn = FreeFile()
        ' In Binary mode, FilePut of a String writes the characters with no length prefix, so the
        ' batch file is plain text built line by line from the CrLf-terminated strings.
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsRet = "!echo NG > " & lsStsFile & vbCrLf
        ' The NG line runs first, so the status file exists as soon as the session is up and still
        ' says NG if PSFTP stops before the closing OK line. The shell's echo keeps the space
        ' before the redirect, giving "NG " or "OK ", which is why the reader trims the line.
        FilePut(fn, lsRet)

        'ディレクトリ移動コマンド書込
        lsRet = "cd " & asFolder & vbCrLf

        FilePut(fn, lsRet)

        ' When the array holds only slot 0, UBound is 0 and the loop body never runs; the session
        ' then just changes folder, echoes OK and exits.
        For liLoop = 1 To UBound(avSendFIles)
            'ファイル情報の設定（ローカルファイル名，サーバファイル名）
            lsTmp = Split(avSendFIles(liLoop), ",")

            lsLocalFile = lsTmp(0)
            '一時処理を行った場合（正処理行う分）
            If abTmpFlg = True Then
                lsRemoteFile = xFILE.GetFileName(lsTmp(1)) & ".tmp"
            Else
                lsRemoteFile = lsTmp(1)
            End If

            'コマンド行の作成
            lsRet = "put " & lsLocalFile & " " & lsRemoteFile & vbCrLf
            FilePut(fn, lsRet)
        Next

        'PSFTP状態ファイルへ"OK"を書き込む
        lsRet = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsRet)

        'バイバイコマンド付与
        lsRet = "bye" & vbCrLf
        FilePut(fn, lsRet)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("PutCommand", "コマンドファイル作成終了")

        ' lbRtn records whether any of up to MAX_RETRY launches created the status file. If
        ' NetCommand itself fails, the call aborts at once with no retry. Only a run that never
        ' reached the first batch line, and so left no status file, is retried after a one-second
        ' pause.
        lbRtn = False


        '送信コマンドの起動
        For liRetry = 1 To MAX_RETRY
            '送信コマンドの起動
            If NetCommand(lsCmdFile) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            '#状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'ftpにて接続が確立
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("PutCommand", lsErr)
            End If
            Call Sleep(1000)
        Next

        ' After five runs without a status file, the server is treated as unreachable (error 06),
        ' and lsErr still holds the last attempt's text for the log.
        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        ' The code reads from fn after FileOpen_Retry, so the call must leave the open file number
        ' there. Only the first line is read, because both echo lines overwrite the whole file.
        pf_LogOutput("PutCommand", "SFTP状態ファイル確認")
        'ftp状態ファイルを開く
        If xFILE.FileOpen_Retry(lsStsFile, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsStsFile
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsStsFile
            ' fn is cleared so that PROC_ERR does not try to close a file number this call never
            ' opened.
            fn = 0
            GoTo PROC_ERR
        End If

        'ftp状態ファイル[1行目]読込（OK/NG)
        lsFile = LineInput(fn)

        'endifftp状態ファイルがNGの場合
        If Trim(lsFile) = "NG" Then
            ' Only the exact text NG, after trimming, counts as failure; any other first line,
            ' such as OK, is taken as success.
            lsErr = "SFTP通信の送信コマンドが失敗しました。"
            Gs_ErrMsg = "エラーNo.09:センタへのファイル送信処理が失敗しました。"
            GoTo PROC_ERR
        End If

        'ftp状態ファイルを閉じる
        FileClose(fn)
        fn = 0

        'コマンドファイルの削除
        pf_LogOutput("PutCommand", "コマンドファイル削除")
        ' The command file is removed only on success, so after a failure it stays in the work
        ' directory. A failed delete here is only logged and does not change the result.
        If File.Exists(lsCmdFile) = True Then
            If xFILE.DelFile_Retry(lsCmdFile) = False Then
                pf_LogOutput("PutCommand", "コマンドファイルが削除できませんでした。ファイル名:" & lsCmdFile)
            End If
        End If

        On Error GoTo 0

        pf_LogOutput("PutCommand", "処理終了")
        Return True

' Closes whichever file is still open, such as the status file after an NG result. It then logs
' the error and fills Gs_ErrMsg only if no earlier step set it.
PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("PutCommand", Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("PutCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:送信コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:送信コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Downloads each row of avRecvFiles, read from index 1, in one session. Each row is a field
    ''' array indexed by enmFile, the form the CreateFileList functions return. lsLocalFile actually
    ''' holds the server name, since PSFTP's get takes the remote file first. Each file is saved
    ''' into Gs_INI_TargetDir as xFILE.GetFileName of that name plus .tmp. Gs_INI_TargetDir is
    ''' joined with no separator, so it must already end with one.
    ''' </summary>
    Public Function GetCommand(ByRef asFolder As String, ByRef avRecvFiles As Object) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsLocalFile As String
        Dim lsRemoteFile As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim liLoop As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String

        GetCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("GetCommand", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String

        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        lsCmdFile = Ps_WorkDir & FILE_NET_GET
        'コマンドファイル作成
        fn = FreeFile()
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsRet = "!echo NG > " & lsStsFile & vbCrLf
        FilePut(fn, lsRet)

        'ディレクトリ移動コマンド書込
        lsRet = "cd " & asFolder & vbCrLf

        FilePut(fn, lsRet)

        For liLoop = 1 To UBound(avRecvFiles)
            lsLocalFile = avRecvFiles(liLoop)(enmFile.FileName)
            lsRemoteFile = xFILE.GetFileName(avRecvFiles(liLoop)(enmFile.FileName)) & ".tmp"

            'コマンド行の作成
            lsRet = "get " & lsLocalFile & " " & Gs_INI_TargetDir & lsRemoteFile & vbCrLf
            FilePut(fn, lsRet)
        Next

        'PSFTP状態ファイルへ"OK"を書き込む
        lsRet = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsRet)

        'バイバイコマンド付与
        lsRet = "bye" & vbCrLf
        FilePut(fn, lsRet)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("GetCommand", "コマンドファイル作成終了")

        ' The launch retries and status checks below work as in PutCommand; only the error number
        ' for an NG result differs.
        lbRtn = False


        '受信コマンドの起動
        For liRetry = 1 To MAX_RETRY
            '受信コマンドの起動
            If NetCommand(lsCmdFile) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            ' #状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'SFTP通信にてファイル取得成功
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("GetCommand", lsErr)
            End If
            Call Sleep(1000)
        Next

        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        pf_LogOutput("GetCommand", "SFTP状態ファイル確認")
        'ftp状態ファイルを開く
        If xFILE.FileOpen_Retry(lsStsFile, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsStsFile
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsStsFile
            fn = 0
            GoTo PROC_ERR
        End If

        'ftp状態ファイル[1行目]読込（OK/NG)
        lsFile = LineInput(fn)

        'endifftp状態ファイルがNGの場合
        If Trim(lsFile) = "NG" Then
            ' A failing get stops PSFTP before the OK echo, so NG means at least one listed file
            ' was not downloaded. Files fetched before that point stay in Gs_INI_TargetDir under
            ' their .tmp names.
            lsErr = "SFTP通信の受信コマンドが失敗しました。"
            Gs_ErrMsg = "エラーNo.07:センタからのファイル受信処理が失敗しました。"
            GoTo PROC_ERR
        End If

        'ftp状態ファイルを閉じる
        FileClose(fn)
        fn = 0

        'コマンドファイルの削除
        pf_LogOutput("GetCommand", "コマンドファイル削除")
        If File.Exists(lsCmdFile) = True Then
            If xFILE.DelFile_Retry(lsCmdFile) = False Then
                pf_LogOutput("GetCommand", "コマンドファイルが削除できませんでした。ファイル名:" & lsCmdFile)
            End If
        End If

        On Error GoTo 0

        pf_LogOutput("GetCommand", "処理終了")
        Return True

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("GetCommand", Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("GetCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:受信コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:受信コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Lists asFolder on the server with dir followed by asFindFIles, written unchanged, and leaves
    ''' PSFTP's console output in FileSize.txt for a CreateFileList function to parse. On success
    ''' only dir.txt is deleted; FileSize.txt is kept for the parser.
    ''' </summary>
    Public Function DirCommand(ByRef asFolder As String, ByRef asFindFIles As String) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String
        Dim lsTmp As String
        Dim lsFileLst As String

        DirCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("DirCommand", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String

        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""

        'ファイルリストが存在する場合、削除を行う。
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        ' Deleting the old listing first means a run that produces no output cannot leave an
        ' earlier listing behind to be parsed as if it were current.
        If File.Exists(lsFileLst) = True Then
            If xFILE.DelFile_Retry(lsFileLst) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsFileLst
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsFileLst
                GoTo PROC_ERR
            End If
        End If

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        'コマンドファイル作成
        lsCmdFile = Ps_WorkDir & FILE_NET_DIR
        'コマンドファイル作成
        fn = FreeFile()
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsTmp = "!echo NG > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'ディレクトリ移動コマンド書込
        lsTmp = "cd " & asFolder & vbCrLf
        FilePut(fn, lsTmp)

        'ファイル一覧コマンド書込
        lsTmp = "dir " & asFindFIles & vbCrLf
        FilePut(fn, lsTmp)

        'PSFTP状態ファイルへ"OK"を書き込む
        lsTmp = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'バイバイコマンド付与
        lsTmp = "bye" & vbCrLf
        FilePut(fn, lsTmp)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("DirCommand", "コマンドファイルの作成終了")

        ' Passing True makes each attempt overwrite FileSize.txt, so after a retry the file holds
        ' only the last attempt's output.
        lbRtn = False

        'ディレクトリ一覧取得コマンドの起動
        For liRetry = 1 To MAX_RETRY
            'ディレクトリ一覧取得コマンドの起動
            If NetCommand(lsCmdFile, True) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            '#状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'SFTP通信にてディレクトリ一覧取得成功
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("DirCommand", lsErr)
            End If
            Call Sleep(1000)
        Next

        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        pf_LogOutput("DirCommand", "SFTP状態ファイル確認")
        'ftp状態ファイルを開く
        If xFILE.FileOpen_Retry(lsStsFile, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsStsFile
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsStsFile
            fn = 0
            GoTo PROC_ERR
        End If

        'ftp状態ファイル[1行目]読込（OK/NG)
        lsFile = LineInput(fn)

        'endifftp状態ファイルがNGの場合
        If Trim(lsFile) = "NG" Then
            ' NG means cd or dir failed and PSFTP stopped before the OK line; the call then
            ' returns False, whatever FileSize.txt contains.
            lsErr = "SFTPサーバリストコマンドに失敗しました。"
            Gs_ErrMsg = "エラーNo.08:センタのファイル一覧取得処理が失敗しました。"
            GoTo PROC_ERR
        End If

        'ftp状態ファイルを閉じる
        FileClose(fn)
        fn = 0

        'コマンドファイルの削除
        If File.Exists(lsCmdFile) = True Then
            If xFILE.DelFile_Retry(lsCmdFile) = False Then
                pf_LogOutput("DirCommand", "コマンドファイルが削除できませんでした。ファイル名:" & lsCmdFile)
            End If
        End If

        On Error GoTo 0

        DirCommand = True
        pf_LogOutput("DirCommand", "処理終了")
        Return DirCommand

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("DirCommand", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("DirCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Renames one server file in asFolder, then checks the result from a fresh listing rather than
    ''' from the status file's text. Flag 0 renames the xFILE.GetFile name to that name plus -SV.
    ''' Flag 1 renames xFILE.GetFileName plus .tmp, the name PutCommand uploads with abTmpFlg, to
    ''' the xFILE.GetFile name. Success means no listed entry is named exactly like the rename
    ''' source.
    ''' </summary>
    Public Function RenCommand(ByRef asFolder As String, ByRef asRenameFiles As String, _
                               ByRef aiRenFlg As Short) As Boolean      '0:既存ファイルを退避(-SV)、1:一時ファイル(.tmp)を正名に変更
        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String
        Dim lsTmp As String
        Dim lvFile As Object
        Dim lsFileLst As String
        Dim lsRemoteFile As String
        Dim lbChkFlg As Boolean
        Dim lsChkFileNm As String
        Dim lsFileList As String
        Dim lsRet2 As String
        Dim lsRenameFrom As String
        Dim lsRenameTo As String
        Dim lbFlg As Boolean
        Dim lbVd As Boolean
        Dim lsNow As Date
        Dim lsNowHense As String
        Dim liTryCnt As Integer
        Dim lsCopyFile As String

        RenCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("RenCommand", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String

        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""
        lbChkFlg = False

        'ファイルリストが存在する場合、削除を行う。
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        ' The verification below decides success from FileSize.txt, so a stale copy from an
        ' earlier run must not be left for it to read.
        If File.Exists(lsFileLst) = True Then
            If xFILE.DelFile_Retry(lsFileLst) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsFileLst
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsFileLst
                GoTo PROC_ERR
            End If
        End If

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        'コマンドファイル作成
        lsCmdFile = Ps_WorkDir & FILE_NET_REN
        'コマンドファイル作成
        fn = FreeFile()
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsTmp = "!echo NG > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'ディレクトリ移動コマンド書込
        lsTmp = "cd " & asFolder & vbCrLf
        FilePut(fn, lsTmp)

        'ファイル名変更コマンド書込
        ' 0:既存ファイルを退避(-SV)
        If aiRenFlg = 0 Then
            ' Example with flag 0 and a GetFile result of a.dat: the script runs ren a.dat
            ' a.dat-SV and then dir a.dat*. When the rename worked, that listing shows a.dat-SV
            ' but no a.dat.
            lsRenameFrom = xFILE.GetFile(asRenameFiles)
            lsRenameTo = xFILE.GetFile(asRenameFiles) & "-SV"
            lsTmp = "ren " & lsRenameFrom & " " & lsRenameTo & vbCrLf
        ElseIf aiRenFlg = 1 Then
            ' With flag 1 the source is the temporary upload name, so if a later listing still
            ' shows that exact name, the upload was not switched to its real name.
            lsRenameFrom = xFILE.GetFileName(asRenameFiles) & ".tmp"
            lsRenameTo = xFILE.GetFile(asRenameFiles)
            lsTmp = "ren " & lsRenameFrom & " " & lsRenameTo & vbCrLf
        End If
        ' A flag other than 0 or 1 builds no ren line. lsTmp then still holds the cd line, which
        ' is written a second time, and lsRenameFrom stays empty.
        FilePut(fn, lsTmp)

        ' The trailing * lists the source and every name that starts with it, which is why the
        ' check below also compares lengths, to tell a.dat from a.dat-SV.
        lsChkFileNm = lsRenameFrom & "*"
        lsTmp = "dir " & lsChkFileNm & vbCrLf
        FilePut(fn, lsTmp)

        'PSFTP状態ファイルへ"OK"を書き込む
        lsTmp = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'バイバイコマンド付与
        lsTmp = "bye" & vbCrLf
        FilePut(fn, lsTmp)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("RenCommand", "コマンドファイル作成終了")

        ' Here the status file only proves that the session started; RenCommand never reads NG or
        ' OK from it. If ren fails, PSFTP stops before dir, no listing header appears, and the
        ' verification loop below fetches the listing again.
        lbRtn = False


        'ファイル名変更コマンドの起動
        For liRetry = 1 To MAX_RETRY
            'ファイル名変更コマンドの起動
            If NetCommand(lsCmdFile, True) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            '#状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'SFTP接続成功
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("RenCommand", lsErr)
            End If
            Call Sleep(1000)
        Next

        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        '現行のファイル情報の検索
        lbChkFlg = True
        ' lbChkFlg stays True unless a parsed listing shows the exact source name. lbFlg says
        ' whether FileSize.txt is worth reading on the current pass; it starts True because the
        ' rename session has just written that file.
        lbFlg = True

        ' Runs up to MAX_RETRY verification passes. A pass that finds the Listing directory header
        ' ends the loop, and lbChkFlg is the verdict. Otherwise, on every pass but the last,
        ' RenCommand_DirRetry runs a fresh dir and lbFlg records whether it succeeded. Reaching
        ' the last pass with no header goes to PROC_ERR carrying the most recent error message.
        For liRetry = 1 To MAX_RETRY

            If lbFlg Then
                pf_LogOutput("RenCommand", "ファイルリスト確認 開始(" & liRetry & " 回目)")

                pf_LogOutput("RenCommand", "ファイルリスト存在チェック")
                lsFileLst = Ps_WorkDir & "FileSize.txt"
                'ファイルの存在を確認
                If File.Exists(lsFileLst) = False Then
                    ' A missing or unreadable listing sets error 36 but does not end the loop, so
                    ' a later pass can still succeed. The ren line runs before dir, so with flag 0
                    ' the message warns that the server name may already have been changed.
                    pf_LogOutput("RenCommand", "ファイルリスト存在確認⇒ＮＧ")
                    If aiRenFlg = 0 Then
                        Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & lsRenameFrom & ")  " & _
                                    "★★エグザンプル社へ連絡してください。センタのファイル名は変更されている可能性があります★★"
                    Else
                        Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。もう一度送信してください。"
                    End If
                Else
                    pf_LogOutput("RenCommand", "ファイルリストのオープン")
                    'シーケンシャルファイルファイルのオープン
                    If xFILE.FileOpen_Retry(lsFileLst, fn, 1) = False Then
                        pf_LogOutput("RenCommand", "ファイルがオープンできませんでした。ファイル名：" & lsFileLst)
                        If aiRenFlg = 0 Then
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & lsRenameFrom & ")  " & _
                                        "★★エグザンプル社へ連絡してください。センタのファイル名は変更されている可能性があります★★"
                        Else
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。もう一度送信してください。"
                        End If
                    Else

                        pf_LogOutput("RenCommand", "ファイルリスト コマンド成功確認開始")
                        '元ファイルが検索されない場合は、名称変更正常
                        lbChkFlg = True
                        'レコードで繰り返す
                        lbVd = False
                        ' Lines before the Listing directory header are PSFTP's session output and
                        ' are ignored. From the header on, each line is split on runs of spaces,
                        ' and only lines with at least nine fields are treated as file entries.
                        Do While EOF(fn) = False
                            lsRet = LineInput(fn)
                            ' Listing->password->OK
                            If lbVd = False Then
                                If InStr(lsRet, "Listing directory") Then
                                    lbVd = True
                                End If
                            End If
                            If lbVd Then
                                lvFile = split2(lsRet, " ")
                                If UBound(lvFile) >= 8 Then
                                    '名前が変更出来てるか確認
                                    If InStr(lvFile(enmFile.FileName), lsRenameFrom) <> 0 Then
                                        ' The name contains lsRenameFrom and has the same length,
                                        ' so it equals the source exactly. a.dat-SV contains a.dat
                                        ' but is three characters longer, so it does not count.
                                        If Len(lvFile(enmFile.FileName)) = Len(lsRenameFrom) Then
                                            lbChkFlg = False
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If
                        Loop

                        'ftp状態ファイルを閉じる
                        FileClose(fn)
                        fn = 0

                        'ディレクトリ一覧取成功チェック
                        If lbVd = True Then
                            ' Seeing the header ends verification even when the source name was
                            ' found; lbChkFlg then carries that failure to the result check after
                            ' the loop.
                            pf_LogOutput("RenCommand", "Dirコマンド成功確認")
                            pf_LogOutput("RenCommand", "ファイルリスト確認 終了(" & liRetry & " 回目)")
                            Exit For
                        Else
                            pf_LogOutput("RenCommand", "Dirコマンドが失敗しています。ファイルリストが取得できていません。")
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & lsRenameFrom & ")  " & _
                                        "★★エグザンプル社へ連絡してください。センタのファイルを確認してください。★★"
                            'テスト用 既存を残す。
                            lsNow = Now
                            ' The suffix is the current date as yyyyMMdd, followed by two-digit
                            ' hour, minute and second and three-digit milliseconds, 17 digits in
                            ' all. Copies from different passes therefore get distinct names
                            ' unless they fall in the same millisecond.
                            lsNowHense = Format(lsNow.Date, "yyyyMMdd") & Format(lsNow.Hour, "00") & _
                                         Format(lsNow.Minute, "00") & Format(lsNow.Second, "00") & Format(lsNow.Millisecond, "000")

                            ' On pass 1 the listing came from ren.txt. On later passes it came
                            ' from the dir.txt that RenCommand_DirRetry leaves behind, so the
                            ' script that produced the bad listing is the one copied.
                            If liRetry = 1 Then
                                lsCopyFile = xFILE.GetParentDir(Gs_SysPath & "\", 0) & "\log\ren.txt_" & lsNowHense
                                xFILE.CopyFile(lsCmdFile, lsCopyFile)
                            Else
                                lsCopyFile = xFILE.GetParentDir(Gs_SysPath & "\", 0) & "\log\dir.txt_" & lsNowHense
                                xFILE.CopyFile(Ps_WorkDir & FILE_NET_DIR, lsCopyFile)
                            End If
                            ' The listing is copied next to its script in the log folder under the
                            ' directory that xFILE.GetParentDir returns for Gs_SysPath. A
                            ' one-second pause follows before the next listing attempt.
                            lsCopyFile = xFILE.GetParentDir(Gs_SysPath & "\", 0) & "\log\FileSize.txt_" & lsNowHense
                            xFILE.CopyFile(lsFileLst, lsCopyFile)
                            Call Sleep(1000)
                        End If
                    End If
                End If
            End If

            '#20110225 追加 START #
            'ディレクトリ一覧取成功チェック
            If liRetry < MAX_RETRY Then
                ' The retry lists with the same lsChkFileNm pattern, so its output is checked
                ' exactly like the first listing. If the retry fails, lbFlg becomes False and the
                ' next pass skips reading FileSize.txt.
                pf_LogOutput("RenCommand", "名前変更確認リトライします")
                If RenCommand_DirRetry(asFolder, lsChkFileNm) = False Then
                    pf_LogOutput("RenCommand", "名前変更確認リトライエラー。ファイルリスト確認不能")
                    lbFlg = False
                Else
                    lbFlg = True
                End If
            Else
                ' On the last pass, every route that did not exit above lands here, so the rename
                ' is reported as unverified rather than as having failed.
                GoTo PROC_ERR
            End If
            '#20110225 追加 END #

        Next liRetry

        pf_LogOutput("RenCommand", "ファイル検索結果確認")
        ' Only a parsed listing that showed the exact source name can set lbChkFlg to False, and
        ' only that case gets error 11.
        If lbChkFlg = False Then
            lsErr = "サーバファイル名の変更処理が失敗しました(" & lsRenameFrom & ")"
            Gs_ErrMsg = "エラーNo.11:センタのファイル名が変更できませんでした。もう一度通信してください。"
            GoTo PROC_ERR
        Else
            pf_LogOutput("RenCommand", "リネーム成功")
        End If

        'コマンドファイルの削除
        If File.Exists(lsCmdFile) = True Then
            If xFILE.DelFile_Retry(lsCmdFile) = False Then
                pf_LogOutput("RenCommand", "コマンドファイルが削除できませんでした。ファイル名:" & lsCmdFile)
            End If
        End If

        'ファイルリストファイルの削除
        If File.Exists(lsFileLst) = True Then
            ' On success both the command file and the listing are removed; on any failure they
            ' stay in the work directory.
            If xFILE.DelFile_Retry(lsFileLst) = False Then
                pf_LogOutput("RenCommand", "ファイルリストファイルが削除できませんでした。ファイル名:" & lsFileLst)
            End If
        End If

        On Error GoTo 0

        RenCommand = True
        pf_LogOutput("RenCommand", "処理終了")
        Return RenCommand

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("RenCommand", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("RenCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名変更コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名変更コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reruns only the listing step of RenCommand: it writes dir.txt with cd asFolder and dir
    ''' asDirFile, runs it with output to FileSize.txt, and requires a non-NG status file. Unlike
    ''' DirCommand, it deletes neither dir.txt nor FileSize.txt afterwards. RenCommand parses that
    ''' listing and may copy dir.txt into its log folder.
    ''' </summary>
    Public Function RenCommand_DirRetry(ByRef asFolder As String, ByRef asDirFile As String) As Boolean

        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String
        Dim lsTmp As String
        Dim lsFileLst As String
        Dim lsRemoteFile As String
        Dim lbChkFlg As Boolean
        Dim lbFlg As Boolean
        Dim lbVd As Boolean
        Dim lsNow As Date
        Dim lsNowHense As String
        Dim liTryCnt As Integer
        Dim lsCopyFile As String

        RenCommand_DirRetry = False
        On Error GoTo PROC_ERR

        pf_LogOutput("RenCommand_DirRetry", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String

        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""
        lbChkFlg = False

        'ファイルリストが存在する場合、削除を行う。
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        If File.Exists(lsFileLst) = True Then
            If xFILE.DelFile_Retry(lsFileLst) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsFileLst
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsFileLst
                GoTo PROC_ERR
            End If
        End If

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        'コマンドファイル作成
        lsCmdFile = Ps_WorkDir & FILE_NET_DIR
        'コマンドファイル作成
        fn = FreeFile()
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsTmp = "!echo NG > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'ディレクトリ移動コマンド書込
        lsTmp = "cd " & asFolder & vbCrLf
        FilePut(fn, lsTmp)

        'ファイル一覧コマンド書込
        lsTmp = "dir " & asDirFile & vbCrLf
        FilePut(fn, lsTmp)

        'PSFTP状態ファイルへ"OK"を書き込む
        lsTmp = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'バイバイコマンド付与
        lsTmp = "bye" & vbCrLf
        FilePut(fn, lsTmp)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("RenCommand_DirRetry", "コマンドファイルの作成終了")

        lbRtn = False

        'ディレクトリ一覧取得コマンドの起動
        For liRetry = 1 To MAX_RETRY
            'ディレクトリ一覧取得コマンドの起動
            If NetCommand(lsCmdFile, True) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            '#状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'SFTP通信にてディレクトリ一覧取得成功
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("RenCommand_DirRetry", lsErr)
            End If
            Call Sleep(1000)
        Next

        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        pf_LogOutput("RenCommand_DirRetry", "SFTP状態ファイル確認")
        'ftp状態ファイルを開く
        If xFILE.FileOpen_Retry(lsStsFile, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsStsFile
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsStsFile
            fn = 0
            GoTo PROC_ERR
        End If

        'ftp状態ファイル[1行目]読込（OK/NG)
        lsFile = LineInput(fn)

        'endifftp状態ファイルがNGの場合
        If Trim(lsFile) = "NG" Then
            ' A False return here makes RenCommand skip parsing FileSize.txt on its next pass.
            lsErr = "SFTPサーバリストコマンドに失敗しました。"
            Gs_ErrMsg = "エラーNo.08:センタのファイル一覧取得処理が失敗しました。"
            GoTo PROC_ERR
        End If

        'ftp状態ファイルを閉じる
        FileClose(fn)
        fn = 0

        On Error GoTo 0

        RenCommand_DirRetry = True
        pf_LogOutput("RenCommand_DirRetry", "処理終了")
        Return RenCommand_DirRetry

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("RenCommand_DirRetry", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("RenCommand_DirRetry", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Deletes asDelFileNm, written unchanged after del, from asFolder in one session, and judges
    ''' success from the status file. The run also redirects console output into FileSize.txt after
    ''' deleting the old copy, so any listing a caller still needs must be parsed before this is
    ''' called.
    ''' </summary>
    Public Function DelCommand(ByRef asFolder As String, ByRef asDelFileNm As String) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsCmdLine As String
        Dim lsCmdFile As String
        Dim lsStsFile As String
        Dim lsFile As String
        Dim liRetry As Integer
        Dim lbRtn As Boolean
        Dim lsRet As String
        Dim lsTmp As String
        Dim lsFileLst As String

        DelCommand = False
        On Error GoTo PROC_ERR

        pf_LogOutput("DelCommand", "処理開始")

        Dim lsDetailErrMsg As String
        Dim lsErr As String
        Dim lsErrKBN As String

        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        lsErrKBN = ""
        lsDetailErrMsg = ""
        lsErr = ""

        'ファイルリストが存在する場合、削除を行う。
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        If File.Exists(lsFileLst) = True Then
            If xFILE.DelFile_Retry(lsFileLst) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsFileLst
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsFileLst
                GoTo PROC_ERR
            End If
        End If

        'sftpｽﾃｰﾀｽﾌｧｲルが存在する場合、削除を行う。
        lsStsFile = Ps_WorkDir & "PSFTPRET.txt"
        If File.Exists(lsStsFile) = True Then
            If xFILE.DelFile_Retry(lsStsFile) = False Then
                lsErr = "PCのファイルが削除できませんでした。ファイル名:" & lsStsFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & lsStsFile
                GoTo PROC_ERR
            End If
        End If

        'コマンドファイル作成
        lsCmdFile = Ps_WorkDir & FILE_NET_DEL
        'コマンドファイル作成
        fn = FreeFile()
        FileOpen(fn, lsCmdFile, OpenMode.Binary, OpenAccess.Write)

        'PSFTP状態ファイルへ"NG"を書き込む
        lsTmp = "!echo NG > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'ディレクトリ移動コマンド書込
        lsTmp = "cd " & asFolder & vbCrLf
        FilePut(fn, lsTmp)

        'ファイル削除コマンド書込
        lsTmp = "del " & asDelFileNm & vbCrLf
        FilePut(fn, lsTmp)

        'PSFTP状態ファイルへ"OK"を書き込む
        lsTmp = "!echo OK > " & lsStsFile & vbCrLf
        FilePut(fn, lsTmp)

        'バイバイコマンド付与
        lsTmp = "bye" & vbCrLf
        FilePut(fn, lsTmp)

        'コマンドの書込み
        FileClose(fn)
        fn = 0
        pf_LogOutput("DelCommand", "コマンドファイル作成終了")

        lbRtn = False

        'ファイル削除コマンドの起動
        For liRetry = 1 To MAX_RETRY
            'ファイル削除コマンドの起動
            If NetCommand(lsCmdFile, True) = False Then
                lsErr = "SFTP通信起動に失敗しました"
                GoTo PROC_ERR
            End If
            '#状態ファイルの存在を確認
            If File.Exists(lsStsFile) = True Then
                'SFTP接続成功
                lbRtn = True
                Exit For
            Else
                lsErr = "SFTP接続に失敗しました( " & liRetry & "回目)"
                pf_LogOutput("DelCommand", lsErr)
            End If
            Call Sleep(1000)
        Next

        If lbRtn = False Then
            Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
            GoTo PROC_ERR
        End If

        pf_LogOutput("DelCommand", "SFTP状態ファイル確認")
        'ftp状態ファイルを開く
        If xFILE.FileOpen_Retry(lsStsFile, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsStsFile
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsStsFile
            fn = 0
            GoTo PROC_ERR
        End If

        'ftp状態ファイル[1行目]読込（OK/NG)
        lsFile = LineInput(fn)

        'endifftp状態ファイルがNGの場合
        If Trim(lsFile) = "NG" Then
            ' NG means cd or del failed and PSFTP stopped before reaching the OK line.
            lsErr = "SFTPサーバファイル削除コマンドに失敗しました。"
            Gs_ErrMsg = "エラーNo.12:センタのファイル削除処理が失敗しました。"
            GoTo PROC_ERR
        End If

        'オープンしたファイルを閉じる
        FileClose(fn)
        fn = 0

        'コマンドファイルの削除
        If File.Exists(lsCmdFile) = True Then
            If xFILE.DelFile_Retry(lsCmdFile) = False Then
                pf_LogOutput("DelCommand", "コマンドファイルが削除できませんでした。ファイル名:" & lsCmdFile)
            End If
        End If

        On Error GoTo 0

        DelCommand = True
        pf_LogOutput("DelCommand", "処理終了")
        Return DelCommand

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("DelCommand", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("DelCommand", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル削除コマンド発行処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル削除コマンド発行処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Parses FileSize.txt into rvFileList. Each row, from index 1, holds the split2 fields of one
    ''' non-directory entry, and slot 0 stays empty, so an empty listing gives an array whose UBound
    ''' is 0. With *.* every file is taken except names containing -SV or ending in .tmp. Any other
    ''' pattern is split on *, and every entry must match it. A single mismatch or a non-numeric
    ''' size fails the whole call with error 14 instead of skipping the row.
    ''' </summary>
    Public Function CreateFileList(ByRef rvFileList As Object, ByVal rSearchFile As String) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsFileLst As String
        Dim lsLine As String
        Dim lbFileExt As Boolean
        Dim lbFind As Boolean
        Dim liSL As Integer
        Dim lsTmp As Object
        Dim lsWord As String
        Dim liCount As Integer
        Dim lsSearchFile As Array
        Dim liFP As Integer
        Dim lvFileList() As Object

        CreateFileList = False
        On Error GoTo PROC_ERR

        pf_LogOutput("CreateFileList", "処理開始")

        Dim lsErr As String

        ReDim lvFileList(0)
        'ファイルリストが存在しない場合は何もしない
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        If File.Exists(lsFileLst) = False Then
            lsErr = "ファイルリストが存在しません"
            Gs_ErrMsg = "エラーNo.13:センタから取得したファイルリストが存在しません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        '検索対象ファイルの編集
        lsSearchFile = Split(rSearchFile, "*")

        'シーケンシャルファイルファイルのオープン
        liCount = 0
        If xFILE.FileOpen_Retry(lsFileLst, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsFileLst
            fn = 0
            GoTo PROC_ERR
        End If

        'レコードで繰り返す
        lbFileExt = False
        Do While EOF(fn) = False
            lsLine = LineInput(fn)
            ' Listing->password->OK
            If lbFileExt = False Then
                ' The header line itself has too few fields to pass the nine-field test below, so
                ' it is never taken as a file.
                If InStr(lsLine, "Listing directory") Then
                    lbFileExt = True
                End If
            End If
            If lbFileExt Then
                lsTmp = split2(lsLine, " ")

                ' Lines with fewer than nine fields, such as blank or trailing status lines, are
                ' skipped silently. The first character of the raw line is the entry type, so
                ' directories starting with d are skipped before any matching.
                If UBound(lsTmp) >= 8 Then
                    ' ディレクトリ（'d'）ならば処理はスキップ
                    If Mid(lsLine, 1, 1) = "d" Then
                        GoTo NEXT_LINE
                    End If

                    '該当するファイルが存在するか確認
                    lbFind = True

                    ' *.*ならば全てのファイルが該当
                    If rSearchFile = "*.*" Then
                        '#20110225 START #
                        If InStr(lsTmp(enmFile.FileName), "-SV") <> 0 Or _
                            Right(lsTmp(enmFile.FileName), 4) = ".tmp" Then
                            GoTo NEXT_LINE
                        End If
                        '#20110225 END #
                        lbFind = True
                    Else
                        ' Segments are matched left to right, each searched from just after the
                        ' previous match. The first segment must start the name unless it begins
                        ' with a dot; an empty first segment, from a leading *, is found at
                        ' position 1. Example with ABC*.dat: ABC123.dat matches, with ABC at 1 and
                        ' .dat at 7, but XABC.dat fails because ABC is at 2. The last segment need
                        ' not end the name, so ABC.dat.bak also matches.
                        liSL = 1

                        For Each lsWord In lsSearchFile
                            liFP = InStr(liSL, lsTmp(enmFile.FileName), lsWord)
                            If liSL = 1 And Not liFP = 1 Then
                                If Mid(lsWord, 1, 1) = "." Then
                                    'マッチ可能
                                Else
                                    lbFind = False
                                    Exit For
                                End If
                            Else
                                If liFP = 0 Then
                                    lbFind = False
                                    Exit For
                                End If
                            End If
                            liSL = liFP + 1
                        Next
                    End If
                    ' Under *.* the -SV and .tmp rows were already skipped, so they never reach
                    ' this check. Every other row must match and carry a numeric size field.
                    If lbFind = False Or Not IsNumeric(lsTmp(enmFile.Size)) Then
                        lsErr = "ファイルリスト内容が不正です。ファイル名：" & lsFileLst
                        Gs_ErrMsg = "エラーNo.14:センタから取得したファイルリスト内容が不正です。ファイル名：" & lsFileLst
                        FileClose(fn)
                        GoTo PROC_ERR
                    End If
                    liCount = liCount + 1
                    ReDim Preserve lvFileList(liCount)
                    lvFileList(liCount) = lsTmp
                End If
            End If
NEXT_LINE:
        Loop

        'ディレクトリ一覧取成功チェック
        FileClose(fn)
        fn = 0
        ' No header means PSFTP never printed a listing, so the call fails with error 37 rather
        ' than returning an empty list.
        If lbFileExt = False Then
            lsErr = "Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.37:Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        ' Clone gives the caller its own outer array, but the rows inside are the same split2
        ' string arrays, not copies.
        rvFileList = lvFileList.Clone()
        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        On Error GoTo 0
        CreateFileList = True
        pf_LogOutput("CreateFileList", "処理終了")
        Return CreateFileList

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("CreateFileList", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("CreateFileList", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイルリスト生成処理にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイルリスト生成処理にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Uses a fixed name rule instead of a pattern. Rows that fail the rule are skipped rather than
    ''' treated as errors. Still, every non-directory row after the header must have a numeric size,
    ''' or the whole call fails with error 14.
    ''' </summary>
    Public Function CreateFileList_OroKoubai(ByRef rvFileList As Object) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsFileLst As String
        Dim lsLine As String
        Dim lsFileNm As String
        Dim lbFileExt As Boolean
        Dim lbFind As Boolean
        Dim lsTmp As Object
        Dim liCount As Integer
        Dim lsKouCD As String
        Dim lvFileList() As Object

        CreateFileList_OroKoubai = False
        On Error GoTo PROC_ERR

        pf_LogOutput("CreateFileList_OroKoubai", "処理開始")

        Dim lsErr As String
        lsErr = ""

        ReDim lvFileList(0)
        'ファイルリストが存在しない場合は何もしない
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        If File.Exists(lsFileLst) = False Then
            lsErr = "ファイルリストが存在しません"
            Gs_ErrMsg = "エラーNo.13:センタから取得したファイルリストが存在しません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        ' The rule compares nine name characters against this join, so no file can be selected
        ' unless Gs_INI_KouCD and Gs_INI_TenCD are nine characters long together.
        lsKouCD = Gs_INI_KouCD & Gs_INI_TenCD

        'シーケンシャルファイルファイルのオープン
        liCount = 0
        If xFILE.FileOpen_Retry(lsFileLst, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsFileLst
            fn = 0
            GoTo PROC_ERR
        End If

        'レコードで繰り返す
        lbFileExt = False
        Do While EOF(fn) = False
            lsLine = LineInput(fn)
            ' Listing->password->OK
            If lbFileExt = False Then
                If InStr(lsLine, "Listing directory") Then
                    lbFileExt = True
                End If
            End If
            If lbFileExt Then
                lsTmp = split2(lsLine, " ")
                If UBound(lsTmp) >= 8 Then
                    ' ディレクトリ（'d'）ならば処理はスキップ
                    If Mid(lsLine, 1, 1) = "d" Then
                        GoTo NEXT_LINE
                    End If
                    lsFileNm = lsTmp(enmFile.FileName)
                    '該当するファイルが存在するか確認
                    lbFind = True
                    ' Positions are 1-based. The name must start with 22, hold the joined code at
                    ' 18 to 26, not hold 999998 at 28 to 33, and have .dat at 34 to 37. Characters
                    ' 3 to 17 and 27 are not checked, and nothing beyond 37 is checked here.
                    If Mid(lsFileNm, 1, 2) = "22" And _
                        Mid(lsFileNm, 18, 9) = lsKouCD And _
                        Not Mid(lsFileNm, 28, 6) = "999998" And _
                        Mid(lsFileNm, 34, 4) = ".dat" Then
                    Else
                        lbFind = False
                    End If
                    ' A name ending in -SV, in any letter case, is dropped even after passing the
                    ' position checks, because .dat at 34 does not require the name to end there.
                    If UCase(Right(lsFileNm, 3)) = "-SV" Then
                        lbFind = False
                    End If

                    'サイズが数値か確認
                    If Not IsNumeric(lsTmp(enmFile.Size)) Then
                        lsErr = "ファイルリスト内容が不正です。ファイル名：" & lsFileLst
                        Gs_ErrMsg = "エラーNo.14:センタから取得したファイルリスト内容が不正です。ファイル名：" & lsFileLst
                        FileClose(fn)
                        GoTo PROC_ERR
                    End If
                    '取得対象ならば追加
                    If lbFind Then
                        liCount = liCount + 1
                        ReDim Preserve lvFileList(liCount)
                        lvFileList(liCount) = lsTmp
                    End If
                End If
            End If
NEXT_LINE:
        Loop

        'ディレクトリ一覧取成功チェック
        FileClose(fn)
        fn = 0
        If lbFileExt = False Then
            lsErr = "Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.37:Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        rvFileList = lvFileList.Clone()
        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        On Error GoTo 0
        CreateFileList_OroKoubai = True
        pf_LogOutput("CreateFileList_OroKoubai", "処理終了")
        Return CreateFileList_OroKoubai

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("CreateFileList_OroKoubai", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("CreateFileList_OroKoubai", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名生成処理(卸購買)にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名生成処理(卸購買)にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function
    ''' <summary>
    ''' Selects listing rows whose first nine name characters equal the first nine characters of any
    ''' non-empty entry of rvTenList, scanned from index 0. Left returns the whole string when it is
    ''' shorter, so an entry shorter than nine characters matches only a file with exactly that
    ''' name. Unlike the other list builders, it checks for a numeric size only on the selected
    ''' rows.
    ''' </summary>
    Public Function CreateFileList_SlctTenpo(ByRef rvFileList As Object, ByVal rvTenList As Object) As Boolean
        Dim fn As Short                     'FreeFile変数
        Dim lsFileLst As String
        Dim lsLine As String
        Dim lsFileNm As String
        Dim lbFileExt As Boolean
        Dim lbFind As Boolean
        Dim lsTmp As Object
        Dim liCount As Integer
        Dim lsKouCD As String
        Dim liLoop As Integer
        Dim liLoop2 As Integer
        Dim lvFileList() As Object

        CreateFileList_SlctTenpo = False
        On Error GoTo PROC_ERR

        pf_LogOutput("CreateFileList_SlctTenpo", "処理開始")

        Dim lsErr As String
        lsErr = ""

        ReDim lvFileList(0)
        'ファイルリストが存在しない場合は何もしない
        lsFileLst = Ps_WorkDir & "FileSize.txt"
        If File.Exists(lsFileLst) = False Then
            lsErr = "ファイルリストが存在しません"
            Gs_ErrMsg = "エラーNo.13:センタから取得したファイルリストが存在しません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        'シーケンシャルファイルファイルのオープン
        liCount = 0
        If xFILE.FileOpen_Retry(lsFileLst, fn, 1) = False Then
            lsErr = "ファイルがオープンできませんでした。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.35:ファイルのオープンができませんでした。ファイル名：" & lsFileLst
            fn = 0
            GoTo PROC_ERR
        End If

        'レコードで繰り返す
        lbFileExt = False
        Do While EOF(fn) = False
            lsLine = LineInput(fn)
            ' Listing->password->OK
            If lbFileExt = False Then
                If InStr(lsLine, "Listing directory") Then
                    lbFileExt = True
                End If
            End If
            If lbFileExt Then
                lsTmp = split2(lsLine, " ")
                If UBound(lsTmp) >= 8 Then
                    ' ディレクトリ（'d'）ならば処理はスキップ
                    If Mid(lsLine, 1, 1) = "d" Then
                        GoTo NEXT_LINE
                    End If
                    lsFileNm = lsTmp(enmFile.FileName)
                    '該当するファイルが存在するか確認
                    lbFind = False
                    For liLoop = 0 To UBound(rvTenList)
                        If rvTenList(liLoop) <> "" Then
                            If Left(rvTenList(liLoop), 9) = Left(lsFileNm, 9) Then
                                lbFind = True
                                Exit For
                            End If
                        End If
                    Next

                    '取得対象のみサイズが数値か確認
                    If lbFind Then
                        If Not IsNumeric(lsTmp(enmFile.Size)) Then
                            lsErr = "ファイルリスト内容が不正です。ファイル名：" & lsFileLst
                            Gs_ErrMsg = "エラーNo.14:センタから取得したファイルリスト内容が不正です。ファイル名：" & lsFileLst
                            FileClose(fn)
                            GoTo PROC_ERR
                        End If
                        '取得対象ならば追加
                        liCount = liCount + 1
                        ReDim Preserve lvFileList(liCount)
                        lvFileList(liCount) = lsTmp

                    End If
                End If
            End If
NEXT_LINE:
        Loop

        'ディレクトリ一覧取成功チェック
        FileClose(fn)
        fn = 0
        If lbFileExt = False Then
            lsErr = "Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            Gs_ErrMsg = "エラーNo.37:Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & lsFileLst
            GoTo PROC_ERR
        End If

        rvFileList = lvFileList.Clone()
        ' ｿﾌﾄの更新中にメッセージポンプが必要
        System.Windows.Forms.Application.DoEvents()

        On Error GoTo 0
        CreateFileList_SlctTenpo = True
        pf_LogOutput("CreateFileList_SlctTenpo", "処理終了")
        Return CreateFileList_SlctTenpo

PROC_ERR:

        If fn <> 0 Then
            FileClose(fn)
            fn = 0
        End If

        If Err.Number Then
            pf_LogOutput("CreateFileList_SlctTenpo", "異常終了<" & Err.Number & ">" & Err.Description)
        End If
        If lsErr <> "" Then
            pf_LogOutput("CreateFileList_SlctTenpo", lsErr)
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名生成処理(選択店舗)にてエラーが発生しました。エラー内容：" & lsErr
            End If
        Else
            If Gs_ErrMsg = "" Then
                Gs_ErrMsg = "エラーNo.21:ファイル名生成処理(選択店舗)にてエラーが発生しました。"
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Splits strSrc on strDelimiter and treats each run of delimiters as one, so space-padded
    ''' listing columns become single fields. Each call in this class passes one space. Example: "a
    ''' b" gives a and b. A leading space gives an empty first field, a trailing space an empty last
    ''' field, and an empty string one empty field.
    ''' </summary>
    Private Function split2(ByVal strSrc As String, ByVal strDelimiter As String) As String()

        Dim liDelimiterStartPos As Integer
        Dim liSrcStartPos As Integer = 1

        Dim liCnt As Integer = 0

        Dim lasVal() As String

        Do
            liDelimiterStartPos = InStr(liSrcStartPos, strSrc, strDelimiter)

            ReDim Preserve lasVal(liCnt)

            ' When no delimiter remains, the rest of the string, possibly empty, becomes the final
            ' field and the outer loop ends.
            If liDelimiterStartPos = 0 Then
                lasVal(liCnt) = Mid(strSrc, liSrcStartPos)
            Else
                lasVal(liCnt) = Mid(strSrc, liSrcStartPos, liDelimiterStartPos - liSrcStartPos)
                liCnt += 1
                liSrcStartPos = liDelimiterStartPos + 1

                ' Skipping the rest of a run means consecutive delimiters never produce empty
                ' fields in the middle of the result.
                Do While Mid(strSrc, liSrcStartPos, 1) = strDelimiter
                    liSrcStartPos += 1
                Loop
            End If

        Loop While liDelimiterStartPos <> 0

        Return lasVal

    End Function

End Class
