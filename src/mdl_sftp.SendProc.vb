' Uploads local files to a server folder through the xSFTP helpers and then checks them against a
' fresh remote listing. Pf_SendVerup, Pf_SendMivirex and Pf_SendCoop each get the remote folder
' from Pf_ChangeDirectory. Each builds a one-entry list of "local path,server name,byte size"
' strings and passes it to Gf_SendProc, which uploads, matches name and size, and renames away the
' temporary name. Pf_DelProc removes an existing server file by exact name before an upload. All
' of them report failure through the shared Ps_Msg and Gs_ErrMsg, and an existing Gs_ErrMsg is
' never overwritten.
Imports System.IO

Partial Module mdl_sftp

    '=========================================================================================
    '機      能）バージョンアップファイルのセンタ送信を行う
    '戻  り  値）True=正常終了,False=異常終了
    '備      考）処理ID:SEND
    '=========================================================================================
    Private Function Pf_SendVerup() As Boolean

        ' The function only returns True when control reaches PF_SEND_VERUP_END; every failure
        ' path lands in PF_ERR_SEND_VERUP, which logs and falls out of the function, so this
        ' initial False is what the caller sees.
        Pf_SendVerup = False                        '戻り値(正常時値セット)
        On Error GoTo PF_ERR_SEND_VERUP             '例外トラップ

        Dim wfErrMSg As String                      '非例外エラー書出域
        Dim wShwFileNm As String                    '送信ファイル書出域
        Dim wCrtTmpFileNm As String                 '一時ファイル作成域
        Dim wCrtDateFileNm As String                'バージョンアップ日付ファイル書込域
        Dim wCrtDelFileNm As String                 '一時ファイル削除域
        Dim wfTargetFileNm As String                'ファイル作成用フルパス
        Dim wFileNo As Short                        'ファイルナンバー
        Dim wSendVerupFile As Object                '送信ファイルリスト退避域
        Dim wFileSize As Long                       'ファイルサイズ
        Dim wfFolder As String                      'フォルダ作成用パス

        '===== 処理開始 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")
        ' Ps_Msg is cleared because the error handlers here and in Gf_SendProc and Pf_DelProc pick
        ' it over wfErrMSg whenever it is non-empty, so a message left from an earlier call would
        ' otherwise be reported again.
        Ps_Msg = ""

        '=====　送信ファイルの存在をチェックする
        wfTargetFileNm = Gs_INI_TargetDir & Gs_INI_TargetFile
        ' A missing source file jumps straight to the normal end and returns True, before any
        ' folder lookup or server contact.
        If File.Exists(wfTargetFileNm) = False Then         'ファイル無は通常処理なし
            GoTo PF_SEND_VERUP_END
        End If

        '===== 転送先フォルダ作成
        wfFolder = Pf_ChangeDirectory()
        ' Pf_ChangeDirectory signals failure with an empty string, which is turned into a
        ' non-exception error here.
        If wfFolder = "" Then
            wfErrMSg = "FTP送受信対象フォルダが設定できませんでした"            'err
            GoTo PF_ERR_SEND_VERUP
        End If

        '===== サーバのファイルを退避するため、一時ファイル名変更
        'ファイルサイズ取得
        wFileSize = FileLen(wfTargetFileNm)
        'バージョンアップファイル
        wShwFileNm = "NewVersion.tar"                                       '送信データファイル名称
        ' This pattern is passed to Gf_SendProc as the listing filter used after the upload;
        ' inside that filtered listing it looks for GetFileName of the server name plus ".tmp".
        wCrtTmpFileNm = xFILE.GetFileName(wShwFileNm) & "*.tmp"             '一時ファイル作成名称
        'バージョンアップ日付ファイル
        wCrtDateFileNm = "NewVersion.date"                                  '送信データファイル名称
        ReDim wSendVerupFile(1)
        wSendVerupFile(1) = Gs_INI_TargetDir & Gs_INI_TargetFile & "," & wShwFileNm & "," & wFileSize
        wCrtDelFileNm = "NewVersion*.tar"                                   '一時ファイル作成名称

        '=====　事前にチェックする　=====
        If Pf_DelProc(wfFolder, wShwFileNm, wCrtDelFileNm) = False Then
            wfErrMSg = "共通削除処理が異常終了しました。"
            GoTo PF_ERR_SEND_VERUP
        End If
        Pf_LogOutput(Gs_INI_ProcID, "バージョンアップファイルの事前削除完了　ファイル名：NewVersion.tar")

        '送信日付ファイル事前チェック
        wCrtDelFileNm = "NewVersion*.date"                      '一時ファイル作成名称
        If Pf_DelProc(wfFolder, wCrtDateFileNm, wCrtDelFileNm) = False Then
            wfErrMSg = "共通削除処理が異常終了しました。"
            GoTo PF_ERR_SEND_VERUP
        End If
        Pf_LogOutput(Gs_INI_ProcID, "バージョンアップ日付ファイルの事前削除完了　ファイル名：NewVersion.date")

        '===== ファイル送信処理呼び出し　=====
        If Gf_SendProc(wfFolder, wSendVerupFile, wCrtTmpFileNm) = False Then
            wfErrMSg = "共通送信処理が異常終了しました。"
            GoTo PF_ERR_SEND_VERUP
        End If
        Pf_LogOutput(Gs_INI_ProcID, "バージョンアップファイルの送信完了　ファイル名：NewVersion.tar")


        '===== 送信日付ファイルを作成する　=====
        wShwFileNm = "NewVersion.txt"
        ' The date file is written locally in the same target directory. It holds the current time
        ' as "yyyy/MM/dd HH:mm:ss" plus a line break, and its size is read only after FileClose so
        ' it covers everything written.
        wFileNo = FreeFile()                                            'ファイル№取得
        wfTargetFileNm = Gs_INI_TargetDir & wShwFileNm                  'フルパス作成
        FileOpen(wFileNo, wfTargetFileNm, OpenMode.Binary, OpenAccess.Write)
        FilePut(wFileNo, Format(Now(), "yyyy/MM/dd HH:mm:ss") & vbNewLine)
        FileClose(wFileNo)
        'ファイルサイズ取得
        wFileSize = FileLen(wfTargetFileNm)

        'バージョンアップ日付ファイル
        wCrtTmpFileNm = xFILE.GetFileName(wShwFileNm) & "*.tmp"                      '一時ファイル作成名称
        ReDim wSendVerupFile(1)
        ' The local file is NewVersion.txt, but the server name in the entry is NewVersion.date.
        ' The listing pattern above comes from the local name, while the expected server temp name
        ' comes from the server name.
        wSendVerupFile(1) = wfTargetFileNm & "," & wCrtDateFileNm & "," & wFileSize

        '送信ファイル送信
        If Gf_SendProc(wfFolder, wSendVerupFile, wCrtTmpFileNm) = False Then
            wfErrMSg = "日付ファイルの送信ができませんでした。" _
                        & "ファイル名：" & wfTargetFileNm
            GoTo PF_ERR_SEND_VERUP
        End If
        Pf_LogOutput(Gs_INI_ProcID, "バージョンアップ日付ファイルの送信完了　ファイル名：NewVersion.date")

        ' This check treats only -1 as failure, while the source-file check below treats any
        ' non-zero result as failure.
        If xFILE.DelFile(wfTargetFileNm) = -1 Then                      'ファイル削除
            wfErrMSg = "送信済日付ファイルの削除が失敗しました。" _
                        & "ファイル名：" & wfTargetFileNm
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" _
                        & "ファイル名：" & wfTargetFileNm
            GoTo PF_ERR_SEND_VERUP
        End If
        Pf_LogOutput(Gs_INI_ProcID, "PCの日付ファイルの削除完了　ファイル名：" _
                        & wfTargetFileNm)

        '送信した実ファイル削除
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then
            wfErrMSg = "送信済ファイルの削除が失敗しました。" _
                        & "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" _
                        & "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo PF_ERR_SEND_VERUP          'ファイル削除
        End If
        Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" _
                            & Gs_INI_TargetDir & Gs_INI_TargetFile)

' Reached both after a complete send and when there was nothing to send.
PF_SEND_VERUP_END:
        '===== 処理終了 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_SendVerup = True                             '戻り値セット
        On Error GoTo 0                                 '例外トラップ解除
        Exit Function

' Entered either by GoTo with wfErrMSg set, or by a runtime error with Err.Number set; both are
' logged if present.
PF_ERR_SEND_VERUP:
        '===== 例外エラー処理 =====
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了" _
                    & "<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        '===== エラーメッセージ
        If wfErrMSg <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, wfErrMSg)
        End If

        ' Gs_ErrMsg is only filled when empty, so a more specific message stays. Examples are
        ' No.25 set here, or No.15/No.16 set by Gf_SendProc. It is never cleared in this file, so
        ' a message left by an earlier step also blocks this one.
        If Gs_ErrMsg = "" Then           '各種処理でGs_ErrMsgをセットしているものを除く
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:バージョンアップ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:バージョンアップ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & wfErrMSg
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    '=========================================================================================
    '機      能）大倉用XMLファイルのセンタ送信を行う
    '戻  り  値）True=正常終了,False=異常終了
    '備      考）処理ID:SEND
    '=========================================================================================
    Private Function Pf_SendMivirex() As Boolean

        ' Same structure as Pf_SendVerup, except that the folder is resolved before the
        ' source-file check. Pf_ChangeDirectory therefore runs, and can fail, even when there is
        ' nothing to send.
        Pf_SendMivirex = False                        '戻り値(正常時値セット)
        On Error GoTo PF_ERR_SEND_MIVIREX             '例外トラップ

        Dim wfErrMSg As String = ""                 '非例外エラー書出域
        Dim wSendDataFile As Object                 '送信データ退避域
        Dim wShwFileNm As String                    '送信XMLファイル書出域
        Dim wCrtTmpFileNm As String                 '一時ファイル作成域
        Dim wFileSize As Long                       'ファイルサイズ
        Dim wfFolder As String                          'フォルダ作成用パス         Ver2.0.0 ADD

        Ps_Msg = ""                                                                 'Ver2.0.0 ADD

        '===== 処理開始 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'フォルダパス作成                                                           'Ver2.0.0 ADD
        wfFolder = Pf_ChangeDirectory()                                             'Ver2.0.0 ADD
        If wfFolder = "" Then                                                       'Ver2.0.0 ADD
            wfErrMSg = "FTP送受信対象フォルダが設定できませんでした"                 'Ver2.0.0 ADD
            GoTo PF_ERR_SEND_MIVIREX                                                  'Ver2.0.0 ADD
        End If                                                                      'Ver2.0.0 ADD

        '===== ファイル送信処理呼び出し　=====
        'RYYYYMMDDHHMMSS.dat形式でバックアップフォルダに保存される
        'データ転送終了通知待機は行わず、サーバ側で時刻(秒)が異なるファイルは作成する

        '送信ファイルの存在をチェックする
        If File.Exists(Gs_INI_TargetDir & Gs_INI_TargetFile) = False Then       'ファイル名が異なるファイルを取得する為
            ' Nothing to send counts as success.
            GoTo PF_SEND_MIVIREX_END
        End If

        '送信ファイル名称の設定
        wShwFileNm = "r" & Gs_INI_KouCD & Gs_INI_TenCD _
                            & "." & Format(Now(), "yyyyMMddHHmmss") & ".dat"    '送信ファイル名生成～送信ファイル名称
        ' The server name is "r" + KouCD + TenCD + "." + a 14-digit year-to-second stamp + ".dat";
        ' e.g. "12" and "345" give r12345.<stamp>.dat. Two sends in the same second produce the
        ' same name, and no pre-delete is done here.
        wCrtTmpFileNm = xFILE.GetFileName(wShwFileNm) & "*.tmp"                         '一時ファイル作成名称
        'ファイルサイズ取得
        wFileSize = FileLen(Gs_INI_TargetDir & Gs_INI_TargetFile)

        'ファイル配列の設定
        ReDim wSendDataFile(1)
        ' One entry in slot 1, in the "local path,server name,size" form Gf_SendProc splits.
        wSendDataFile(1) = Gs_INI_TargetDir & Gs_INI_TargetFile _
                                    & "," & wShwFileNm & "," & wFileSize
        '送信ファイル送信
        If Gf_SendProc(wfFolder, wSendDataFile, wCrtTmpFileNm) = False Then        'Ver2.0.0 MOD
            wfErrMSg = "共通送信処理が異常終了しました。"
            GoTo PF_ERR_SEND_MIVIREX
        End If

        ' The local file is removed only after Gf_SendProc has confirmed the upload, so a failed
        ' send leaves it for the next call.
        If xFILE.DelFile(Gs_INI_TargetDir & Gs_INI_TargetFile) <> 0 Then        'ファイル削除
            wfErrMSg = "送信済ファイルの削除が失敗しました。" _
                        & "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" _
                        & "ファイル名：" & Gs_INI_TargetDir & Gs_INI_TargetFile
            GoTo PF_ERR_SEND_MIVIREX          'ファイル削除
        End If
        Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" _
                        & Gs_INI_TargetDir & Gs_INI_TargetFile)

PF_SEND_MIVIREX_END:
        '===== 処理終了 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_SendMivirex = True                             '戻り値セット
        On Error GoTo 0                                 '例外トラップ解除
        Exit Function

' Same reporting rules as the other handlers: exception text goes to Ps_Msg, and Gs_ErrMsg keeps
' any message already set.
PF_ERR_SEND_MIVIREX:
        '===== 例外エラー処理 =====
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了" _
                    & "<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        '===== エラーメッセージ
        If wfErrMSg <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, wfErrMSg)
        End If

        If Gs_ErrMsg = "" Then           '各種処理でGs_ErrMsgをセットしているものを除く
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:大倉データ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:大倉データ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & wfErrMSg
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
    End Function

    '=========================================================================================
    '機      能）コープ統合精算XMLファイルのセンタ送信を行う
    '戻  り  値）True=正常終了,False=異常終了
    '備      考）処理ID:SEND
    '=========================================================================================
    Private Function Pf_SendCoop() As Boolean

        ' Unlike the other two senders, this one sends every matching file, one Gf_SendProc call
        ' per file, and returns True when no file matches.
        Pf_SendCoop = False                         '戻り値(正常時値セット)
        On Error GoTo PF_ERR_SEND_COOP              '例外トラップ

        Dim wfErrMSg As String = ""                 '非例外エラー書出域
        Dim wCrtTmpFileNm As String               '一時ファイル作成域
        Dim wSendDataFile As Object                 '送信データ退避域(文字列変換するため、Object型とする)
        Dim strArray() As String                    'ファイルリスト退避域
        Dim wfTargetFileNm As String                'ファイル作成用名
        Dim wDelFileNm As String                    'ファイル名原本作成域
        Dim wFileSize As Long                       'ファイルサイズ
        Dim wfFolder As String                      'フォルダ作成用パス       Ver2.0.0 ADD

        Ps_Msg = ""         'ver2.0.0 PG

        '===== 処理開始 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'フォルダパス作成                                                   'Ver2.0.0 ADD
        wfFolder = Pf_ChangeDirectory()                                     'Ver2.0.0 ADD
        If wfFolder = "" Then                                               'Ver2.0.0 ADD
            wfErrMSg = "FTP送受信対象フォルダが設定できませんでした"         'Ver2.0.0 ADD
            GoTo PF_ERR_SEND_COOP                                           'Ver2.0.0 ADD
        End If                                                              'Ver2.0.0 ADD

        'ファイル配列定義
        ReDim wSendDataFile(1)

        '送信ファイルの存在をチェックする
        '**複数ファイル一括送信
        strArray = Directory.GetFiles(Gs_INI_TargetDir, Gs_INI_TargetFile)
        ' Gs_INI_TargetFile is used as a search pattern, and files are handled in the order
        ' Directory.GetFiles returns them. Names containing "-SV" and paths ending in ".tmp" are
        ' skipped and never deleted.
        For Each wfTargetFileNm In strArray
            If InStr(xFILE.GetFile(wfTargetFileNm), "-SV") <> 0 Or _
                Right(wfTargetFileNm, 4) = ".tmp" Then
                'バージョンアップファイルは送信しない
                Continue For
            End If
            '送信ファイル正式名称の設定
            wCrtTmpFileNm = xFILE.GetFile(wfTargetFileNm)
            ' The server name is the local file name itself. The listing filter comes from
            ' GetFileName of that name plus "*.tmp". Slot 1 of wSendDataFile is overwritten on
            ' each pass, so each call sends exactly one file.
            wDelFileNm = xFILE.GetFileName(wCrtTmpFileNm) & "*.tmp"                         '一時ファイル作成名称
            'ファイルサイズ取得
            wFileSize = FileLen(wfTargetFileNm)

            'ファイル配列の設定
            wSendDataFile(1) = wfTargetFileNm & "," & wCrtTmpFileNm & "," & wFileSize

            '===== ファイル送信処理呼び出し　=====
            If Gf_SendProc(wfFolder, wSendDataFile, wDelFileNm) = False Then        '{Ver2.0.0 MOD}
                wfErrMSg = "共通送信処理が異常終了しました。"
                GoTo PF_ERR_SEND_COOP
            End If
            ' Each file is deleted right after its own upload is verified. A failure stops the
            ' loop, leaving earlier files already sent and deleted, and the current and later
            ' files still in place.
            If xFILE.DelFile(wfTargetFileNm) <> 0 Then        'ファイル削除
                wfErrMSg = "送信済ファイルの削除が失敗しました。" _
                            & "ファイル名：" & wfTargetFileNm
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" _
                            & "ファイル名：" & wfTargetFileNm
                GoTo PF_ERR_SEND_COOP          'ファイル削除
            End If
            Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" _
                            & wfTargetFileNm)
        Next wfTargetFileNm

' Also reached when the loop found no eligible file.
PF_SEND_COOP_END:
        '===== 処理終了 =====
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_SendCoop = True                             '戻り値セット
        On Error GoTo 0                                 '例外トラップ解除
        Exit Function

PF_ERR_SEND_COOP:
        '===== 例外エラー処理 =====
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了" _
                    & "<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        '===== エラーメッセージ
        If wfErrMSg <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, wfErrMSg)
        End If

        ' As in the other senders, only an empty Gs_ErrMsg is filled.
        If Gs_ErrMsg = "" Then           '各種処理でGs_ErrMsgをセットしているものを除く
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:コープデータ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:コープデータ送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & wfErrMSg
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
    End Function

    '=========================================================================================
    '機      能）ファイル送信処理
    '戻  り  値）True=正常終了,False=異常終了
    '解      説）
    '       入）asFolder  As String 対象フォルダ
    '           avFileList As Object 対象ファイル一覧
    '           asDirNm    As String 対象ファイル空一覧
    '           abTmpFlg   As Boolean 一時ファイル名で送信するか
    '      出力）
    '備      考）
    '処理概要：
    '=========================================================================================
    Public Function Gf_SendProc( _
                    ByVal asFolder As String, _
                    ByRef avFileList As Object, _
                    ByVal asDirNm As String, _
                    Optional ByVal abTmpFlg As Boolean = True) As Boolean

        ' The flow is: upload every entry, take one remote listing, then check each entry's name
        ' and size against that listing, renaming each one as soon as it passes when abTmpFlg is
        ' True. Every caller in this file uses the default True.
        Gf_SendProc = False                         '戻り値(正常時値セット)
        On Error GoTo PF_ERR_SEND_PROC              '例外トラップ

        Dim llSSize As Long
        Dim wFlagFn As Boolean                  '確認用フラグ
        Dim wi As Integer                       '途中脱出用変数
        Dim wj As Integer
        Dim wtmpStr As Object                   '一時作業域
        Dim wSSize As String                    '送信済ファイルサイズ格納域
        Dim wShwFileNm As String                '表示ファイル名格納域
        Dim wfErrMSg As String                  'ファイル名原本作成域
        Dim wfTrnFileNm As String               '比較ファイル名格納域
        Dim wDirFileList As Object              'ディレクトリ情報格納域

        '===== 処理開始 =====
        Pf_LogOutput("共通送信処理", "開始")

        ' The whole list goes to PutCommand in one call, and the listing below is taken afterwards
        ' with asDirNm as its filter. Every entry is therefore checked against the same snapshot.
        wfErrMSg = ""                           'エラー初期設定

        '===== FTPファイル送信
        If xSFTP.PutCommand(asFolder, avFileList, abTmpFlg) = False Then        'ファイル送信
            wfErrMSg = "ファイルが送信できませんでした。"
            GoTo PF_ERR_SEND_PROC
        End If

        '===== 実ファイル作成
        'ファイル一覧取得
        If xSFTP.DirCommand(asFolder, asDirNm) = False Then          'ファイル一覧取得
            wfErrMSg = "ファイルリスト取得通信に失敗しました"
            GoTo PF_ERR_SEND_PROC
        End If

        'ファイルリスト生成
        ReDim wDirFileList(0)         'ファイルリスト領域作成
        ' The list is reset to a single slot before CreateFileList fills it; the search loop below
        ' starts at index 1, so slot 0 is never compared.
        If xSFTP.CreateFileList(wDirFileList, asDirNm) = False Then           'ファイルリスト生成
            wfErrMSg = "ファイルリスト生成処理に失敗しました"
            GoTo PF_ERR_SEND_PROC
        End If

        '===== 確認
        'センタに送信データ(単一)が存在するかチェック
        'ファイル存在チェック
        For wj = 1 To UBound(avFileList)
            ' Field 0 is the local path and is only used in the log; field 1 is the server name
            ' and field 2 the local byte size.
            wtmpStr = Split(avFileList(wj), ",")    'ファイルリスト文字列をカンマで分割
            wShwFileNm = wtmpStr(1)
            ' With abTmpFlg the file is expected under GetFileName of the server name plus ".tmp"
            ' until the rename below; without it, under the server name as given.
            If abTmpFlg = True Then
                wfTrnFileNm = xFILE.GetFileName(wShwFileNm) & ".tmp"            'ファイル名作成
            Else
                wfTrnFileNm = wShwFileNm    'ファイル名作成
            End If
            ' A size field that is not numeric raises here and is reported through the exception
            ' path as Ps_Msg.
            llSSize = CLng(wtmpStr(2))              'サイズ作成
            wFlagFn = False
            ' Reset for every entry so a size found for the previous entry is never reused.
            wSSize = 0
            For wi = 1 To UBound(wDirFileList)
                ' Exact, first-match comparison against the listing; a name that differs in any
                ' character counts as not found.
                If wfTrnFileNm = wDirFileList(wi)(enmFile.FileName) Then        '一致するコード有
                    wFlagFn = True
                    'ファイルの情報格納
                    wSSize = wDirFileList(wi)(enmFile.Size)
                    Exit For
                End If
            Next wi

            ' Not found gives No.16, which the handler keeps because it fills Gs_ErrMsg only when
            ' empty.
            If wFlagFn = False Then                 '対象のデータ無
                wfErrMSg = "送信したファイル(" & wfTrnFileNm & ")がセンタに見つかりませんでした。"
                Gs_ErrMsg = "エラーNo.16:送信したファイルがセンタに見つかりませんでした。" _
                            & "ファイル名：" & wfTrnFileNm
                GoTo PF_ERR_SEND_PROC
            End If

            'ファイルサイズの一致確認
            If CLng(wSSize) <> llSSize Then 'サイズが一致しない場合
                ' A mismatch gives No.15; e.g. 1024 bytes sent but 1000 listed. The server copy is
                ' left under its temp name, not renamed or removed.
                wfErrMSg = "ファイルサイズが異なります(" & wfTrnFileNm & ")"
                Gs_ErrMsg = "エラーNo.15:センタへ送信したファイルが正常に送信できませんでした。" _
                            & "ファイル名：" & wfTrnFileNm
                GoTo PF_ERR_SEND_PROC
            End If
            Pf_LogOutput(Gs_INI_ProcID, "ファイル送信 " _
                            & "PCファイル名：" & wtmpStr(0) & " --> サーバファイル名：" & wfTrnFileNm)

            '===== ファイル名の変更
            If abTmpFlg = True Then
                ' Renaming happens per entry right after its check. With several entries, those
                ' already renamed stay renamed if a later entry fails.
                If xSFTP.RenCommand(asFolder, wShwFileNm, 1) = False Then     'ファイル名変更命令処理
                    wfErrMSg = "サーバのファイル名変更が失敗しました。"
                    GoTo PF_ERR_SEND_PROC
                End If
                Pf_LogOutput(Gs_INI_ProcID, "サーバファイル名の変更:" _
                                & wfTrnFileNm & " --> " & wShwFileNm)
            End If

            Pf_LogOutput(Gs_INI_ProcID, "送信ファイル名：" & wShwFileNm & ",ファイルサイズ：" & wSSize)
        Next wj

        '===== 処理終了 =====
PF_SEND_PROC_END:
        ' Reached only after every entry has been found, size-matched and, if required, renamed.
        Pf_LogOutput("共通送信処理", "正常終了")
        Gf_SendProc = True                             '戻り値セット
        On Error GoTo 0                                 '例外トラップ解除
        Exit Function

PF_ERR_SEND_PROC:
        '===== 例外エラー処理 =====
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了" _
                    & "<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("共通送信処理", Ps_Msg)
        End If

        'エラーメッセージ出力
        If wfErrMSg <> "" Then
            Pf_LogOutput("共通送信処理", wfErrMSg)

        End If

        ' Keeps No.15/No.16 set above, or any message already present, and otherwise reports the
        ' exception text in preference to wfErrMSg.
        If Gs_ErrMsg = "" Then         '各処理にてエラーメッセージ出力の場合は無処理
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通送信処理にてエラーが発生しました。" _
                            & "エラー内容：" & wfErrMSg
            End If
        End If

        Pf_LogOutput("共通送信処理", "異常終了")
    End Function
    '=========================================================================================
    '機      能）ファイル削除処理
    '戻  り  値）True=正常終了,False=異常終了
    '解      説）
    '       入）asFolder As String 対象フォルダ
    '           asDelFileNm As String 送信ファイル名称
    '           asDirNm As String 対象ファイル名
    '      出力）
    '備      考）
    '処理概要：
    '=========================================================================================
    Public Function Pf_DelProc(ByVal asFolder As String, _
            ByRef asDelFileNm As String, _
            ByVal asDirNm As String) As Boolean

        ' Lists asFolder with the asDirNm pattern and deletes asDelFileNm only if that exact name
        ' is in the listing. A missing file is success, not an error.
        Pf_DelProc = False                          '戻り値(正常時値セット)
        On Error GoTo PF_ERR_DEL_PROC          '例外トラップ

        Dim wi As Integer
        Dim wfErrMSg As String                          '非例外エラー書出域
        Dim wFlagFn As Boolean                      '書込済フラグ
        Dim wCmpFN As String                        '送信済ファイル名格納域
        Dim wDirFileList As Object              'ディレクトリ情報格納域

        '===== 処理開始 =====
        Pf_LogOutput("共通ファイル削除処理", "開始")

        wfErrMSg = ""                               'エラー初期設定

        '===== ファイル一覧取得
        If xSFTP.DirCommand(asFolder, asDirNm) = False Then          'ファイル一覧取得
            wfErrMSg = "ファイルリスト取得通信に失敗しました"
            GoTo PF_ERR_DEL_PROC
        End If

        'ファイルリスト生成
        ReDim wDirFileList(0)         'ファイルリスト領域作成
        ' The list is reset before filling, and the search below reads it from index 1 like
        ' Gf_SendProc does.
        If xSFTP.CreateFileList(wDirFileList, asDirNm) = False Then           'ファイルリスト生成
            wfErrMSg = "ファイルリスト生成処理に失敗しました"
            GoTo PF_ERR_DEL_PROC
        End If

        'ファイル存在チェック
        wFlagFn = False
        wCmpFN = 0
        For wi = 1 To UBound(wDirFileList)
            ' Only the exact name is deleted even though the listing uses a wildcard. For example,
            ' if "NewVersion*.tar" lists NewVersion.tar and NewVersion_old.tar, only
            ' NewVersion.tar goes.
            If asDelFileNm = wDirFileList(wi)(enmFile.FileName) Then        '一致するコード有
                wFlagFn = True
                Exit For
            End If
        Next wi

        'ファイル存在有
        If wFlagFn = True Then
            ' The delete command is sent once, for the first exact match only.
            If xSFTP.DelCommand(asFolder, asDelFileNm) = False Then     'ファイル削除命令処理
                wfErrMSg = "ファイル削除通信に失敗しました"
                GoTo PF_ERR_DEL_PROC
            End If
            Pf_LogOutput(Gs_INI_ProcID, "サーバファイル削除 ファイル名：" & asDelFileNm)
        End If

        '===== 処理終了 =====
PF_DEL_PROC_END:
        ' Success covers both a deleted file and a file that was not there.
        Pf_LogOutput("共通ファイル削除処理", "正常終了")
        Pf_DelProc = True                             '戻り値セット
        On Error GoTo 0                                 '例外トラップ解除
        Exit Function

PF_ERR_DEL_PROC:
        '===== 例外エラー処理 =====
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了" _
                    & "<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("共通削除処理", Ps_Msg)
        End If

        'エラーメッセージ出力
        If wfErrMSg <> "" Then
            Pf_LogOutput("共通削除処理", wfErrMSg)
        End If

        ' As in the other handlers, an existing Gs_ErrMsg is left untouched and only an empty one
        ' is filled here.
        If Gs_ErrMsg = "" Then             '各種処理でメッセージ出力の場合は無処理
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通削除処理にてエラーが発生しました。" _
                            & "エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通削除処理にてエラーが発生しました。" _
                            & "エラー内容：" & wfErrMSg
            End If
        End If

        Pf_LogOutput("共通削除処理", "異常終了")
    End Function

End Module
