''' <summary>
''' Runs an external connection program and checks the flag file it is judged by, and also offers
''' small file, database and shell utilities. ConnectProc writes its parameters into an INI file
''' through clsFile, runs the command through clsFile and then reads the flag file at asFlgPath,
''' accepting it only when it holds OK. The other methods stand alone: one-line read and write,
''' conversion of empty values to DBNull, Jet database compaction with a backup rename, and running
''' a shell command while capturing its output. Failures come back as False, with a message in rsMsg
''' where a method takes one.
''' </summary>
Friend Class clsObject

    Dim PxFLE As clsFile
    ''' <summary>
    ''' FlgFileCheck compares the first field of the flag file to this text, ignoring case.
    ''' </summary>
    Const FLG_OK As String = "OK"
    Const FLG_NG As String = "NG"
    Const FLG_DISCON As String = "DISCONNECT"

    Public Sub New()
        PxFLE = New clsFile()
    End Sub
    ''' <summary>
    ''' Each failing step sets Msg and jumps to label_err. A runtime error also lands there, and its
    ''' number and description then replace Msg.
    ''' </summary>
    Public Function ConnectProc(ByRef rsMsg As String, _
                                ByRef asExecCmd As String, ByRef asFlgPath As String, _
                                ByRef asIniPath As String, ByRef asProcID As String, _
                                Optional ByRef osTgtDir As String = "", Optional ByRef osTgtFile As String = "") As Boolean

        ConnectProc = False
        On Error GoTo label_err

        Dim Msg As String

        '' Configの設定
        If Not PxFLE.WriteIni(asIniPath, "FTP", "PROC_ID", asProcID) Then
            Msg = "SSL-VPNへのパラメータ設定に失敗しました[PROC_ID] (" & asProcID & ")"
            GoTo label_err
        End If
        If Not PxFLE.WriteIni(asIniPath, "FTP", "TARGET_DIR", osTgtDir) Then
            Msg = "SSL-VPNへのパラメータ設定に失敗しました[TARGET_DIR] (" & osTgtDir & ")"
            GoTo label_err
        End If
        If Not PxFLE.WriteIni(asIniPath, "FTP", "TARGET_FILE", osTgtFile) Then
            Msg = "SSL-VPNへのパラメータ設定に失敗しました[TARGET_FILE] (" & osTgtFile & ")"
            GoTo label_err
        End If

        '' SSL-VPNへの接続
        If Not PxFLE.WaitShell(asExecCmd, Microsoft.VisualBasic.AppWinStyle.MinimizedFocus) = 0 Then
            Msg = "接続プログラムの起動に失敗しました"
            GoTo label_err
        End If

        If Not FlgFileCheck(asFlgPath) Then
            Msg = "SSL-VPNへの接続に失敗しました"
            GoTo label_err
        End If

        ConnectProc = True
        Exit Function
label_err:
        ' Err.Number is zero on the GoTo paths, so the message for the failed step survives.
        If Err.Number <> 0 Then Msg = Err.Number & ":" & Err.Description
        rsMsg = Msg

    End Function

    ''' <summary>
    ''' Returns True only when the file exists and its first delimited field equals OK in any case.
    ''' A missing file, any other text or a read error gives False.
    ''' </summary>
    Public Function FlgFileCheck(ByRef asFilePath As String) As Boolean
        Dim Msg As String
        Dim liFNo As Short
        Dim lsWrk As String

        FlgFileCheck = False
        On Error GoTo label_err

        If Not System.IO.File.Exists(asFilePath) Then
            Msg = "フラグファイルが存在しません"
            Exit Function
        End If

        liFNo = FreeFile()
        FileOpen(liFNo, asFilePath, OpenMode.Input, OpenAccess.Read)
        Input(liFNo, lsWrk)
        FileClose(liFNo)
        Select Case UCase(lsWrk)
            Case UCase(FLG_OK)
                FlgFileCheck = True
                Exit Function

        End Select
label_err:
        If Not liFNo = 0 Then FileClose(liFNo)

    End Function

    ''' <summary>
    ''' Reads the first line of the file. A missing file or a read error returns False and leaves
    ''' rsLineData unchanged.
    ''' </summary>
    Public Function Read1Line(ByRef asFilePath As String, ByRef rsLineData As String) As Boolean
        Dim liFNo As Short
        Dim lsWrk As String

        Read1Line = False
        On Error GoTo label_err

        If Not System.IO.File.Exists(asFilePath) Then
            Exit Function
        End If

        'ファイルの読込

        liFNo = FreeFile()
        FileOpen(liFNo, asFilePath, OpenMode.Binary, OpenAccess.Read)
        lsWrk = LineInput(liFNo)
        FileClose(liFNo)

        rsLineData = lsWrk
        Return True

label_err:
        If Not liFNo = 0 Then FileClose(liFNo)
    End Function

    ''' <summary>
    ''' Deletes the old file first, so the binary write replaces it instead of overwriting only the
    ''' start of a longer file. A -1 from DelFile aborts with False.
    ''' </summary>
    Public Function Write1Line(ByRef asFilePath As String, ByRef asLineData As String) As Boolean
        Dim liFNo As Short

        Write1Line = False
        On Error GoTo label_err

        'ファイルの削除
        If PxFLE.DelFile(asFilePath) = -1 Then
            Exit Function
        End If

        'ファイルの書込
        liFNo = FreeFile()
        FileOpen(liFNo, asFilePath, OpenMode.Binary, OpenAccess.Write)
        FilePut(liFNo, asLineData)
        FileClose(liFNo)
        ' Zeroing liFNo stops the error handler from closing the number a second time.
        liFNo = 0

        Write1Line = True
        Exit Function

label_err:
        If Not liFNo = 0 Then FileClose(liFNo)

    End Function

    ''' <summary>
    ''' Returns DBNull.Value for an empty string and the argument itself otherwise. Because the
    ''' comparison is late-bound, Nothing also compares equal to "" and maps to DBNull.
    ''' </summary>
    Public Function No2Null(ByRef avString) As Object
        If avString = "" Then
            No2Null = System.DBNull.Value
        Else
            No2Null = avString
        End If
    End Function

    ''' <summary>
    ''' Compacts the database into a work file, renames the original to a backup name and renames
    ''' the compacted copy to the original name, then deletes the backup. osOption, when given, is
    ''' placed before the provider in both connection strings.
    ''' </summary>
    Public Function MdbOptimization(ByRef asFilePath As String, ByRef rsMsg As String, Optional ByRef osOption As String = "") As Boolean
        Dim Msg As String
        Dim lsWork As String
        Dim lsOption As String
        Dim lsWorkFile As String
        Dim lsBkfile As String
        Dim lsErr As String
        Dim laJro

        MdbOptimization = False
        On Error GoTo label_err

        If osOption = "" Then
            lsOption = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        Else
            lsOption = osOption & ";Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        End If

        'ワークファイル名生成
        lsWorkFile = asFilePath & ".mdb"
        'バックアップファイル名生成
        lsBkfile = asFilePath & ".old"

        ' 最適化の実行
        laJro = CreateObject("JRO.JetEngine")
        'ワークファイルの削除
        If PxFLE.DelFile(lsWorkFile) = -1 Then
            lsErr = "最適化用ワークファイルの削除に失敗しました(" & lsWorkFile & ")"
            GoTo label_err
        End If

        '最適化の実行
        laJro.CompactDatabase(lsOption & asFilePath, lsOption & lsWorkFile)
        laJro = Nothing

        'バックアップの作成
        If PxFLE.RenameFile(asFilePath, PxFLE.GetFile(lsBkfile)) = -1 Then
            lsErr = "ファイルのバックアップに失敗しました"
            GoTo label_err
        End If

        '最適化ファイルの適用
        If PxFLE.RenameFile(lsWorkFile, PxFLE.GetFile(asFilePath)) = -1 Then
            lsErr = "最適化後ファイルの適用に失敗しました(" & lsWorkFile & ")"
            GoTo label_err
        End If


        '一時ファイルの削除
        If PxFLE.DelFile(lsBkfile) = -1 Then
            lsErr = "バックアップファイルの削除に失敗しました(" & lsBkfile & ")"
            GoTo label_err
        End If

        Return True
label_err:
        ' Releases the engine on the error path, since the success path returns before this line.
        laJro = Nothing
        If Err.Number <> 0 Then lsErr = Err.Number & ":" & Err.Description
        rsMsg = lsErr

    End Function

    ''' <summary>
    ''' Runs the command through %ComSpec% /c and waits until it ends. sResult gets stderr if there
    ''' is any, otherwise stdout when it is not empty; otherwise it is left unchanged.
    ''' </summary>
    Public Function ExecCommand(ByRef sCommand As String, ByRef sResult As String) As Boolean
        Dim Ws As Object
        Dim oExecObject As Object
        Dim lsOut As String = ""

        ExecCommand = False
        Ws = CreateObject("WScript.Shell")
        oExecObject = Ws.Exec("%ComSpec% /c " & sCommand)

        ' Standard output is read to its end while the command runs, so a command with more output
        ' than the pipe holds is not left blocked on it while the loop below waits.
        If Not oExecObject.StdOut.AtEndOfStream Then
            lsOut = oExecObject.StdOut.ReadAll
        End If
        'process is finished yet?
        Do While Not CBool(oExecObject.status)
            System.Windows.Forms.Application.DoEvents()
        Loop
        ' Any stderr output takes precedence over the stdout read above.
        If Not oExecObject.StdErr.AtEndOfStream Then
            'stdErr
            ExecCommand = True
            sResult = oExecObject.StdErr.ReadAll
        Else
            If lsOut <> "" Then
                'StdOut
                sResult = lsOut
            End If
            ExecCommand = True
        End If

        oExecObject = Nothing
        Ws = Nothing

    End Function
End Class
