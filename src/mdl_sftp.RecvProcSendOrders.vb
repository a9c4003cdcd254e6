Option Strict Off
Option Explicit On

Imports System.IO


Partial Module mdl_sftp

    ''' <summary>
    ''' Lists the files in asFolder, downloads them, checks each size, then renames each file on the
    ''' server (optional) and locally. Returns True on success or when no file is found. Returns
    ''' False after logging, with Gs_ErrMsg set.
    ''' </summary>
    Private Function Pf_RecvProc(ByVal asFolder As String, ByVal asRecvNm As String, ByVal asDirNm As String, ByVal abRenFlg As Boolean, ByVal abPcRenFlg As Boolean, ByVal abDelFlg As Boolean) As Boolean
        ' pvntFile is late-bound and holds the list built below. Its entries are read from index
        ' 1, and each entry is itself indexed by enmFile.FileName and enmFile.Size.
        Dim pvntFile As Object
        Dim i As Integer
        Dim blnRet As Boolean
        Dim strPc_filename As String
        Dim strFile_size As String
        Dim strMes As String
        Dim strLocalFNM As String
        Dim strServer_FileName As String

        'エラー時ジャンプ
        On Error GoTo Pf_RecvProc_Err

        ' The result is set to False first. Every jump to Pf_RecvProc_Err therefore returns False,
        ' and only the two normal exits set True.
        Pf_RecvProc = False
        blnRet = False
        strMes = ""

        Pf_LogOutput("共通受信処理", "開始")

        ' The listing runs against asFolder with asDirNm as its pattern before any list is built.
        ' If it fails, no list is created and nothing is downloaded.
        If xSFTP.DirCommand(asFolder, asDirNm) = False Then
            strMes = "ファイルリスト取得通信に失敗しました"
            GoTo Pf_RecvProc_Err
        End If

        '取得ファイルリストを配列にセット  
        '********************************
        ' 卸納品購買：当日ファイルをメインとした時間に取得
        '********************************
        If Gs_INI_ProcID = "卸納品購買" Then
            ' For this process ID the list builder gets no name pattern, so asRecvNm has no effect
            ' here. It is used only by CreateFileList on the other branch.
            If xSFTP.CreateFileList_OroKoubai(pvntFile) = False Then
                strMes = "ファイルリスト生成処理に失敗しました"
                GoTo Pf_RecvProc_Err
            End If
        Else
            ' Both builders fill pvntFile by reference. Its upper bound is tested next, so a
            ' builder must leave it as an array even when no file matches.
            If xSFTP.CreateFileList(pvntFile, asRecvNm) = False Then
                strMes = "ファイルリスト生成処理に失敗しました"
                GoTo Pf_RecvProc_Err
            End If
        End If

        '受信ファイルがなければ終了
        If UBound(pvntFile) = 0 Then
            ' An upper bound of 0 means only the unused slot 0 exists. The function leaves through
            ' Pf_RecvProc_Ext, which logs a normal end and returns True without calling
            ' GetCommand.
            GoTo Pf_RecvProc_Ext
        End If

        'サーバファイル受信処理
        If xSFTP.GetCommand(asFolder, pvntFile) = False Then
            ' GetCommand fetches the whole list in one call before any file is checked. It sets no
            ' specific Gs_ErrMsg, so the handler falls back to No.21 with this text.
            strMes = "ファイル受信通信に失敗しました"
            GoTo Pf_RecvProc_Err
        End If

        ' Each pass checks, optionally renames on the server, then renames locally. The first
        ' failure jumps to the handler, and files not yet reached stay as .tmp.
        For i = 1 To UBound(pvntFile)

            'リストからファイル名とファイルサイズをGet
            strServer_FileName = pvntFile(i)(enmFile.FileName)
            ' The size stays a string until CInt below. A non-numeric size, or one above the
            ' Integer range, raises a run-time error and ends as No.21 instead of No.18.
            strFile_size = pvntFile(i)(enmFile.Size)

            ' Each received file is expected in the target folder under its name plus .tmp. If one
            ' is missing, the whole receive stops, and files earlier in the list keep their
            ' renames.
            strLocalFNM = gs_INI_TargetDir & xFILE.GetFileName(pvntFile(i)(enmFile.FileName)) & ".tmp"
            ' The existence check comes before FileLen, because FileLen on a missing file would
            ' raise a run-time error instead of the specific No.17 message.
            If File.Exists(strLocalFNM) = False Then
                strMes = "ファイル受信に失敗しました(" & strServer_FileName & ")"
                Gs_ErrMsg = "エラーNo.17:センタからファイルが受信できませんでした。ファイル名：" & strServer_FileName
                GoTo Pf_RecvProc_Err
            End If

            'ファイルサイズチェック
            If FileLen(strLocalFNM) <> CInt(strFile_size) Then
                ' The local length must equal the listed size exactly. For example, a listed
                ' "1024" against 1000 bytes on disk fails with No.18 before any rename.
                strMes = "ファイルサイズが異なります(" & strServer_FileName & ")"
                Gs_ErrMsg = "エラーNo.18:センタのファイルが正常に受信できませんでした。ファイル名：" & strServer_FileName
                GoTo Pf_RecvProc_Err
            End If

            ' This line is reached only after both checks passed, so the log lists just files that
            ' were verified.
            Pf_LogOutput(Gs_INI_ProcID, "受信ファイル名：" & strLocalFNM & ",ファイルサイズ：" & strFile_size)

            'サーバファイルのリネーム処理（ダメなら終了）
            If abRenFlg = True Then
                ' The server rename happens before the local rename. If the local rename then
                ' fails, the server copy already carries its new name, which the No.23 message
                ' reports.
                If Not xSFTP.RenCommand(asFolder, strServer_FileName, 0) Then
                    strMes = "サーバファイル名変更に失敗しました"
                    GoTo Pf_RecvProc_Err
                Else
                    ' The log records the new server name as the old name plus "-SV". RenCommand
                    ' itself receives only the old name and 0.
                    Pf_LogOutput(Gs_INI_ProcID, "サーバファイル名の変更:" & strServer_FileName & " --> " & strServer_FileName & "-SV")
                End If
            End If

            'PCファイルのファイル名変更(WIN31JeEUR対応
            If abPcRenFlg = True Then
                ' When Gb_OrosiFlg is True, the first six characters are dropped, so a
                ' 10-character name becomes its last four characters plus .csv.
                If Gb_OrosiFlg = False Then
                    ' abDelFlg matters only when the PC rename flag is on and Gb_OrosiFlg is off.
                    ' Its only effect is that periods are stripped from the name.
                    If abDelFlg = True Then
                        '卸店別商品情報は切り出し日付'.'ピリオド外し
                        strPc_filename = Replace(xFILE.GetFileName(strLocalFNM), ".", "") & ".csv"
                    Else
                        ' Here the name returned for the .tmp path is kept unchanged and .csv is
                        ' appended.
                        strPc_filename = xFILE.GetFileName(strLocalFNM) & ".csv"
                    End If
                Else
                    ' Mid starting at position 7 returns "" for a name of six characters or fewer,
                    ' which leaves just ".csv".
                    strPc_filename = Mid(xFILE.GetFileName(strLocalFNM), 7) & ".csv"
                End If
            Else
                ' Without the PC rename flag, the local .tmp file takes the server file name.
                strPc_filename = strServer_FileName
            End If

            ' RenameFile gets the full .tmp path and a bare new name, and 0 means success. Any
            ' other value stops the loop at this file.
            If xFILE.RenameFile(strLocalFNM, strPc_filename) <> 0 Then
                ' abRenFlg tells whether this file was already renamed on the server in this pass.
                ' That decides between No.23, which says so, and No.22.
                If abRenFlg = True Then
                    strMes = "PCのファイル名の変更ができませんでした(" & strLocalFNM & ")"
                    Gs_ErrMsg = "エラーNo.23:PCのファイル名の変更ができませんでした(" & strLocalFNM & ")  ★★エグザンプル株式会社へ連絡してください。センタのファイル名は変更済みです。★★"
                Else
                    strMes = "PCのファイル名の変更ができませんでした(" & strLocalFNM & ")"
                    Gs_ErrMsg = "エラーNo.22:PCのファイル名の変更ができませんでした。ファイル名：" & strLocalFNM
                End If
                GoTo Pf_RecvProc_Err
            Else
                Pf_LogOutput(Gs_INI_ProcID, "受信ファイル名変更 " & strLocalFNM & " --> " & strPc_filename)
            End If
        Next

        ' This point is reached only when every listed file passed all checks and renames.
        Pf_LogOutput("共通受信処理", "正常終了")

        'エラートラップ解除
        On Error GoTo 0

        ' On Error GoTo 0 above comes before this exit, so the handler below never runs on the
        ' success path.
        Pf_RecvProc = True
        Exit Function

' The handler is shared by the explicit GoTo jumps and by run-time errors trapped by On Error.
Pf_RecvProc_Err:
        ' A GoTo from a failed check leaves Err.Number at 0, so only strMes is logged. A runtime
        ' error logs both.
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("共通受信処理", Ps_Msg)
        End If
        '個別エラー出力表示
        If strMes <> "" Then
            Pf_LogOutput("共通受信処理", strMes)
        End If
        ' An error number already set by a specific check (17, 18, 22, 23) or set earlier is kept.
        ' Error 21 is filled in only when nothing is set.
        If Gs_ErrMsg = "" Then
            ' Ps_Msg is shared module state that this function does not clear. The receive callers
            ' in this document clear it before calling, so a non-empty value here normally comes
            ' from a run-time error in this call.
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通受信処理にてエラーが発生しました。エラー内容：" & strMes
            End If
        End If

        ' The function leaves here with its result still False from the start, after the failure
        ' reason has been logged and stored.
        Pf_LogOutput("共通受信処理", "異常終了")
        Exit Function

Pf_RecvProc_Ext:
        ' This exit serves only the empty-list case. It logs the same text as a full success, so
        ' the log cannot tell the two apart.
        Pf_LogOutput("共通受信処理", "正常終了")
        'エラートラップ解除
        On Error GoTo 0
        Pf_RecvProc = True

    End Function

    '************************************************************************
    '*   機能      : 送信処理(発注)
    '*   返り値    :
    '*               True  - 成功
    '*               False - 失敗（エラー出力済み）
    '*   機能説明  :
    '*   備考      :
    '*
    '*   修正      :新規
    '************************************************************************

    Private Function Pf_SendOHachu() As Boolean
        ' The size is a Long because FileLen returns one. It is used for the record check and as
        ' the third field of the send entry.
        Dim lngFileSize As Long
        Dim strMes As String
        Dim strTmpDir As String
        Dim strLocalFNM As String
        Dim strOKUR_FN As String
        Dim pv_sendfn As Object

        'エラー時ジャンプ
        On Error GoTo Pf_SendOHachu_Err

        ' All three error values are reset here, so the handler judges only what happens in this
        ' call.
        Pf_SendOHachu = False
        strMes = ""
        Ps_Msg = ""

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'ディレクトリ移動
        strTmpDir = Pf_ChangeDirectory()
        ' Pf_ChangeDirectory returns the folder used for the transfer, or "" on failure. That path
        ' is passed to Gf_SendProc.
        If strTmpDir = "" Then
            strMes = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_SendOHachu_Err
        End If

        '送信ファイル存在チェック
        If File.Exists(gs_INI_TargetDir & gs_INI_TargetFile) Then
            'ファイルサイズ取得
            lngFileSize = FileLen(gs_INI_TargetDir & gs_INI_TargetFile)
            'レコード長チェック
            If gs_INI_SendRecLen <> 0 Then
                ' A length of 0 turns this check off. With a length of 128, 1280 bytes passes and
                ' 1300 bytes fails (1300 Mod 128 = 20).
                If lngFileSize Mod gs_INI_SendRecLen <> 0 Then
                    ' No.20 includes the configured record length, so the log shows which rule the
                    ' file broke.
                    strMes = "送信ファイルのレコード長が不正です。"
                    Gs_ErrMsg = "エラーNo.20:発注データファイルのレコード長が違います。規定レコード長:" & gs_INI_SendRecLen
                    GoTo Pf_SendOHachu_Err
                End If
            End If

            '送信ファイル名
            If Gs_INI_KakuteiFlg = "0" Then '確定データ有り
                ' Only a KakuteiFlg of "0" gives the .HATYU. name, and any other value, including
                ' "", gives .HATYU2. The stamp has ten digits for month, day, hour, minute and
                ' second, so two sends in the same second would get the same name.
                strOKUR_FN = "1" & gs_INI_KouCD & gs_INI_TenCD & ".HATYU." & Format(Now, "MMddHHmmss") & ".dat"
            Else
                strOKUR_FN = "1" & gs_INI_KouCD & gs_INI_TenCD & ".HATYU2." & Format(Now, "MMddHHmmss") & ".dat"
            End If
            ' This is a wildcard pattern, not a single file name. It is passed to Gf_SendProc as
            ' it stands.
            strLocalFNM = xFILE.GetFileName(strOKUR_FN) & "*.tmp"

            ' Slot 0 stays unused, matching the lists read from index 1. The entry holds the local
            ' path, the remote name and the byte size, separated by commas.
            ReDim pv_sendfn(1)
            pv_sendfn(1) = gs_INI_TargetDir & gs_INI_TargetFile & "," & strOKUR_FN & "," & CStr(lngFileSize)

            'サーバファイル送信処理
            If Gf_SendProc(strTmpDir, pv_sendfn, strLocalFNM, True) = False Then
                ' Gf_SendProc sets no Gs_ErrMsg in this function. If it is still empty in the
                ' handler, No.21 is built from this text.
                strMes = "共通送信処理が異常終了しました。"
                GoTo Pf_SendOHachu_Err
            End If

            '送信済みファイルのファイル削除
            If xFILE.DelFile(gs_INI_TargetDir & gs_INI_TargetFile) <> 0 Then
                ' The local file is deleted only after a successful send. If the delete fails, the
                ' file stays, and a later run would send it again under a new stamped name.
                strMes = "送信済ファイルの削除が失敗しました。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                GoTo Pf_SendOHachu_Err
            Else
                Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile)
            End If
        End If

        ' When the target file does not exist, nothing is sent and the function still returns
        ' True.
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        'エラートラップ解除
        On Error GoTo 0

        Pf_SendOHachu = True
        Exit Function

Pf_SendOHachu_Err:
        ' Err.Number is non-zero only for a run-time error. An explicit GoTo arrives with only
        ' strMes set.
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        '個別エラー出力表示
        If strMes <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, strMes)
        End If
        ' A message already set, such as No.20 or No.25, is kept. No.21 is written only when
        ' Gs_ErrMsg is empty.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:発注データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:発注データ送信処理にてエラーが発生しました。エラー内容：" & strMes
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function

    End Function


    '************************************************************************
    '*   機能      : 送信処理(移動)
    '*   返り値    :
    '*               True  - 成功
    '*               False - 失敗（エラー出力済み）
    '*   機能説明  :
    '*   備考      :
    '*
    '*   修正      :新規
    '************************************************************************

    Private Function Pf_SendIDO() As Boolean
        Dim lngFileSize As Long
        Dim strMes As String
        Dim strTmpDir As String
        Dim strLocalFNM As String
        Dim strOKUR_FN As String
        Dim pv_sendfn As Object

        'エラー時ジャンプ
        On Error GoTo Pf_SendIDO_Err

        ' The same reset as in the order send keeps values from an earlier call out of this run's
        ' error text.
        Pf_SendIDO = False
        strMes = ""
        Ps_Msg = ""

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'ディレクトリ移動
        strTmpDir = Pf_ChangeDirectory()
        If strTmpDir = "" Then
            strMes = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_SendIDO_Err
        End If

        '送信ファイル存在チェック
        If File.Exists(gs_INI_TargetDir & gs_INI_TargetFile) Then
            'ファイルサイズ取得
            lngFileSize = FileLen(gs_INI_TargetDir & gs_INI_TargetFile)
            'レコード長チェック
            If gs_INI_SendRecLen <> 0 Then
                ' This is the same record-length rule as for orders: a length of 0 skips it, and
                ' otherwise the file size must be an exact multiple.
                If lngFileSize Mod gs_INI_SendRecLen <> 0 Then
                    strMes = "送信ファイルのレコード長が不正です。"
                    Gs_ErrMsg = "エラーNo.20:移動データファイルのレコード長が違います。規定レコード長:" & gs_INI_SendRecLen
                    GoTo Pf_SendIDO_Err
                End If
            End If

            '送信ファイル名
            strOKUR_FN = "2" & gs_INI_KouCD & gs_INI_TenCD & ".IDO." & Format(Now, "MMddHHmmss") & ".dat"
            ' The remote name starts with 2, uses .IDO. and the same ten-digit stamp, with no
            ' variant flag. The pattern built here is handed to Gf_SendProc as it stands.
            strLocalFNM = xFILE.GetFileName(strOKUR_FN) & "*.tmp"
            ReDim pv_sendfn(1)
            pv_sendfn(1) = gs_INI_TargetDir & gs_INI_TargetFile & "," & strOKUR_FN & "," & CStr(lngFileSize)

            'サーバファイル送信処理
            If Gf_SendProc(strTmpDir, pv_sendfn, strLocalFNM, True) = False Then
                ' A failed send leaves the local file in place, because the delete below is never
                ' reached.
                strMes = "共通送信処理が異常終了しました。"
                GoTo Pf_SendIDO_Err
            End If

            '送信済みファイルのファイル削除
            If xFILE.DelFile(gs_INI_TargetDir & gs_INI_TargetFile) <> 0 Then
                strMes = "送信済ファイルの削除が失敗しました。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                GoTo Pf_SendIDO_Err
            Else
                Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile)
            End If

        End If

        ' As with orders, a missing target file means a normal end with nothing sent.
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        'エラートラップ解除
        On Error GoTo 0

        Pf_SendIDO = True
        Exit Function

Pf_SendIDO_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        '個別エラー出力表示
        If strMes <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, strMes)
        End If
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:移動データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:移動データ送信処理にてエラーが発生しました。エラー内容：" & strMes
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function

    End Function

    '************************************************************************
    '*   機能      : 送信処理(在庫共有)
    '*   返り値    :
    '*               True  - 成功
    '*               False - 失敗（エラー出力済み）
    '*   機能説明  :
    '*   備考      :
    '*
    '*   修正      :新規
    '************************************************************************

    Private Function Pf_SendZKyoyu() As Boolean
        Dim lngFileSize As Long
        Dim strMes As String
        Dim strDelFiles As String
        Dim strTmpDir As String
        Dim strLocalFNM As String
        Dim strOKUR_FN As String
        Dim pv_sendfn As Object


        'エラー時ジャンプ
        On Error GoTo Pf_SendZKyoyu_Err

        ' This send has no record-length check, so any file size is accepted.
        Pf_SendZKyoyu = False
        strMes = ""
        Ps_Msg = ""

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'ディレクトリ移動
        strTmpDir = Pf_ChangeDirectory()
        If strTmpDir = "" Then
            strMes = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_SendZKyoyu_Err
        End If

        '送信ファイル存在チェック
        If File.Exists(gs_INI_TargetDir & gs_INI_TargetFile) Then
            'ファイルサイズ取得
            lngFileSize = FileLen(gs_INI_TargetDir & gs_INI_TargetFile)

            '送信ファイル名
            strOKUR_FN = gs_INI_KouCD & gs_INI_TenCD & ".dat"
            ' The remote name is just KouCD, TenCD and .dat, with no stamp, so each send uses the
            ' same name on the server.
            strLocalFNM = xFILE.GetFileName(strOKUR_FN) & "*.tmp"
            ReDim pv_sendfn(1)
            pv_sendfn(1) = gs_INI_TargetDir & gs_INI_TargetFile & "," & strOKUR_FN & "," & CStr(lngFileSize)

            ' This pattern covers every .dat whose name starts with the same KouCD and TenCD,
            ' including the fixed name above.
            strDelFiles = gs_INI_KouCD & gs_INI_TenCD & "*.dat"

            '削除処理
            If Pf_DelProc(strTmpDir, strOKUR_FN, strDelFiles) = False Then
                ' Pf_DelProc runs before the upload with the folder, the new name and the pattern.
                ' If it fails, nothing is uploaded and the local file is kept.
                strMes = "共通削除処理が異常終了しました。"
                GoTo Pf_SendZKyoyu_Err
            End If

            'サーバファイル送信処理
            If Gf_SendProc(strTmpDir, pv_sendfn, strLocalFNM, True) = False Then
                ' The upload is attempted only after the delete step reported success.
                strMes = "共通送信処理が異常終了しました。"
                GoTo Pf_SendZKyoyu_Err
            End If

            '送信済みファイルのファイル削除
            If xFILE.DelFile(gs_INI_TargetDir & gs_INI_TargetFile) <> 0 Then
                ' A failed local delete after a good upload reports No.25 even though the data
                ' reached the server.
                strMes = "送信済ファイルの削除が失敗しました。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                GoTo Pf_SendZKyoyu_Err
            Else
                Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile)
            End If
        End If

        ' When the target file is missing, neither the delete step nor the upload runs, and True
        ' is returned.
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        'エラートラップ解除
        On Error GoTo 0

        Pf_SendZKyoyu = True
        Exit Function

Pf_SendZKyoyu_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        '個別エラー出力表示
        If strMes <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, strMes)
        End If
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:在庫共有データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:在庫共有データ送信処理にてエラーが発生しました。エラー内容：" & strMes
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function

    End Function

    '************************************************************************
    '*   機能      : 送信処理(相互連携)
    '*   返り値    :
    '*               True  - 成功
    '*               False - 失敗（エラー出力済み）
    '*   機能説明  :
    '*   備考      :
    '*
    '*   修正      :新規
    '************************************************************************

    Private Function Pf_SendSRenkei() As Boolean
        Dim lngFileSize As Long
        Dim strMes As String
        Dim strDelFiles As String
        Dim strTmpDir As String
        Dim strLocalFNM As String
        Dim strOKUR_FN As String
        Dim pv_sendfn As Object


        'エラー時ジャンプ
        On Error GoTo Pf_SendSRenkei_Err

        Pf_SendSRenkei = False
        ' Unlike the other senders, strMes is not cleared here. Its first assignment comes only on
        ' a failure path.
        Ps_Msg = ""

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "開始")

        'ディレクトリ移動
        strTmpDir = Pf_ChangeDirectory()
        If strTmpDir = "" Then
            strMes = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_SendSRenkei_Err
        End If

        '送信ファイル存在チェック
        If File.Exists(gs_INI_TargetDir & gs_INI_TargetFile) Then
            'ファイルサイズ取得
            lngFileSize = FileLen(gs_INI_TargetDir & gs_INI_TargetFile)

            '送信ファイル名
            strOKUR_FN = gs_INI_TargetFile
            ' The remote name is the local target file name unchanged, so no stamp or prefix is
            ' added.
            strLocalFNM = xFILE.GetFileName(strOKUR_FN) & "*.tmp"
            ReDim pv_sendfn(1)
            pv_sendfn(1) = gs_INI_TargetDir & gs_INI_TargetFile & "," & strOKUR_FN & "," & CStr(lngFileSize)

            ' The pattern is the name part, a wildcard, a period and the extension. For example,
            ' if those return "ABC" and "csv", the pattern is "ABC*.csv".
            strDelFiles = xFILE.GetFileName(strOKUR_FN) & "*." & xFILE.GetExt(strOKUR_FN)

            '削除処理
            If Pf_DelProc(strTmpDir, strOKUR_FN, strDelFiles) = False Then
                ' As in the stock-sharing send, the delete step must succeed before the upload is
                ' tried.
                strMes = "共通削除処理が異常終了しました。"
                GoTo Pf_SendSRenkei_Err
            End If

            'サーバファイル送信処理
            If Gf_SendProc(strTmpDir, pv_sendfn, strLocalFNM, True) = False Then
                ' No specific Gs_ErrMsg is set here, so the handler builds No.21 from this text
                ' when nothing else was set.
                strMes = "共通送信処理が異常終了しました。"
                GoTo Pf_SendSRenkei_Err
            End If

            '送信済みファイルのファイル削除
            If xFILE.DelFile(gs_INI_TargetDir & gs_INI_TargetFile) <> 0 Then
                ' This is reached only after a good upload, so No.25 here means the file was sent
                ' but is still on the PC.
                strMes = "送信済ファイルの削除が失敗しました。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile
                GoTo Pf_SendSRenkei_Err
            Else
                Pf_LogOutput(Gs_INI_ProcID, "PCの送信済みファイルの削除完了　ファイル名：" & gs_INI_TargetDir & gs_INI_TargetFile)
            End If
        End If

        ' A missing target file also ends here with True and nothing sent.
        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "正常終了")

        'エラートラップ解除
        On Error GoTo 0

        Pf_SendSRenkei = True
        Exit Function

Pf_SendSRenkei_Err:
        ' The handler follows the same order as the other senders: it logs the run-time error,
        ' then the specific text, then fills Gs_ErrMsg only if it is still empty.
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        '個別エラー出力表示
        If strMes <> "" Then
            Pf_LogOutput("送信処理:" & Gs_INI_ProcID, strMes)
        End If
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:相互連携データ送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:相互連携データ送信処理にてエラーが発生しました。エラー内容：" & strMes
            End If
        End If

        Pf_LogOutput("送信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function

    End Function

End Module
