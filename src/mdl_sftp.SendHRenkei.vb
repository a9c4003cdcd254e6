' Three private send routines share one pattern: when the file Gs_INI_TargetDir &
' Gs_INI_TargetFile exists, it is delivered under a name built from Gs_INI_KouCD and Gs_INI_TenCD,
' and the local source is deleted last. Pf_SendHRenkei works through Pf_ChangeDirectory,
' Pf_DelProc and Gf_SendProc, sends the data as a .tar, then writes a timestamp .txt file, sends
' it as a .date file and deletes it. Pf_SendHRenkei_LAN copies both files into the Gs_INI_SendSv
' folder under a .tmp name, checks the size, deletes the old copy and renames. Pf_SendOTC checks
' the record length and sends the data under a name that carries the time. Every error path fills
' ls_Msg, Ps_Msg or Gs_ErrMsg and logs through Pf_LogOutput.
Option Strict Off
Option Explicit On

Imports System.IO '2010.02.01 ADD FOR LAN
Partial Module mdl_sftp
    '******************************************************************************
    '処理名:送信処理
    '
    '引数:なし
    '
    '
    '
    '戻り値:True-正常終了、False-異常終了
    '
    '備考:
    '
    '
    '2010.02.01 LANの場合を追加
    '******************************************************************************
    Private Function Pf_SendHRenkei() As Boolean

        Const FUNCTION_NAME As String = "Pf_SendProc"

        Dim ls_MsgText As String      'Log使用
        Dim ls_Msg As String          'ユーザメッセージ

        Dim ls_RenkeiDateFileName As String  '日付ファイル名
        Dim ls_RenkeiTarName As String  'targzファイル名

        Dim ls_RenkeiDateFileNameFullPath As String  '日付ファイルフルパス
        Dim ls_RenkeiTarNameFullPath As String 'targzファイルパス

        Dim ls_TgtTarFile As String '送信対象ファイル名
        Dim ls_SendDir As String    '変換後フォルダ

        Dim lst_fields As Object
        Dim li_ret As Short
        Dim ll_size As Long
        Dim ls_TmpFile As String
        Dim ls_SaveFilePath As String
        '処理済みフラグ
        Pf_SendHRenkei = False

        ' Runtime errors and the explicit GoTo jumps below both land in the same handler, so the
        ' handler must work out which of the two happened.
        On Error GoTo Pf_SendHRenkei_err
        Ps_Msg = ""

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        Call Pf_LogOutput(ls_MsgText, "開始")

        '送信対象ファイルがない場合⇒正常終了
        ls_TgtTarFile = Gs_INI_TargetDir & Gs_INI_TargetFile
        ' A missing source file is not an error: nothing is sent or deleted, and the function
        ' still logs normal end and returns True.
        If System.IO.File.Exists(ls_TgtTarFile) = False Then
            '送信対象ファイルがない場合
        Else
            ' Pf_ChangeDirectory returns the folder used for the transfer, and an empty string
            ' means failure; it is only consulted when a source file exists.
            ls_SendDir = Pf_ChangeDirectory()
            If ls_SendDir = "" Then
                ls_Msg = "FTP送受信対象フォルダが設定できませんでした"
                GoTo Pf_SendHRenkei_err
            End If

            '一旦ファイルを開いてサイズを取得
            ll_size = FileLen(ls_TgtTarFile)

            ' The remote name does not depend on the local file name: KouCD "01" and TenCD "002"
            ' give "01002.tar".
            ls_RenkeiTarName = Gs_INI_KouCD & Gs_INI_TenCD & ".tar"

            '一時ファイル名
            ls_TmpFile = xFILE.GetFileName(ls_RenkeiTarName) & "*.tmp"

            '本部連携日付ファイル名
            ls_RenkeiDateFileName = Gs_INI_KouCD & Gs_INI_TenCD & ".date"

            '元ファイルの形式をとる
            ReDim lst_fields(1)
            ' ReDim lst_fields(1) makes indices 0 and 1, and only index 1 is filled, with one
            ' comma-separated record "local path,remote name,size"; the size is the local length
            ' read before sending.
            lst_fields(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & ls_RenkeiTarName & "," & ll_size

            'WITH エージェントで使用する削除は転送先から転送元を削除するため T2 -->　T1への削除を行う
            '2010.04.05 srv古書削除
            ls_TgtTarFile = Gs_INI_KouCD & Gs_INI_TenCD & "*.tar"
            '転送先の古書削除
            If Pf_DelProc(ls_SendDir, ls_RenkeiTarName, ls_TgtTarFile) = False Then
                ' Gs_ErrMsg is left empty here, so the handler fills in the generic No.21 text
                ' that carries ls_Msg.
                ls_Msg = "共通削除処理が異常終了しました。"
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "本部連携ファイルの事前削除完了　ファイル名：" & Gs_INI_KouCD & Gs_INI_TenCD & ".tar")

            ' ls_TgtTarFile is reused as the wildcard pattern for the .date pre-delete, so from
            ' here on it no longer holds the source path.
            ls_TgtTarFile = Gs_INI_KouCD & Gs_INI_TenCD & "*.date"
            '転送先の古書削除
            If Pf_DelProc(ls_SendDir, ls_RenkeiDateFileName, ls_TgtTarFile) = False Then
                ls_Msg = "共通削除処理が異常終了しました。"
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "本部連携日付ファイルの事前削除完了　ファイル名：" & Gs_INI_KouCD & Gs_INI_TenCD & ".date")

            '本部連携ファイル送信
            If Gf_SendProc(ls_SendDir, lst_fields, ls_TmpFile, True) = False Then
                ' This is reached only after both pre-deletes succeed; if it fails, the local
                ' source file is kept and will be picked up again on the next run.
                ls_Msg = "共通送信処理が異常終了しました。"
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "本部連携ファイルの送信完了　ファイル名：" & Gs_INI_KouCD & Gs_INI_TenCD & ".tar")

            '2010.04.05 本部連携日付ファイル本部連携用の処理を追加
            ls_TgtTarFile = Gs_INI_KouCD & Gs_INI_TenCD & ".txt"

            '送信用の日付ファイル作成
            li_ret = FreeFile()
            ' The date file is created only after the tar send succeeds. It is written locally as
            ' KouCD&TenCD.txt in the target folder, and the record below sends it under the .date
            ' name.
            ls_SaveFilePath = Gs_INI_TargetDir & ls_TgtTarFile
            FileOpen(li_ret, ls_SaveFilePath, OpenMode.Binary, OpenAccess.Write)
            ' The content is the current time in "yyyy/MM/dd HH:mm:ss" form (19 characters)
            ' followed by CRLF.
            FilePut(li_ret, Format(Now, "yyyy/MM/dd HH:mm:ss") & vbCrLf)
            FileClose(li_ret)

            '一旦ファイルを開いてサイズを取得
            ll_size = FileLen(ls_SaveFilePath)
            '一時ファイル名
            ls_TmpFile = xFILE.GetFileName(ls_TgtTarFile) & "*.tmp"

            '元ファイルの形式をとる
            ReDim lst_fields(1)
            ' Same record layout as the tar send: the local .txt path, the remote .date name and
            ' its length as just measured.
            lst_fields(1) = ls_SaveFilePath & "," & ls_RenkeiDateFileName & "," & ll_size

            '日付ファイル送信
            '2010.04.05 日付ファイルの送信処理の追加
            If Gf_SendProc(ls_SendDir, lst_fields, ls_TmpFile, True) = False Then
                ls_Msg = "日付ファイルの送信ができませんでした。" & _
                "ファイル名：" & ls_SaveFilePath
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "本部連携日付ファイルの送信完了　ファイル名：" & Gs_INI_KouCD & Gs_INI_TenCD & ".date")

            '送信済日付ファイルを削除
            If xFILE.DelFile(ls_SaveFilePath) = -1 Then
                ' Here only a DelFile result of -1 counts as failure, while the source deletion
                ' below treats any nonzero result as failure.
                ls_Msg = "送信済日付ファイルの削除が失敗しました。" & _
                "ファイル名：" & ls_SaveFilePath
                ' Setting Gs_ErrMsg here means the handler keeps this specific No.25 text instead
                ' of replacing it with No.21.
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" & _
                "ファイル名：" & ls_SaveFilePath
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "PCの日付ファイルの削除完了　ファイル名：" & ls_SaveFilePath)

            '送信済みファイル削除へ
            If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
                ' The source is deleted only after both sends and the date-file cleanup succeed,
                ' so a failure in any earlier step leaves it to be resent.
                ls_Msg = "送信済ファイルの削除が失敗しました。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                GoTo Pf_SendHRenkei_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        Call Pf_LogOutput(ls_MsgText, "正常終了")
        ' True is returned both after a full send and when there was no source file.
        Pf_SendHRenkei = True

        On Error GoTo 0
        Exit Function

' After a GoTo, Err.Number is 0 and only ls_Msg is set; after a runtime error, ls_Msg may be empty
' and Err supplies the text.
Pf_SendHRenkei_err:
        If Err.Number <> 0 Then
            ' Ps_Msg is set only for runtime errors, and it takes precedence over ls_Msg when the
            ' generic message is built below.
            Ps_Msg = "異常終了" & "<" & Err.Number & ">" & Err.Description
            ls_MsgText = "送信処理:" & Gs_INI_ProcID
            Call Pf_LogOutput(ls_MsgText, Ps_Msg)
        End If

        'エラーメッセージ
        If ls_Msg <> "" Then
            '処理状況ログ
            ls_MsgText = "送信処理:" & Gs_INI_ProcID
            Call Pf_LogOutput(ls_MsgText, ls_Msg)
        End If

        'グローバルエラー変数:Gs_ErrMsgに値が設定されていないならメッセージ設定
        If Gs_ErrMsg = "" Then
            ' Example: a failed Gf_SendProc jump leaves Err.Number 0 and Ps_Msg "", so Gs_ErrMsg
            ' becomes No.21 followed by "共通送信処理が異常終了しました。", unless Gs_ErrMsg already held text.
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:本部連携データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:本部連携データ送信処理にてエラーが発生しました。エラー内容：" & ls_Msg
            End If
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        ' Execution falls out of the handler with the False set at the top still in place.
        Call Pf_LogOutput(ls_MsgText, "異常終了")

        '処理終了
    End Function
    '******************************************************************************
    '処理名:送信処理
    '
    '引数:なし
    '
    '
    '
    '戻り値:True-正常終了、False-異常終了
    '
    '備考:
    '
    '******************************************************************************
    Private Function Pf_SendHRenkei_LAN() As Boolean

        Const FUNCTION_NAME As String = "Pf_SendProc"

        Dim ls_MsgText As String      'Log使用
        Dim ls_Msg As String          'ユーザメッセージ

        Dim ls_RenkeiDateFileName As String  '日付ファイル名
        Dim ls_RenkeiTarName As String  'targzファイル名
        Dim ls_TmpTarName As String

        Dim ls_RenkeiDateFileNameFullPath As String  '日付ファイルフルパス
        Dim ls_RenkeiTarNameFullPath As String 'targzファイルパス

        Dim ls_TgtTarFile As String '送信対象ファイル名
        Dim ll_size As Long

        Dim li_ret As Short
        '処理済みフラグ
        Pf_SendHRenkei_LAN = False

        ' This routine has no Pf_ChangeDirectory or Gf_SendProc step; file paths are made by
        ' joining Gs_INI_SendSv directly with a file name, so that setting must end with a path
        ' separator.
        On Error GoTo Pf_SendHRenkei_LAN_err
        Ps_Msg = ""

        ls_MsgText = "送信処理:" & Gs_INI_ProcID & "(LAN)"
        Call Pf_LogOutput(ls_MsgText, "開始")

        ls_TgtTarFile = Gs_INI_TargetDir & Gs_INI_TargetFile
        If System.IO.File.Exists(ls_TgtTarFile) = False Then
            '送信対象ファイルがない場合
        Else
            ll_size = FileLen(ls_TgtTarFile)

            '一時ファイル名
            ls_TmpTarName = Gs_INI_KouCD & Gs_INI_TenCD & ".tmp"
            '本部連携ファイル名
            ls_RenkeiTarName = Gs_INI_KouCD & Gs_INI_TenCD & ".tar"

            ' The copy goes to a .tmp name first, so the .tar name on the server appears only
            ' through the rename further down, after the size check.
            If xFILE.CopyFile(ls_TgtTarFile, Gs_INI_SendSv & ls_TmpTarName) = -1 Then
                ls_Msg = "指定サーバへ本部連携ファイルがコピーできませんでした。" & _
                "ファイル名：" & ls_TgtTarFile & _
                "コピー先フォルダ:" & Gs_INI_SendSv
                Gs_ErrMsg = "エラーNo.25:指定サーバへ本部連携ファイルがコピーできませんでした。" & _
                "ファイル名：" & ls_TgtTarFile
                GoTo Pf_SendHRenkei_LAN_err
            End If

            ' The local size read before the copy is compared with the length of the server copy.
            ' For example, 10240 against 8192 ends with No.26 and leaves the old .tar on the
            ' server untouched.
            If ll_size <> FileLen(Gs_INI_SendSv & ls_TmpTarName) Then
                ls_Msg = "指定サーバへ本部連携データが正常にコピーできませんでした。" & _
                "ファイル名：" & ls_TgtTarFile
                Gs_ErrMsg = "エラーNo.26:指定サーバへ本部連携ファイルが正常にコピーできませんでした。" & _
                "ファイル名：" & ls_TgtTarFile
                GoTo Pf_SendHRenkei_LAN_err
            End If

            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                              "サーバへファイルコピー PCファイル名" & ls_TgtTarFile & _
                              " --> サーバファイル名：" & Gs_INI_SendSv & ls_TmpTarName)

            '本部連携ファイル名
            If xFILE.DelFile(Gs_INI_SendSv & ls_RenkeiTarName) = -1 Then
                ' The existing server .tar is deleted before the rename so the new name is free;
                ' only a -1 result counts as failure.
                ls_Msg = "指定サーバの本部連携データが削除できませんでした。" & _
                "ファイル名：" & ls_RenkeiTarName
                Gs_ErrMsg = "エラーNo.29:指定サーバのファイルが削除できませんでした。" & _
                "ファイル名：" & ls_RenkeiTarName
                GoTo Pf_SendHRenkei_LAN_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                              "サーバファイルの削除　ファイル名：" & Gs_INI_SendSv & ls_RenkeiTarName)

            ' The new name is passed without the folder, while the old name is a full server path.
            If xFILE.RenameFile(Gs_INI_SendSv & ls_TmpTarName, ls_RenkeiTarName) = -1 Then
                ls_Msg = "指定サーバの本部連携データのファイル名が変更できませんでした。" & _
                "ファイル名：" & Gs_INI_SendSv & ls_TmpTarName
                Gs_ErrMsg = "エラーNo.30:指定サーバのファイル名が変更できませんでした。" & _
                "ファイル名：" & Gs_INI_SendSv & ls_TmpTarName
                GoTo Pf_SendHRenkei_LAN_err
            End If

            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                              "サーバファイル名の変更:" & Gs_INI_SendSv & ls_TmpTarName & _
                              " --> " & ls_RenkeiTarName)

            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                              "コピーファイル名：" & Gs_INI_SendSv & ls_RenkeiTarName & _
                              ",ファイルサイズ：" & ll_size)

            ' The same .tmp name is reused for the date file; it is free again because the tar
            ' copy was renamed away from it.
            ls_TgtTarFile = Gs_INI_TargetDir & Gs_INI_KouCD & Gs_INI_TenCD & ".txt"
            ls_TmpTarName = Gs_INI_KouCD & Gs_INI_TenCD & ".tmp"
            ls_RenkeiDateFileName = Gs_INI_KouCD & Gs_INI_TenCD & ".date"

            li_ret = FreeFile()
            ' The date file is written into the local target folder as .txt with the same
            ' timestamp-plus-CRLF content as in Pf_SendHRenkei.
            FileOpen(li_ret, ls_TgtTarFile, OpenMode.Binary, OpenAccess.Write)
            FilePut(li_ret, Format(Now, "yyyy/MM/dd HH:mm:ss") & vbCrLf)
            FileClose(li_ret)

            If xFILE.CopyFile(ls_TgtTarFile, Gs_INI_SendSv & ls_TmpTarName) = -1 Then
                ls_Msg = "指定サーバへ本部連携 日付ファイルがコピーできませんでした。" & _
                         "ファイル名：" & ls_TgtTarFile & _
                         "コピー先フォルダ:" & Gs_INI_SendSv
                Gs_ErrMsg = "エラーNo.32:指定サーバへファイルがコピーできませんでした。ファイル名：" & ls_TgtTarFile
                GoTo Pf_SendHRenkei_LAN_err
            End If

            ' ll_size now holds the length of the server copy of the date file, not the tar size,
            ' and the log line below reports this value.
            ll_size = FileLen(Gs_INI_SendSv & ls_TmpTarName)

            ' Unlike the tar check, the success path sits inside the If, and a size mismatch goes
            ' to the Else branch with No.33.
            If ll_size = FileLen(ls_TgtTarFile) Then
                Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                                  "サーバへファイルコピー PCファイル名" & ls_TgtTarFile & _
                                  " --> サーバファイル名：" & Gs_INI_SendSv & ls_TmpTarName)

                ' The old server .date is removed and the .tmp is then renamed to .date, the same
                ' delete-then-rename order used for the .tar.
                If xFILE.DelFile(Gs_INI_SendSv & ls_RenkeiDateFileName) = -1 Then
                    ls_Msg = "指定サーバの本部連携 日付ファイルが削除できませんでした。" & _
                    "ファイル名：" & Gs_INI_SendSv & ls_RenkeiDateFileName
                    Gs_ErrMsg = "エラーNo.29:指定サーバのファイルが削除できませんでした。" & _
                    "ファイル名：" & Gs_INI_SendSv & ls_RenkeiDateFileName
                    GoTo Pf_SendHRenkei_LAN_err
                End If
                Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                                  "サーバファイルの削除　ファイル名：" & Gs_INI_SendSv & ls_RenkeiDateFileName)

                If xFILE.RenameFile(Gs_INI_SendSv & ls_TmpTarName, ls_RenkeiDateFileName) = -1 Then
                    ls_Msg = "指定サーバの本部連携ファイルのファイル名が変更できませんでした。" & _
                    "ファイル名：" & Gs_INI_SendSv & ls_TmpTarName
                    Gs_ErrMsg = "エラーNo.30:指定サーバのファイル名が変更できませんでした。" & _
                    "ファイル名：" & Gs_INI_SendSv & ls_TmpTarName
                    GoTo Pf_SendHRenkei_LAN_err
                End If

                Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                                  "サーバファイル名の変更:" & Gs_INI_SendSv & ls_TmpTarName & _
                                  " --> " & ls_RenkeiDateFileName)

                Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", _
                                  "コピーファイル名：" & Gs_INI_SendSv & ls_RenkeiDateFileName & _
                                  ",ファイルサイズ：" & ll_size)
            Else
                ls_Msg = "指定サーバへ本部連携 日付ファイルが正常にコピーできませんでした。" & _
                "ファイル名：" & ls_TgtTarFile
                Gs_ErrMsg = "エラーNo.33:指定サーバへファイルが正常にコピーできませんでした。ファイル名：" & ls_TgtTarFile
                GoTo Pf_SendHRenkei_LAN_err
            End If

            '送信済みファイル削除へ
            If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
                ' The local date .txt is not deleted in this routine; only the source file is
                ' removed, and only after both server files are in place.
                ls_Msg = "コピー済ファイルの削除が失敗しました。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                GoTo Pf_SendHRenkei_LAN_err
            End If
            ' This log line uses Gs_INI_ProcID without the "(LAN)" suffix, unlike the other lines
            ' in this routine.
            Call Pf_LogOutput(Gs_INI_ProcID, "PCのコピー済みファイルの削除完了　ファイル名：" & _
                              Gs_INI_TargetDir & Gs_INI_TargetFile)
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID & "(LAN)"
        Call Pf_LogOutput(ls_MsgText, "正常終了")
        ' True is returned both after a full copy and when there was no source file.
        Pf_SendHRenkei_LAN = True

        On Error GoTo 0
        Exit Function

Pf_SendHRenkei_LAN_err:
        If Err.Number <> 0 Then
            ' The handler follows the same rules as Pf_SendHRenkei; only the log prefix and the
            ' No.21 text carry "(LAN)".
            Ps_Msg = "異常終了" & "<" & Err.Number & ">" & Err.Description
            ls_MsgText = "送信処理:" & Gs_INI_ProcID & "(LAN)"
            Call Pf_LogOutput(ls_MsgText, Ps_Msg)
        End If

        'エラーメッセージ
        If ls_Msg <> "" Then
            '処理状況ログ
            ls_MsgText = "送信処理:" & Gs_INI_ProcID & "(LAN)"
            Call Pf_LogOutput(ls_MsgText, ls_Msg)
        End If

        'グローバルエラー変数:Gs_ErrMsgに値が設定されていないならメッセージ設定
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:本部連携データ送信処理(LAN)にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:本部連携データ送信処理(LAN)にてエラーが発生しました。エラー内容：" & ls_Msg
            End If
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID & "(LAN)"
        Call Pf_LogOutput(ls_MsgText, "異常終了")

        '処理終了
    End Function

    '******************************************************************************
    '処理名:送信処理
    '
    '引数:なし
    '
    '
    '
    '戻り値:True-正常終了、False-異常終了
    '
    '備考:
    '
    '******************************************************************************
    Private Function Pf_SendOTC() As Boolean

        Const FUNCTION_NAME As String = "Pf_SendProc"

        Dim ll_size As Long '一旦ファイルを開いてサイズを取得

        '処理済みフラグ
        Pf_SendOTC = False

        Dim ls_MsgText As String      'Log使用
        Dim ls_Msg As String          'ユーザメッセージ

        Dim ls_SendDir As String  '変換後フォルダ

        Dim iFileNum As Short

        On Error GoTo Pf_SendOTC_err

        'メッセージを初期化する
        ls_Msg = ""
        Ps_Msg = ""

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        Call Pf_LogOutput(ls_MsgText, "開始")

        '-----------------------------------------------------------------------
        '送信対象ファイルの作成が済んでいるか否かをチェックする

        ls_SendDir = Pf_ChangeDirectory()
        ' Pf_ChangeDirectory is called before the file-existence check here, so an empty folder
        ' result fails the run even when there is nothing to send.
        If ls_SendDir = "" Then
            ls_Msg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_SendOTC_err
        End If

        '送信対象ファイル名をチェック
        '送信対象ファイルがない場合⇒正常終了
        If System.IO.File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then
            '送信対象ファイルがない場合
        Else

            '一旦ファイルを開いてサイズを取得
            ll_size = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)

            '------------------------------------------------------------------------
            'OTCのレコードの場合、送信しないため固定長ファイルの長さはここで確認する
            If Gs_INI_SendRecLen <> 0 Then
                'ファイルレングスはGs_INI_RecLenで割り切れるか？
                If (ll_size Mod Gs_INI_SendRecLen) <> 0 Then
                    ' A Gs_INI_SendRecLen of 0 skips this check. With 128, a 1280-byte file passes
                    ' (10 records) and a 1300-byte file fails (remainder 20); an empty file always
                    ' passes because 0 Mod n is 0.
                    ls_Msg = "送信ファイルのレコード長が不正です。"
                    ' The specific No.20 message is set here, so the handler does not replace it
                    ' with No.21.
                    Gs_ErrMsg = "エラーNo.20:発注データファイルのレコード長が違います。規定" & _
                                "レコード長:" & Gs_INI_SendRecLen
                    GoTo Pf_SendOTC_err
                End If
            End If

            Dim ls_SrcFile As String
            Dim Pa_FieldsData As Object
            Dim ls_TmpFile As String
            ' The name is "1", then KouCD and TenCD, then ".HATYU.", then MMddHHmmss, then ".dat".
            ' It has no year and one-second resolution, so two sends in the same second get the
            ' same name.
            ls_SrcFile = "1" & Gs_INI_KouCD & Gs_INI_TenCD & ".HATYU." & Format(Now, "MMddHHmmss") & ".dat"

            '一時ファイル名
            ls_TmpFile = xFILE.GetFileName(ls_SrcFile) & "*.tmp"

            ReDim Pa_FieldsData(1)
            ' With KouCD "01", TenCD "002" and a send at 14:07:09 on the fifth of March, the
            ' remote name is "101002.HATYU.0305140709.dat"; the record layout matches the other
            ' sends.
            Pa_FieldsData(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & ls_SrcFile & "," & ll_size

            '送信処理
            If Gf_SendProc(ls_SendDir, Pa_FieldsData, ls_TmpFile, True) = False Then
                ' If the send fails, the local file is kept, and the next run sends it under a new
                ' time-based name.
                ls_Msg = "共通送信処理が異常終了しました。"
                GoTo Pf_SendOTC_err
            End If

            '送信済みファイル削除へ
            If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
                ' Any nonzero result from DelFile counts as failure here.
                ls_Msg = "送信済ファイルの削除が失敗しました。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" & _
                "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
                GoTo Pf_SendOTC_err
            End If
            Call Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile)
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        Call Pf_LogOutput(ls_MsgText, "正常終了")
        ' True is returned both after a successful send and when there was no source file.
        Pf_SendOTC = True

        On Error GoTo 0
        Exit Function

Pf_SendOTC_err:
        If Err.Number <> 0 Then
            ' Ps_Msg is filled only for runtime errors; jumps made with GoTo leave Err.Number at
            ' 0.
            Ps_Msg = "異常終了" & "<" & Err.Number & ">" & Err.Description
            ls_MsgText = "送信処理:" & Gs_INI_ProcID
            Call Pf_LogOutput(ls_MsgText, Ps_Msg)
        End If

        'エラーメッセージ
        If ls_Msg <> "" Then
            '処理状況ログ
            ls_MsgText = "送信処理:" & Gs_INI_ProcID
            Call Pf_LogOutput(ls_MsgText, ls_Msg)
        End If

        'グローバルエラー変数:Gs_ErrMsgに値が設定されていないならメッセージ設定
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                ' Gs_ErrMsg is set only when it is still empty, so the No.20 and No.25 texts set
                ' earlier are kept.
                Gs_ErrMsg = "エラーNo.21:OTCデータ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:OTCデータ送信処理にてエラーが発生しました。エラー内容：" & ls_Msg
            End If
        End If

        ls_MsgText = "送信処理:" & Gs_INI_ProcID
        Call Pf_LogOutput(ls_MsgText, "異常終了")

        '処理終了
    End Function


End Module
