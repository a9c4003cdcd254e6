' Wraps Win32 and VB runtime calls to read and write INI values, run a command and wait for it,
' split paths, copy, delete, rename and replace files and folders, and append log lines. Most file
' operations issue their change once, then poll with Application.DoEvents until the file system
' shows the result. They return 0 on success, 1 when the source is missing, and -1 on an error or
' when polling runs out. ReplaceFile chains RenameFile, CopyFile and DelFile, and DelDir recurses
' through itself and DelFile. LogOutput reads the path and flag stored by SetLogFile and
' SetLogFlg, so those should be set before LogOutput is called without an explicit path.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Management

Friend Class clsFile
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwAccess As Integer, ByVal fInherit As Integer, ByVal IDProcess As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' SYNCHRONIZE is the access right WaitShell requests so the process handle can be waited on.
    ''' WAIT_TIMEOUT is what WaitForSingleObject returns when the wait expired.
    ''' </summary>
    Const SYNCHRONIZE = &H100000
    Const WAIT_TIMEOUT = 258
    ''' <summary>
    ''' LOOPCNT bounds the tries in DelFile_Retry and FileOpen_Retry: 10 tries, one second apart.
    ''' The polling loops run while their counter is &lt;= WAITCNT, so they make up to 1001 checks.
    ''' </summary>
    Const LOOPCNT As Short = 10
    Const WAITCNT As Short = 1000
    Const PROCESS_TERMINATE = &H1

    ''' <summary>
    ''' Default target of LogOutput when no path is passed; it stays empty until SetLogFile is
    ''' called.
    ''' </summary>
    Private Ps_LogFile As String '出力ログファイル
    ''' <summary>
    ''' LogOutput compares this with "1" to decide whether optional messages are written.
    ''' </summary>
    Private Ps_LogFlg As String

    ''' <summary>
    ''' The API fills a 1200-space buffer with the value plus a terminating Chr(0) and returns the
    ''' character count, and the text before the first Chr(0) is returned. For a value "abc" the
    ''' count is 3 and the buffer starts "abc" &amp; Chr(0), giving "abc". A count of 0 (an empty
    ''' value, or a missing key with an empty default) returns asDefault. A missing key with a
    ''' non-empty default comes back through the buffer.
    ''' </summary>
    Public Function ReadIni(ByVal asFilePath As String, ByVal asSecName As String, ByVal asKeyName As String, Optional ByRef asDefault As String = "") As String
        Dim liRet As Integer
        Dim lsRet As String
        lsRet = Space(1200)
        liRet = GetPrivateProfileString(asSecName, asKeyName, asDefault, lsRet, 1200, asFilePath)
        If liRet > 0 Then
            If InStr(lsRet, Chr(0)) > 0 Then
                ReadIni = Left(lsRet, InStr(lsRet, Chr(0)) - 1)
            Else
                ReadIni = ""
            End If
        Else
            ReadIni = asDefault
        End If
    End Function

    ''' <summary>
    ''' The API's integer result becomes the Boolean implicitly under Option Strict Off: nonzero
    ''' gives True and 0 gives False.
    ''' </summary>
    Public Function WriteIni(ByVal asFilePath As String, ByVal asSecName As String, ByVal asKeyName As String, ByRef asValue As String) As Boolean
        Dim liRet As Integer
        liRet = WritePrivateProfileString(asSecName, asKeyName, asValue, asFilePath)
        WriteIni = liRet
    End Function

    ''' <summary>
    ''' Returns 0 when the started process ends within Gi_INI_TimeOut milliseconds and 1 on timeout.
    ''' On timeout it uses WMI to find a PSFTP.EXE process whose parent is the started process and
    ''' kills the first match; the started process itself is not killed here.
    ''' </summary>
    Public Function WaitShell(ByRef asCommand As String, Optional ByRef aiWindowStyle As AppWinStyle = AppWinStyle.MinimizedNoFocus) As Integer
        Dim liRet As Integer
        Dim lPid As Integer
        Dim lHandle As Integer
        ' Preset to 2 so the Exit Function in the Catch returns it when Shell, OpenProcess or the
        ' wait throws.
        WaitShell = 2
        Try
            lPid = Shell(asCommand, aiWindowStyle)
            lHandle = OpenProcess(SYNCHRONIZE, False, lPid)
            liRet = WaitForSingleObject(lHandle, Gi_INI_TimeOut)
        Catch ex As Exception
            Exit Function
        End Try
        ' A nonzero result other than WAIT_TIMEOUT leaves the return value at 2. The handle is
        ' closed in every branch that got this far.
        If liRet <> 0 Then
            If liRet = WAIT_TIMEOUT Then
                WaitShell = 1
                Try
                    Dim processList As Management.ManagementObjectCollection
                    Dim searcher As Management.ManagementObjectSearcher _
                    = New Management.ManagementObjectSearcher( _
                    "SELECT * FROM Win32_Process Where Name = 'PSFTP.EXE'")
                    processList = searcher.Get()
                    For Each item As Management.ManagementObject In processList
                        If lPid = item("ParentProcessId") Then
                            Dim subProc As Process =
                                Process.GetProcessById(CInt(item("ProcessID")))
                            subProc.Kill()
                            subProc.Dispose()
                            Exit For
                        End If
                        item.Dispose()
                    Next
                    processList.Dispose()
                    searcher.Dispose()
                Catch ex As Exception
                    Call Pf_LogOutput("WaitShell", "PSFTP.EXE 強制終了失敗")
                End Try
            End If
            liRet = CloseHandle(lHandle)
        Else
            liRet = CloseHandle(lHandle)
            WaitShell = 0
        End If
    End Function

    ''' <summary>
    ''' Returns the text before the last backslash: "C:\a\b.txt" gives "C:\a", or "C:\a\" when asOpt
    ''' is 1. Input with no backslash is returned whole. Only "\" is treated as a separator here.
    ''' </summary>
    Public Function GetDir(ByRef asFilePath As String, Optional ByRef asOpt As Short = 0) As String
        Dim lsDir As String
        Dim liPoint As Short
        liPoint = InStrRev(asFilePath, "\")
        If liPoint = 0 Then
            lsDir = asFilePath
        Else
            lsDir = Mid(asFilePath, 1, liPoint - 1)
        End If
        If asOpt = 1 Then
            lsDir = lsDir & "\"
        End If
        GetDir = lsDir
    End Function

    ''' <summary>
    ''' Cuts at the last backslash twice: "C:\a\b\c.txt" gives "C:\a\b" from GetDir, then "C:\a".
    ''' </summary>
    Public Function GetParentDir(ByRef asFilePath As String, Optional ByRef asOpt As Short = 0) As String
        Dim lsDir As String
        Dim liPoint As Short
        lsDir = GetDir(asFilePath)
        liPoint = InStrRev(lsDir, "\")
        If liPoint = 0 Then
            lsDir = lsDir
        Else
            lsDir = Mid(lsDir, 1, liPoint - 1)
        End If
        If asOpt = 1 Then
            lsDir = lsDir & "\"
        End If
        GetParentDir = lsDir
    End Function

    Public Function GetFile(ByRef asFilePath As String) As String
        Dim liPoint As Short
        ' Takes whichever separator comes later, so "dir/sub\f.txt" and "host/dir/f.txt" both give
        ' "f.txt".
        liPoint = Math.Max(InStrRev(asFilePath, "\"), InStrRev(asFilePath, "/"))
        If liPoint = 0 Then
            GetFile = asFilePath
        Else
            GetFile = Mid(asFilePath, liPoint + 1)
        End If
    End Function

    ''' <summary>
    ''' Splits at the last dot only: "C:\x\a.tar.gz" gives "gz". A name with no dot, such as
    ''' "README", is returned whole rather than as an empty string.
    ''' </summary>
    Public Function GetExt(ByRef asFilePath As String) As String
        Dim lsFile As String
        Dim liPoint As Short
        liPoint = InStrRev(asFilePath, "\")
        If liPoint = 0 Then
            lsFile = asFilePath
        Else
            lsFile = Mid(asFilePath, liPoint + 1)
        End If
        liPoint = InStrRev(lsFile, ".")
        If liPoint = 0 Then
            GetExt = lsFile
        Else
            GetExt = Mid(lsFile, liPoint + 1)
        End If
    End Function

    ''' <summary>
    ''' Drops only the last extension: "C:\x\a.tar.gz" gives "a.tar", and a name without a dot is
    ''' returned unchanged.
    ''' </summary>
    Public Function GetFileName(ByRef asFilePath As String) As String
        Dim lsFile As String
        Dim liPoint As Short
        liPoint = InStrRev(asFilePath, "\")
        If liPoint = 0 Then
            lsFile = asFilePath
        Else
            lsFile = Mid(asFilePath, liPoint + 1)
        End If
        liPoint = InStrRev(lsFile, ".")
        If liPoint = 0 Then
            GetFileName = lsFile
        Else
            GetFileName = Mid(lsFile, 1, liPoint - 1)
        End If
    End Function

    ''' <summary>
    ''' Preset to -1, which is what an error from FileCopy (through On Error) or exhausted polling
    ''' returns. liLoop starts at 0 on every call, so the copy is issued once per call. Success
    ''' means the destination exists within the polling loop.
    ''' </summary>
    Public Function CopyFile(ByRef asFilePath As String, ByRef asCopyPath As String) As Short
        Dim liLoop As Short
        Dim liDoingFlg As Short
        CopyFile = -1
        If File.Exists(asFilePath) = False Then
            CopyFile = 1
            Exit Function
        End If
        On Error GoTo L_Exit
        If LOOPCNT <= liLoop Then
            Exit Function
        End If

        If liLoop = 0 Then
            '初回ループ時にファイルコピー
            FileCopy(asFilePath, asCopyPath)
        End If
        liDoingFlg = 0
        ' DoEvents keeps the message loop running while the caller waits for the file system to
        ' show the new file.
        Do While liDoingFlg <= WAITCNT
            Application.DoEvents()
            If File.Exists(asCopyPath) Then
                CopyFile = 0
                Exit Function
            Else
                '処理中
                liDoingFlg = liDoingFlg + 1
            End If
        Loop
L_Exit:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Same pattern as CopyFile using Kill. It returns 1 when the file is already absent and 0 once
    ''' it is gone, and calls DoEvents on every exit path.
    ''' </summary>
    Public Function DelFile(ByRef asFilePath As String) As Short
        Dim liLoop As Short
        Dim liDoingFlg As Short
        DelFile = -1
        If File.Exists(asFilePath) = False Then
            DelFile = 1
            Application.DoEvents()
            Exit Function
        End If
        On Error GoTo L_Exit
        If LOOPCNT <= liLoop Then
            Application.DoEvents()
            Exit Function
        End If
        If liLoop = 0 Then
            '初回ループ時にファイル削除
            Kill(asFilePath)
        End If
        liDoingFlg = 0
        Do While liDoingFlg <= WAITCNT
            Application.DoEvents()
            If File.Exists(asFilePath) = False Then
                DelFile = 0
                Application.DoEvents()
                Exit Function
            Else
                '処理中
                liDoingFlg = liDoingFlg + 1
            End If
        Loop
L_Exit:
        On Error GoTo 0
        Application.DoEvents()
    End Function

    ''' <summary>
    ''' Makes up to 10 delete attempts. After each attempt that throws or leaves the file in place,
    ''' it passes a message to Pf_LogOutput and sleeps one second, so a locked file can block the
    ''' caller for about ten seconds. An already absent file counts as success.
    ''' </summary>
    Public Function DelFile_Retry(ByRef asFilePath As String) As Boolean
        Dim liCnt As Short
        DelFile_Retry = False
        If File.Exists(asFilePath) = False Then
            DelFile_Retry = True
            Application.DoEvents()
            Exit Function
        End If

        Dim flgRet As Boolean = False
        Dim lsMsg As String
        For liCnt = 1 To LOOPCNT
            Try
                File.Delete(asFilePath)
                Application.DoEvents()
                If (File.Exists(asFilePath) = False) Then
                    flgRet = True
                    Exit For
                End If
                lsMsg = asFilePath & "の削除失敗(" & liCnt & "回目)"
                Call Pf_LogOutput("DelFile_Retry", lsMsg)
                Call Sleep(1000)
            Catch ex As Exception
                lsMsg = asFilePath & "の削除失敗(" & liCnt & "回目)"
                Call Pf_LogOutput("DelFile_Retry", lsMsg)
                Call Sleep(1000)
            End Try
        Next
        If flgRet = True Then
            DelFile_Retry = True
        End If
    End Function

    ''' <summary>
    ''' An existing folder returns 0 at once without calling MkDir. Otherwise it creates the folder
    ''' and polls until it appears.
    ''' </summary>
    Public Function MkeDir(ByRef asDirPath As String) As Short
        Dim liLoop As Short
        Dim liDoingFlg As Short
        MkeDir = -1
        If Directory.Exists(asDirPath) = True Then
            MkeDir = 0
            Exit Function
        End If
        On Error GoTo L_Exit
        If LOOPCNT <= liLoop Then
            Exit Function
        End If
        If liLoop = 0 Then
            '初回ループ時にフォルダ作成
            MkDir(asDirPath)
        End If
        liDoingFlg = 0
        Do While liDoingFlg <= WAITCNT
            Application.DoEvents()
            If Directory.Exists(asDirPath) Then
                MkeDir = 0
                Exit Function
            Else
                '処理中
                liDoingFlg = liDoingFlg + 1
            End If
        Loop
L_Exit:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Deletes the files first and stops with -1 on the first file DelFile cannot remove, leaving
    ''' the rest in place. It then deletes subfolders by recursion, removes the now empty folder and
    ''' polls until it is gone.
    ''' </summary>
    Public Function DelDir(ByRef asDirPath As String) As Short
        Dim liDoingFlg As Short
        Dim lsDirInfo As String
        Dim lsFile As String
        DelDir = -1
        On Error GoTo L_Exit
        If Directory.Exists(asDirPath) = False Then
            DelDir = 1
            Exit Function
        End If
        '配下のファイルを削除
        For Each lsFile In Directory.GetFiles(asDirPath)
            If DelFile(lsFile) = -1 Then
                '配下を削除できない場合は、フォルダ削除失敗
                Exit Function
            End If
        Next
        ' By this point files are deleted, so the entries left besides "." and ".." are
        ' subfolders.
        lsDirInfo = Dir(asDirPath & "\*", vbDirectory)
        Do Until lsDirInfo = ""
            If Not (lsDirInfo = ".") And Not (lsDirInfo = "..") Then
                If (DelDir(asDirPath & "\" & lsDirInfo) = -1) Then
                    Exit Function
                End If
                ' The recursive call runs its own Dir enumerations, which resets the shared Dir
                ' state, so the listing restarts from the beginning. This terminates because the
                ' subfolder just removed no longer appears.
                lsDirInfo = Dir(asDirPath & "\*", vbDirectory)
            Else
                lsDirInfo = Dir()
            End If
        Loop
        'フォルダを消す
        RmDir(asDirPath)
        liDoingFlg = 0
        Do While liDoingFlg <= WAITCNT
            Application.DoEvents()
            If Not Directory.Exists(asDirPath) Then
                DelDir = 0
                Exit Function
            Else
                '処理中
                liDoingFlg = liDoingFlg + 1
            End If
        Loop
L_Exit:
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' asReName is a bare name that is placed in the source's folder: "C:\d\a.txt" with "b.txt"
    ''' targets "C:\d\b.txt". Dir with vbDirectory makes the existence checks match folders as well
    ''' as files.
    ''' </summary>
    Public Function RenameFile(ByRef asFilePath As String, ByRef asReName As String) As Short
        Dim liLoop As Short
        Dim liDoingFlg As Short
        Dim lsDestPath As String
        RenameFile = -1
        If Dir(asFilePath, vbDirectory) = "" Then
            RenameFile = 1
            Application.DoEvents()
            Exit Function
        End If
        On Error GoTo L_Exit
        If LOOPCNT <= liLoop Then
            Application.DoEvents()
            Exit Function
        End If

        If liLoop = 0 Then
            '初回ループ時にリネーム
            lsDestPath = GetDir(asFilePath, 1) & asReName
            Call Rename(asFilePath, lsDestPath)
        End If
        liDoingFlg = 0
        Do While liDoingFlg <= WAITCNT
            Application.DoEvents()
            If Dir(lsDestPath, vbDirectory) <> "" Then
                RenameFile = 0
                Application.DoEvents()
                Exit Function
            Else
                '処理中
                liDoingFlg = liDoingFlg + 1
            End If
        Loop
L_Exit:
        On Error GoTo 0
        Application.DoEvents()
    End Function

    ''' <summary>
    ''' Adds only the missing quotes: C:\My Dir\x becomes "C:\My Dir\x", and an already quoted path
    ''' is unchanged. A lone " counts as both opening and closing quote and is returned as is. Empty
    ''' input returns "".
    ''' </summary>
    Public Function LongName(ByRef asFilePath As String) As String
        Dim lFlg_header As Boolean
        Dim lFlg_footer As Boolean
        LongName = ""
        If asFilePath = "" Then
            Exit Function
        End If

        lFlg_header = False
        If Mid(asFilePath, 1, 1) = """" Then
            lFlg_header = True
        End If

        lFlg_footer = False
        If Mid(asFilePath, Len(asFilePath), 1) = """" Then
            lFlg_footer = True
        End If

        LongName = IIf(lFlg_header, "", """") & asFilePath & IIf(lFlg_footer, "", """")
    End Function

    ''' <summary>
    ''' Blocks the calling thread for the whole period, then pumps messages once. alSecond * 1000 is
    ''' Integer arithmetic, so values above 2147483 overflow.
    ''' </summary>
    Public Sub ProcWait(ByRef alSecond As Integer)
        Dim lSecond As Integer
        lSecond = alSecond * 1000
        Sleep(lSecond)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Uses the first free name from asToFilePath.old.0 to .old.99 to park the existing target,
    ''' then copies the source in, deletes the backup and deletes the source. Returns 0 on full
    ''' success, 1 when the source is missing and -1 on any failed step.
    ''' </summary>
    Public Function ReplaceFile(ByRef asFrFilePath As String, ByRef asToFilePath As String) As Short
        Dim lsBackName As String
        Dim liLoop As Short
        ReplaceFile = 0
        For liLoop = 0 To 99
            lsBackName = asToFilePath & ".old." & CStr(liLoop)
            If File.Exists(lsBackName) = False Then
                '既存ファイルのバックアップ先ファイル名決定~
                Exit For
            End If
        Next
        ' Exit For leaves liLoop at the free index; only a loop that ran through all 100 names
        ' ends at 100.
        If liLoop = 100 Then
            ReplaceFile = -1
            Exit Function
        End If
        Dim lsErrString As String
        If File.Exists(asFrFilePath) = True Then
            ReplaceFile = 0
            If File.Exists(asToFilePath) = True Then
                '既存ファイルのバックアップ
                If RenameFile(asToFilePath, GetFile(lsBackName)) = -1 Then
                    lsErrString = "既存ファイルのバックアップに失敗しました(" & asToFilePath & ")"
                    ReplaceFile = -1
                    Exit Function
                End If
            End If
            If CopyFile(asFrFilePath, asToFilePath) = -1 Then
                lsErrString = "ファイルの入れ替え処理に失敗しました(" & asFrFilePath & ")"
                ReplaceFile = -1
                Exit Function
            End If
            '既存ファイルのバックアップの削除
            If DelFile(lsBackName) = -1 Then
                lsErrString = "既存ファイルのバックアップの削除に失敗しました(" & lsBackName & ")"
                ReplaceFile = -1
                Exit Function
            End If
        Else
            ReplaceFile = 1
        End If
        '入れ替え元ファイルの削除
        If DelFile(asFrFilePath) = -1 Then
            lsErrString = "入れ替え元ファイルの削除に失敗しました(" & asFrFilePath & ")"
        Else
            Exit Function
        End If
        ReplaceFile = -1
    End Function

    ''' <summary>
    ''' Opening in Binary mode and writing at LOF + 1 appends to the end of LOG.log under
    ''' Gs_SysPath. False stops FilePut from writing a length prefix, so the text is stored raw.
    ''' This method has no error handler, so I/O errors reach the caller.
    ''' </summary>
    Public Sub LogWrite(ByRef asString As String)
        Dim liLogFile As Short
        Dim lsLogFile As String
        Dim lsLogString As String

        lsLogString = "[" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "] " & asString & vbCrLf

        '出力ログ取得
        liLogFile = FreeFile()
        lsLogFile = Gs_SysPath & "\" & "LOG.log"
        FileOpen(liLogFile, lsLogFile, OpenMode.Binary, OpenAccess.Write)
        FilePut(liLogFile, lsLogString, LOF(liLogFile) + 1, False)
        FileClose(liLogFile)
    End Sub

    Public Sub SetLogFile(ByRef asLogFile As String)
        Ps_LogFile = asLogFile
    End Sub

    Public Sub SetLogFlg(ByRef asLogFlg As String)
        Ps_LogFlg = asLogFlg
    End Sub

    ''' <summary>
    ''' A message with oiOptLogFlg 1 is optional and is written only when the stored flag is "1";
    ''' with the default 0 it is always written. The target is asFilePath when given and the stored
    ''' log file otherwise.
    ''' </summary>
    Public Sub LogOutput(ByRef asModule As String, ByRef asMessage As String, Optional ByRef asFilePath As String = "", Optional ByRef oiOptLogFlg As Short = 0)
        Dim lsLogString As String
        Dim liLogFile As Short
        Dim lsLogFile As String
        On Error GoTo L_END
        If oiOptLogFlg = 1 AndAlso Ps_LogFlg <> "1" Then
            '実行パラメータのLOGFLGが1でない場合、ログ出力しない
            Exit Sub
        End If
        lsLogString = Format(Now, "yyyy/MM/dd HH:mm:ss") & " [" & asModule & "]" & asMessage & vbCrLf

        '出力ログ取得
        If asFilePath = "" Then
            lsLogFile = Ps_LogFile
        Else
            lsLogFile = asFilePath
        End If
        liLogFile = FreeFile()
        FileOpen(liLogFile, lsLogFile, OpenMode.Binary, OpenAccess.Write)
        FilePut(liLogFile, lsLogString, LOF(liLogFile) + 1, False)
        FileClose(liLogFile)
        On Error GoTo 0
        Exit Sub
L_END:
        ' Any failure to write the log is dropped silently. The file it left open is closed, and a
        ' failure to close it is dropped too.
        On Error GoTo -1
        On Error Resume Next
        ' A zero number means the failure came before FreeFile, so there is nothing to close.
        If liLogFile <> 0 Then FileClose(liLogFile)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' aiOpenMode is passed as the access argument; the mode is always Binary. On success aiFileNo
    ''' holds the open file number and the caller must close it. After 10 failed tries, one second
    ''' apart, it returns False.
    ''' </summary>
    Public Function FileOpen_Retry(ByVal asFileName As String, ByRef aiFileNo As Integer, ByVal aiOpenMode As Integer) As Boolean
        Dim flgRet As Boolean = False
        Dim lsMsg As String
        FileOpen_Retry = False
        Dim liCnt As Integer
        For liCnt = 1 To LOOPCNT
            Try
                aiFileNo = FreeFile()
                FileOpen(aiFileNo, asFileName, OpenMode.Binary, aiOpenMode)
                flgRet = True
                Exit For
            Catch ex As Exception
                lsMsg = asFileName & "のOPEN失敗(" & liCnt & "回目)"
                Call Pf_LogOutput("FileOpen_Retry", lsMsg)
                Call Sleep(1000)
            End Try
        Next
        If flgRet = True Then
            FileOpen_Retry = True
        End If
    End Function

End Class
