' Five send routines each take the local file named by Gs_INI_TargetDir and Gs_INI_TargetFile,
' upload it through Gf_SendProc under a remote name built from configuration codes or the current
' time, and delete the local copy only after the upload succeeds. Each follows the same order: log
' the start, get a remote directory from Pf_ChangeDirectory, check that the local file exists,
' build a one-entry "local path,remote name,byte length" record, optionally clear remote files
' with Pf_DelProc, send, then delete and log. They share module state: Ps_Msg is cleared on entry
' and holds runtime error text, and Gs_ErrMsg receives the numbered error message for the caller.
' A missing local file counts as success with nothing sent, and every failure ends in one error
' block per routine that logs and returns False.
Imports System.IO

Partial Module mdl_sftp

    '***********************************************************************************
    '       機能      :   全体で使用する変数宣言（送信・受信で使用する）
    '       機能説明  :   送信、受信それぞれで使用する変数を宣言する
    '-----------------------------------------------------------------------------------


    '***********************************************************************************
    '       機能      :   納品送信処理
    '       機能説明  :   納品データファイルを[MLK101送信フォルダ]にある
    '                     「IDS-DT」フォルダに送信を行う
    '-----------------------------------------------------------------------------------
    '       返り値    :   True    ：   納品データが無事送信できた場合
    '                     False   ：   納品データの送信ができなかった場合
    '-----------------------------------------------------------------------------------
    '       機能上の制約  : なし
    '       備考        : なし
    '-----------------------------------------------------------------------------------
    '       【変 数 名】  【 内       容 】
    '       Gs_INI_TargetDir        FTP送信対象フォルダ格納ファイル名
    '       Gs_INI_TargetFile       FTP送信対象ファイル名
    '-----------------------------------------------------------------------------------
    Private Function Pf_SendNohin() As Boolean

        Dim Ws_Befile As String             '一時ファイル名格納用

        Dim Wl_LenByte As Long              'ファイルレングス
        Dim Ws_FTPDir As String             'FTPディレクトリ移動用
        Dim Ws_ErrMsg As String                 'エラーメッセージ用
        'エラー時の内容格納
        Dim Ws_Name As String               'ファイル名格納用
        ' The result starts False, so any exit that does not pass the success label reports
        ' failure.
        Pf_SendNohin = False
        ' From here on, any runtime error, including one from file access or the calls below,
        ' jumps to the error block with Err set. Explicit GoTo jumps to that block carry their
        ' reason in Ws_ErrMsg instead.
        On Error GoTo L1_PSN_EXIT
        '///// 変数初期化　///////////////////////////////////////////////////////////
        Ws_ErrMsg = ""                                  'エラー内容初期化
        ' Ps_Msg is module-level and shared by all send routines. It is cleared here so that an
        ' earlier routine's error text does not end up in this run's Gs_ErrMsg.
        Ps_Msg = ""
        'ログ出力(開始)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")


        '///// フォルダ作成処理開始　///////////////////////////////////////////////////
        'FTP送信フォルダ移動
        Ws_FTPDir = Pf_ChangeDirectory()

        '空きフォルダが存在しない場合
        If Ws_FTPDir = "" Then
            ' An empty directory string from Pf_ChangeDirectory is the only failure checked here.
            ' Nothing has been sent or deleted yet at this point.
            Ws_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo L1_PSN_EXIT
        End If
        '///// フォルダ作成処理終了　///////////////////////////////////////////////////

        '///// 送信処理開始 ////////////////////////////////////////////////////////////
        ''//// ファイル存在チェック
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '以下の処理は行わない
            GoTo L3_PSN_EXIT
        End If

        ''/// レングスを取得

        Wl_LenByte = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)
        ' A configured record length of 0 turns the check off, which also keeps the Mod below from
        ' dividing by zero.
        If Gs_INI_SendRecLen <> 0 Then
            ' The file must hold a whole number of fixed-length records. With a record length of
            ' 128, a 1280-byte file gives 1280 Mod 128 = 0 and passes, while a 1300-byte file
            ' leaves 20 and is rejected before anything is sent.
            If Wl_LenByte Mod Gs_INI_SendRecLen <> 0 Then
                Ws_ErrMsg = "送信ファイルのレコード長が不正です。"
                ' Setting Gs_ErrMsg here gives this numbered message priority, because the error
                ' block writes the generic No.21 message only while Gs_ErrMsg is still empty.
                Gs_ErrMsg = "エラーNo.20:納品データファイルのレコード長が違います。規定レコード長:" & Gs_INI_SendRecLen
                GoTo L1_PSN_EXIT
            End If
        End If

        '納品データファイルのファイル名を算出する
        Ws_Name = "NOHIN.22" & Format(Now, "yyyyMMddHHmmss") & "." & Gs_INI_TarOCD & ".dat"
        ' Ws_Name is "NOHIN.22" followed by a 14-digit yyyyMMddHHmmss timestamp, ".",
        ' Gs_INI_TarOCD and ".dat", so two sends in the same second get the same name. The "*.tmp"
        ' wildcard built from it is passed to Gf_SendProc.
        Ws_Befile = xFILE.GetFileName(Ws_Name) & "*.tmp"

        Dim Ws_File As Object
        ' ReDim with upper bound 1 creates elements 0 and 1, but only element 1 is filled.
        ReDim Ws_File(1)
        ' The record is comma-joined as local path, remote name and the byte length measured
        ' above. For a 1280-byte file it ends in ",1280".
        Ws_File(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & Ws_Name & "," & Wl_LenByte

        '共通送信処理　Gf_SendProc
        If Gf_SendProc(Ws_FTPDir, Ws_File, Ws_Befile, True) = False Then
            ' Gf_SendProc reports failure only through its Boolean result. On this path the local
            ' file is kept, so the same data can be sent again on a later run.
            Ws_ErrMsg = "共通送信処理が異常終了しました。"
            GoTo L1_PSN_EXIT
        End If
        '///// 送信処理終了　///////////////////////////////////////////////////////////
        '///// ＰＣ納品データファイル削除処理開始　/////////////////////////////////////
        'ファイルを削除する
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            '異常終了
            Ws_ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            ' Deletion runs only after a successful upload. Reaching here therefore means the data
            ' is already on the server, yet the function still returns False.
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo L1_PSN_EXIT
        End If

        ' This log entry uses Gs_INI_ProcID alone as its first argument, without the "送信処理:"
        ' prefix that the start and end entries use.
        Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        '///// ＰＣ納品データファイル削除処理終了　/////////////////////////////////////

L3_PSN_EXIT:
        'ログ出力(終了)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        On Error GoTo 0
        ' This success path is also reached directly when the local file does not exist, so a
        ' missing file returns True with nothing sent or deleted.
        Pf_SendNohin = True
        Exit Function

L1_PSN_EXIT:
        'エラー発生時処理
        If Err.Number <> 0 Then
            ' Only runtime errors arrive here with a nonzero Err.Number. Their number and
            ' description go into the shared Ps_Msg, which then takes precedence over Ws_ErrMsg in
            ' the message built below.
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        ' When both a runtime error and an explicit reason are present, both are logged.
        If Ws_ErrMsg <> "" Then
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ws_ErrMsg)
        End If
        '>>>20220129
        Dim msg As String
        '<<<

        If Gs_ErrMsg = "" Then
            ' Gs_ErrMsg is not cleared at the start of this function. Any message already in it,
            ' whether set earlier in this run or before the call, is kept, and the No.21 text is
            ' not written.
            If Ps_Msg <> "" Then
                msg = "エラーNo.21:納品データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
                Gs_ErrMsg = msg
            Else
                msg = "エラーNo.21:納品データ送信処理にてエラーが発生しました。エラー内容：" & Ws_ErrMsg
                Gs_ErrMsg = msg
            End If
        End If

        'ログ出力(異常)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        ' Every path through the error block ends here, returning False after a final "異常終了" log
        ' entry.
        Pf_SendNohin = False

    End Function

    '***********************************************************************************
    '       機能      :   欠品送信処理
    '       機能説明  :   欠品注文データファイルを[MLK101送信フォルダ]にある
    '                     「IDS-DT」フォルダに送信を行う
    '-----------------------------------------------------------------------------------
    '       返り値    :   True    ：   欠品注文データが無事送信できた場合
    '                     False   ：   欠品注文データの送信ができなかった場合
    '-----------------------------------------------------------------------------------
    '       機能上の制約  : なし
    '       備考        : なし
    '-----------------------------------------------------------------------------------
    '       【変 数 名】  【 内       容 】
    '       Gs_INI_TargetDir        FTP送信対象フォルダ格納ファイル名
    '       Gs_INI_TargetFile       FTP送信対象ファイル名
    '-----------------------------------------------------------------------------------
    Private Function Pf_SendKeppin() As Boolean

        Dim Ws_Befile As String             '一時ファイル名格納用

        Dim Wl_LenByte As Long              'ファイルレングス
        Dim Ws_FTPDir As String             'FTPディレクトリ移動用
        Dim Ws_ErrMsg As String                 'エラーメッセージ用
        'エラー時の内容格納
        Dim Ws_Name As String               'ファイル名格納用
        ' The flow is the same as in Pf_SendNohin; only the labels, messages and remote name
        ' differ.
        Pf_SendKeppin = False
        On Error GoTo L1_PSK_EXIT
        '///// 変数初期化　///////////////////////////////////////////////////////////
        Ws_ErrMsg = ""                                  'エラー内容初期化
        Ps_Msg = ""
        'ログ出力(開始)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")


        '///// フォルダ作成処理開始　///////////////////////////////////////////////////
        'FTP送信フォルダ移動
        Ws_FTPDir = Pf_ChangeDirectory()

        '空きフォルダが存在しない場合
        If Ws_FTPDir = "" Then
            Ws_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo L1_PSK_EXIT
        End If
        '///// フォルダ作成処理終了　///////////////////////////////////////////////////

        '///// 送信処理開始 ////////////////////////////////////////////////////////////
        ''//// ファイル存在チェック
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '以下の処理は行わない
            GoTo L3_PSK_EXIT
        End If

        ''/// レングスを取得

        Wl_LenByte = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)
        If Gs_INI_SendRecLen <> 0 Then
            ' The same whole-record rule applies: the byte length must be an exact multiple of
            ' Gs_INI_SendRecLen unless that setting is 0.
            If Wl_LenByte Mod Gs_INI_SendRecLen <> 0 Then
                Ws_ErrMsg = "送信ファイルのレコード長が不正です。"
                Gs_ErrMsg = "エラーNo.20:欠品データファイルのレコード長が違います。規定レコード長:" & Gs_INI_SendRecLen
                GoTo L1_PSK_EXIT
            End If
        End If

        '欠品データファイルのファイル名を算出する
        Ws_Name = "2" & Gs_INI_TarOCD & "000.KEPP." & Format(Now, "MMddHHmmss") & ".dat"
        ' The remote name is "2", Gs_INI_TarOCD, "000.KEPP.", a 10-digit MMddHHmmss timestamp and
        ' ".dat". Because the stamp has no year, the same month, day and time in different years
        ' produce the same name.
        Ws_Befile = xFILE.GetFileName(Ws_Name) & "*.tmp"

        Dim Ws_File As Object
        ReDim Ws_File(1)
        ' This is the same single-record layout as in Pf_SendNohin, with only element 1 filled.
        Ws_File(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & Ws_Name & "," & Wl_LenByte

        '共通送信処理　Gf_SendProc
        If Gf_SendProc(Ws_FTPDir, Ws_File, Ws_Befile, True) = False Then
            ' No Pf_DelProc call precedes this upload, unlike in Pf_SendNyuin, Pf_SendBackup and
            ' Pf_SendHaisin.
            Ws_ErrMsg = "共通送信処理が異常終了しました。"
            GoTo L1_PSK_EXIT
        End If
        '///// 送信処理終了　///////////////////////////////////////////////////////////
        '///// ＰＣ欠品データファイル削除処理開始　/////////////////////////////////////
        'ファイルを削除する
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            '異常終了
            Ws_ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            ' As in Pf_SendNohin, the data is already uploaded when this message is set, and it
            ' takes priority over the generic No.21 text.
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo L1_PSK_EXIT
        End If

        Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        '///// ＰＣ欠品データファイル削除処理終了　/////////////////////////////////////

L3_PSK_EXIT:
        'ログ出力(終了)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        On Error GoTo 0
        Pf_SendKeppin = True
        Exit Function

L1_PSK_EXIT:
        'エラー発生時処理
        If Err.Number <> 0 Then
            ' Runtime error text replaces anything in Ps_Msg, which was cleared at entry.
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ws_ErrMsg <> "" Then
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ws_ErrMsg)
        End If
        '>>>20220129
        Dim msg As String
        '<<<

        If Gs_ErrMsg = "" Then
            ' When a runtime error occurred, Ps_Msg is preferred; otherwise the explicit reason in
            ' Ws_ErrMsg fills the No.21 message.
            If Ps_Msg <> "" Then
                msg = "エラーNo.21:欠品データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
                Gs_ErrMsg = msg
            Else
                msg = "エラーNo.21:欠品データ送信処理にてエラーが発生しました。エラー内容：" & Ws_ErrMsg
                Gs_ErrMsg = msg
            End If
        End If

        'ログ出力(異常)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        ' The error block always returns False, even when the upload itself completed.
        Pf_SendKeppin = False

    End Function

    '***********************************************************************************
    '       機能      :   入院送信処理
    '       機能説明  :   入院データファイルを[MLK101送信フォルダ]にある
    '                     「IDS-DT」フォルダに送信を行う
    '-----------------------------------------------------------------------------------
    '       返り値    :   True    ：   入院データが無事送信できた場合
    '                     False   ：   入院データの送信ができなかった場合
    '-----------------------------------------------------------------------------------
    '       機能上の制約  : なし
    '       備考        : なし
    '-----------------------------------------------------------------------------------
    '       【変 数 名】  【 内       容 】
    '       Gs_INI_TargetDir        FTP送信対象フォルダ格納ファイル名
    '       Gs_INI_TargetFile       FTP送信対象ファイル名
    '-----------------------------------------------------------------------------------
    Private Function Pf_SendNyuin() As Boolean

        ' This wildcard is passed to Pf_DelProc before the upload and covers names beginning with
        ' Gs_INI_KouCD and Gs_INI_TenCD and ending in ".rcv.tar".
        Dim Ws_DelFile As String            '削除用ファイル名格納
        Dim Ws_Befile As String             '一時ファイル名格納用

        Dim Wl_LenByte As Long              'ファイルレングス
        Dim Ws_FTPDir As String             'FTPディレクトリ移動用
        Dim Ws_ErrMsg As String                 'エラーメッセージ用
        'エラー時の内容格納
        Dim Ws_Name As String
        Pf_SendNyuin = False
        ' The label names match those in Pf_SendNohin, but labels are local to each procedure, so
        ' they do not clash.
        On Error GoTo L1_PSN_EXIT
        '///// 変数初期化　///////////////////////////////////////////////////////////
        Ws_ErrMsg = ""                                  'エラー内容初期化
        Ps_Msg = ""
        'ログ出力(開始)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")


        '///// フォルダ作成処理開始　///////////////////////////////////////////////////
        'FTP送信フォルダ移動
        Ws_FTPDir = Pf_ChangeDirectory()

        '空きフォルダが存在しない場合
        If Ws_FTPDir = "" Then
            Ws_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo L1_PSN_EXIT
        End If
        '///// フォルダ作成処理終了　///////////////////////////////////////////////////

        '///// 送信処理開始 ////////////////////////////////////////////////////////////
        ''//// ファイル存在チェック
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '以下の処理は行わない
            GoTo L3_PSN_EXIT
        End If

        ''/// レングスを取得
        Ws_Name = Gs_INI_KouCD & Gs_INI_TenCD & ".rcv.tar"
        ' The remote name is Gs_INI_KouCD, Gs_INI_TenCD and ".rcv.tar", with no timestamp, so
        ' every send for the same codes uses the same remote name.
        Ws_Befile = xFILE.GetFileName(Ws_Name) & "*.tmp"
        ' Unlike Pf_SendNohin and Pf_SendKeppin, no record-length check is made here; the byte
        ' length only goes into the send record.
        Wl_LenByte = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)

        Dim Ws_File As Object
        ReDim Ws_File(1)
        Ws_File(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & Ws_Name & "," & Wl_LenByte
        '共通削除処理　Pf_DelProc
        Ws_DelFile = Gs_INI_KouCD & Gs_INI_TenCD & "*.rcv.tar"
        ' Pf_DelProc receives the remote directory, the exact name about to be uploaded and the
        ' wildcard. A False result stops the routine before anything is uploaded and keeps the
        ' local file.
        If Pf_DelProc(Ws_FTPDir, Ws_Name, Ws_DelFile) = False Then
            Ws_ErrMsg = "共通削除処理が異常終了しました。"
            GoTo L1_PSN_EXIT
        End If

        '共通送信処理　Gf_SendProc
        If Gf_SendProc(Ws_FTPDir, Ws_File, Ws_Befile, True) = False Then
            ' If the upload fails after the cleanup has succeeded, the local file is still kept
            ' for another attempt.
            Ws_ErrMsg = "共通送信処理が異常終了しました。"
            GoTo L1_PSN_EXIT
        End If
        '///// 送信処理終了　///////////////////////////////////////////////////////////
        '///// ＰＣ入院データファイル削除処理開始　/////////////////////////////////////
        'ファイルを削除する
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            '異常終了
            Ws_ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo L1_PSN_EXIT
        End If

        ' The local file is removed only after both the cleanup and the upload have returned True.
        Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        '///// ＰＣ入院データファイル削除処理終了　/////////////////////////////////////

L3_PSN_EXIT:
        'ログ出力(終了)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        On Error GoTo 0
        ' A missing local file also ends here, and no Pf_DelProc call is made in that case.
        Pf_SendNyuin = True
        Exit Function

L1_PSN_EXIT:
        'エラー発生時処理
        If Err.Number <> 0 Then
            ' A runtime error raised inside Pf_DelProc or Gf_SendProc, if it reaches this
            ' procedure, is recorded here.
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ws_ErrMsg <> "" Then
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ws_ErrMsg)
        End If
        '>>>20220129
        Dim msg As String
        '<<<

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                msg = "エラーNo.21:入院データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
                Gs_ErrMsg = msg
            Else
                msg = "エラーNo.21:入院データ送信処理にてエラーが発生しました。エラー内容：" & Ws_ErrMsg
                Gs_ErrMsg = msg
            End If
        End If

        'ログ出力(異常)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        ' The error block returns False whichever step failed.
        Pf_SendNyuin = False

    End Function
    '***********************************************************************************
    '       機能      :   バックアップデータ送信処理
    '       機能説明  :   バックアップデータファイルを[MLK101送信フォルダ]にある
    '                     「IDS-DT」フォルダに送信を行う
    '-----------------------------------------------------------------------------------
    '       返り値    :   True    ：   バックアップデータが無事送信できた場合
    '                     False   ：   バックアップデータの送信ができなかった場合
    '-----------------------------------------------------------------------------------
    '       機能上の制約  : なし
    '       備考        : なし
    '-----------------------------------------------------------------------------------
    '       【変 数 名】  【 内       容 】
    '       Gs_INI_TargetDir        FTP送信対象フォルダ格納ファイル名
    '       Gs_INI_TargetFile       FTP送信対象ファイル名
    '-----------------------------------------------------------------------------------
    Private Function Pf_SendBackup() As Boolean

        Dim Ws_DelFile As String            '削除用ファイル名格納
        Dim Ws_Befile As String             '一時ファイル名格納用

        Dim Wl_LenByte As Long              'ファイルレングス
        Dim Ws_FTPDir As String             'FTPディレクトリ移動用
        Dim Ws_ErrMsg As String                 'エラーメッセージ用
        'エラー時の内容格納
        Dim Ws_Name As String
        ' The flow matches Pf_SendNyuin, with ".tar" in place of ".rcv.tar" in both the remote
        ' name and the cleanup pattern.
        Pf_SendBackup = False
        On Error GoTo L1_PSB_EXIT
        '///// 変数初期化　///////////////////////////////////////////////////////////
        Ws_ErrMsg = ""                                  'エラー内容初期化
        Ps_Msg = ""
        'ログ出力(開始)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")


        '///// フォルダ作成処理開始　///////////////////////////////////////////////////
        'FTP送信フォルダ移動
        Ws_FTPDir = Pf_ChangeDirectory()

        '空きフォルダが存在しない場合
        If Ws_FTPDir = "" Then
            Ws_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo L1_PSB_EXIT
        End If
        '///// フォルダ作成処理終了　///////////////////////////////////////////////////

        '///// 送信処理開始 ////////////////////////////////////////////////////////////
        ''//// ファイル存在チェック
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '以下の処理は行わない
            GoTo L3_PSB_EXIT
        End If

        ''/// レングスを取得
        Ws_Name = Gs_INI_KouCD & Gs_INI_TenCD & ".tar"
        ' For example, with codes "K1" and "T2" the remote name is "K1T2.tar", and the cleanup
        ' pattern below is "K1T2*.tar".
        Ws_Befile = xFILE.GetFileName(Ws_Name) & "*.tmp"
        Wl_LenByte = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)

        Dim Ws_File As Object
        ReDim Ws_File(1)
        Ws_File(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & Ws_Name & "," & Wl_LenByte
        '共通削除処理　Pf_DelProc
        Ws_DelFile = Gs_INI_KouCD & Gs_INI_TenCD & "*.tar"
        ' The cleanup must succeed before the upload is attempted. On False, nothing is uploaded
        ' and the local file stays.
        If Pf_DelProc(Ws_FTPDir, Ws_Name, Ws_DelFile) = False Then
            Ws_ErrMsg = "共通削除処理が異常終了しました。"
            GoTo L1_PSB_EXIT
        End If

        '共通送信処理　Gf_SendProc
        If Gf_SendProc(Ws_FTPDir, Ws_File, Ws_Befile, True) = False Then
            ' A failed upload after a successful cleanup also leaves the local file in place.
            Ws_ErrMsg = "共通送信処理が異常終了しました。"
            GoTo L1_PSB_EXIT
        End If
        '///// 送信処理終了　///////////////////////////////////////////////////////////
        '///// ＰＣバックアップデータファイル削除処理開始　/////////////////////////////////////
        'ファイルを削除する
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            '異常終了
            Ws_ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo L1_PSB_EXIT
        End If

        ' This log entry is written only after the upload and the local deletion both succeed.
        Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        '///// ＰＣバックアップデータファイル削除処理終了　/////////////////////////////////////

L3_PSB_EXIT:
        'ログ出力(終了)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        On Error GoTo 0
        ' This is also reached when the local file is missing, returning True with no remote
        ' cleanup done.
        Pf_SendBackup = True
        Exit Function

L1_PSB_EXIT:
        'エラー発生時処理
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ws_ErrMsg <> "" Then
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ws_ErrMsg)
        End If
        '>>>20220129
        Dim msg As String
        '<<<

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                msg = "エラーNo.21:バックアップデータ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
                Gs_ErrMsg = msg
            Else
                msg = "エラーNo.21:バックアップデータ送信処理にてエラーが発生しました。エラー内容：" & Ws_ErrMsg
                ' Without a runtime error, the reason recorded in Ws_ErrMsg becomes the error
                ' content.
                Gs_ErrMsg = msg
            End If
        End If

        'ログ出力(異常)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        ' Every failure path in this routine returns False from here.
        Pf_SendBackup = False

    End Function

    '***********************************************************************************
    '       機能      :   配信依頼データ送信処理
    '       機能説明  :   配信依頼データファイルを[MLK101送信フォルダ]にある
    '                     「IDS-DT」フォルダに送信を行う
    '-----------------------------------------------------------------------------------
    '       返り値    :   True    ：   配信依頼データが無事送信できた場合
    '                     False   ：   配信依頼データの送信ができなかった場合
    '-----------------------------------------------------------------------------------
    '       機能上の制約  : なし
    '       備考        : なし
    '-----------------------------------------------------------------------------------
    '       【変 数 名】  【 内       容 】
    '       Gs_INI_TargetDir        FTP送信対象フォルダ格納ファイル名
    '       Gs_INI_TargetFile       FTP送信対象ファイル名
    '-----------------------------------------------------------------------------------
    Private Function Pf_SendHaisin() As Boolean

        Dim Ws_DelFile As String            '削除用ファイル名格納
        Dim Ws_Befile As String             '一時ファイル名格納用

        Dim Wl_LenByte As Long              'ファイルレングス
        Dim Ws_FTPDir As String             'FTPディレクトリ移動用
        Dim Ws_ErrMsg As String                 'エラーメッセージ用

        ' Holds the comma-separated entries of Gs_INI_TargetCD. Each entry is expected to be one
        ' 10-character code handled by the loop.
        Dim WS_Targetdir As Object              '店コードの分割した値を格納する
        Dim Wl_Loop1 As Integer             'ループカウンタ
        ' This Integer local starts at 0 and counts codes whose upload succeeded. It decides below
        ' whether the local file may be deleted.
        Dim Wl_SendCnt As Integer           '送信した店コード数

        'エラー時の内容格納
        Dim Ws_Name As String
        Pf_SendHaisin = False
        On Error GoTo L1_PSA_EXIT
        '///// 変数初期化　///////////////////////////////////////////////////////////
        Ws_ErrMsg = ""                                  'エラー内容初期化
        Ps_Msg = ""
        'ログ出力(開始)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        ' Split returns one element even for an empty setting, so element 0 always exists for the
        ' check below.
        WS_Targetdir = Split(Gs_INI_TargetCD, ",")
        ' A blank first entry ends the routine as a success, with nothing sent and the local file
        ' kept, even if later entries are filled.
        If Trim(WS_Targetdir(0)) = "" Then
            GoTo L3_PSA_EXIT
        End If

        '///// ファイル存在チェック
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '以下の処理は行わない
            GoTo L3_PSA_EXIT
        End If

        '店コードの数分処理を行う
        For Wl_Loop1 = 0 To UBound(WS_Targetdir)
            ' Entries are not trimmed, so one with surrounding spaces fails this exact-length test
            ' and is skipped without being sent or logged.
            If Len(WS_Targetdir(Wl_Loop1)) <> 10 Then
                GoTo L2_PSA_Continue
            End If

            ' For example, the entry "1234567890" gives Gs_UserID "12345" & "789" = "12345789"
            ' (character 6 is dropped), Gs_INI_SubCD "0", and a password generated from those two
            ' values.
            Gs_UserID = Mid(WS_Targetdir(Wl_Loop1), 1, 5) & Mid(WS_Targetdir(Wl_Loop1), 7, 3)   '先頭5桁と7-9桁
            Gs_INI_SubCD = Mid(WS_Targetdir(Wl_Loop1), 10, 1)                                               '10桁目
            ' These globals are rewritten for each accepted code before Pf_ChangeDirectory and
            ' Gf_SendProc run in the same iteration. After the loop they keep the values of the
            ' last accepted code.
            Gs_Password = Gf_CreatePwd(Gs_UserID, Gs_INI_SubCD)                                 'ユーザID、子CDからパスワード生成

            '///// フォルダ作成処理開始　///////////////////////////////////////////////////
            'FTP送信フォルダ移動
            Ws_FTPDir = Pf_ChangeDirectory()

            '空きフォルダが存在しない場合
            If Ws_FTPDir = "" Then
                ' A failure for any code aborts the whole loop. Codes earlier in the list have
                ' already been uploaded, while the local file is kept.
                Ws_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
                GoTo L1_PSA_EXIT
            End If
            '///// フォルダ作成処理終了　///////////////////////////////////////////////////

            Ws_Name = Mid(WS_Targetdir(Wl_Loop1), 1, 9) & ".snd.tar"
            ' For "1234567890", the remote name is "123456789.snd.tar", built from the first nine
            ' characters of the entry.
            Ws_Befile = xFILE.GetFileName(Ws_Name) & "*.tmp"

            ''/// レングスを取得
            Wl_LenByte = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)
            ' The same local file is uploaded once per accepted code, and its length is measured
            ' again on each pass.
            Dim Ws_File As Object
            ReDim Ws_File(1)
            Ws_File(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & Ws_Name & "," & Wl_LenByte

            '共通削除処理　Pf_DelProc
            Ws_DelFile = Mid(WS_Targetdir(Wl_Loop1), 1, 9) & "*.snd.tar"
            ' The first cleanup uses the exact remote name and the "*.snd.tar" pattern for this
            ' code.
            If Pf_DelProc(Ws_FTPDir, Ws_Name, Ws_DelFile) = False Then
                Ws_ErrMsg = "共通削除処理が異常終了しました。"
                GoTo L1_PSA_EXIT
            End If

            '共通削除処理　Pf_DelProc
            Ws_DelFile = Mid(WS_Targetdir(Wl_Loop1), 1, 9) & "*.snd.tar-SV"
            ' The second cleanup covers the "-SV" suffix; for the example code it passes
            ' "123456789.snd.tar-SV" and "123456789*.snd.tar-SV". Both cleanups must succeed
            ' before the upload.
            If Pf_DelProc(Ws_FTPDir, Ws_Name & "-SV", Ws_DelFile) = False Then
                Ws_ErrMsg = "共通削除処理が異常終了しました。"
                GoTo L1_PSA_EXIT
            End If

            '共通送信処理　Gf_SendProc
            If Gf_SendProc(Ws_FTPDir, Ws_File, Ws_Befile, True) = False Then
                Ws_ErrMsg = "共通送信処理が異常終了しました。"
                GoTo L1_PSA_EXIT
            End If
            ' A code is counted only after its upload succeeds; skipped entries jump past this
            ' line to Next.
            Wl_SendCnt = Wl_SendCnt + 1
L2_PSA_Continue:
        Next

        ' When every code was skipped by the length check nothing was sent, so the local file is
        ' kept, as for an empty list.
        If Wl_SendCnt = 0 Then
            GoTo L3_PSA_EXIT
        End If

        '///// ＰＣ配信依頼データファイル削除処理開始　/////////////////////////////////////
        'ファイルを削除する
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            '異常終了
            Ws_ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            ' Every accepted code has been uploaded by this point, yet the routine still returns
            ' False.
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo L1_PSA_EXIT
        End If

        Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        '///// ＰＣ配信依頼データファイル削除処理終了　/////////////////////////////////////

L3_PSA_EXIT:
        'ログ出力(終了)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        On Error GoTo 0
        ' True is also returned for a blank code list, a missing local file or a list in which
        ' every entry was skipped.
        Pf_SendHaisin = True
        Exit Function

L1_PSA_EXIT:
        'エラー発生時処理
        If Err.Number <> 0 Then
            ' Runtime error text from any iteration of the loop ends up here, with no indication
            ' of which code was being processed.
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ws_ErrMsg <> "" Then
            'ログ出力(異常)
            Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ws_ErrMsg)
        End If
        '>>>20220129
        Dim msg As String
        '<<<

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                msg = "エラーNo.21:配信依頼データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
                Gs_ErrMsg = msg
            Else
                msg = "エラーNo.21:配信依頼データ送信処理にてエラーが発生しました。エラー内容：" & Ws_ErrMsg
                Gs_ErrMsg = msg
            End If
        End If

        'ログ出力(異常)
        Call Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        ' Whichever code failed, the error block returns False.
        Pf_SendHaisin = False

    End Function

End Module
