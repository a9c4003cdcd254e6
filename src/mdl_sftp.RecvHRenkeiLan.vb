' Receives data files for several store-side jobs and reports each outcome through a Boolean
' result, Pf_LogOutput entries and the shared Gs_ErrMsg. The LAN path scans a server folder for
' .tar files whose names contain one of the comma-separated codes in Gs_INI_TargetCD. It copies
' each match through a .tmp name with a size check and uses a companion .date file to skip data
' already received. The other functions first resolve a working folder with Pf_ChangeDirectory and
' then hand a file-name pattern to Pf_RecvProc. All of them share one error exit: a numbered
' Gs_ErrMsg set at the failure point is kept, otherwise a generic No.21 message is built.
Option Strict Off
Option Explicit On

Partial Module mdl_sftp
	
    '本部連携データ受信(LAN)
    Private Function Pf_RecvHRenkei_LAN() As Boolean
        ' Ww_Hizuke holds each code from Gs_INI_TargetCD while file names are matched; it is typed
        ' String while iterating an Object array, which relies on Option Strict Off for the
        ' implicit conversion.
        Dim Ww_Hizuke As String
        Dim Ww_FileName As String
        ' Receives the Split result of the comma-separated target codes.
        Dim Ww_Dir() As Object
        ' Collects the matching server file names in the order Dir returns them.
        Dim Ww_Files() As Object
        Dim Ww_Kensu As Integer
        Dim Ww_Date_Date As String
        Dim Ww_PC_Date As String
        ' Decides per file whether the .tar is fetched; it is reset to False at the top of each
        ' iteration.
        Dim Wb_CopyFlg As Boolean
        Dim Wl_FileLen As Long
        Dim Ww_File_Date As String
        Dim Ww_File_Tmp As String
        Dim Ww_ErrMsg As String
        '
        Pf_RecvHRenkei_LAN = False
        ' Every failure, explicit or runtime, lands in the handler below, so the function returns
        ' False unless the normal end is reached.
        On Error GoTo Pf_RecvHRenkei_LAN_Err
        '
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
        '
        Ww_ErrMsg = ""
        '
        Ps_Msg = ""
        '
        Ww_Dir = Split(Gs_INI_TargetCD, ",")
        '
        If Trim(Ww_Dir(0)) = "" Then
            ' --- 受信対象なし
        Else
            '
            ' --- サーバのフォルダの存在チェック
            If Not System.IO.Directory.Exists(Gs_INI_RecvSv) Then
                ' Ww_ErrMsg is the detailed log text, while Gs_ErrMsg is the numbered message for
                ' callers; setting it here keeps the handler from replacing it with the generic
                ' No.21 text.
                Ww_ErrMsg = "指定サーバのフォルダがありませんでした。フォルダ：" & Gs_INI_RecvSv
                Gs_ErrMsg = "エラーNo.26:指定サーバフォルダがありませんでした。フォルダ：" & Gs_INI_RecvSv
                GoTo Pf_RecvHRenkei_LAN_Err
            End If
            '
            ' --- サーバにある本部連携データが１ファイルもなければスキップ
            Ww_FileName = Dir(Gs_INI_RecvSv & "*.tar")

            ' Gs_INI_RecvSv is joined directly to the pattern, so it must already end with a path
            ' separator; finding no .tar at all is a normal finish, not an error.
            If Ww_FileName = "" Then
                Call Pf_LogOutput(Gs_INI_ProcID, "店舗データがサーバにありませんでした。(*.tar)")
            Else
                Ww_Kensu = 0
                ' Starts with one empty slot; each later ReDim Preserve sets the size to the match
                ' count, so UBound is the match count minus one once anything matched.
                ReDim Ww_Files(Ww_Kensu)
                ' Dir() without arguments continues the enumeration started with the pattern above
                ' and returns "" when it is exhausted; another Dir call with a pattern in between
                ' would restart it.
                Do
                    '
                    ' --- 条件にあったら受信対象に設定
                    For Each Ww_Hizuke In Ww_Dir
                        ' Case-insensitive substring match, where the Len check skips empty
                        ' entries such as one left by a trailing comma. Example: with codes
                        ' "abc,,XY" and file "xy01.tar", "abc" fails and "" is skipped. "XY" then
                        ' matches, so the file is added once, and Exit For stops further codes
                        ' from adding it again.
                        If InStr(1, UCase(Ww_FileName), UCase(Ww_Hizuke)) > 0 And Len(Ww_Hizuke) > 0 Then
                            ReDim Preserve Ww_Files(Ww_Kensu)
                            Ww_Files(Ww_Kensu) = Ww_FileName
                            Ww_Kensu = Ww_Kensu + 1
                            Exit For
                        End If
                    Next
                    '
                    ' --- ファイル仮設定
                    Ww_FileName = Dir()
                    '
                Loop Until Ww_FileName = ""
                '
                If Ww_Kensu = 0 Then
                    ' --- 処理終了
                    Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", "受信対象の店舗データがサーバにありませんでした。")
                Else
                    '
                    For Ww_Kensu = 0 To UBound(Ww_Files)
                        '
                        Wb_CopyFlg = False
                        '
                        ' --- 日付ファイル名を編集
                        Ww_File_Date = xFILE.GetFileName(Ww_Files(Ww_Kensu)) & ".date"
                        ' The date file and later the .tar are staged under this same .tmp name;
                        ' the reuse works because the staged date file is renamed away before the
                        ' .tar copy starts.
                        Ww_File_Tmp = xFILE.GetFileName(Ww_Files(Ww_Kensu)) & ".tmp"
                        '
                        ' --- サーバの日付ファイルの存在チェック
                        If System.IO.File.Exists(Gs_INI_RecvSv & Ww_File_Date) Then
                            '
                            ' --- サーバのデータをコピー(上書き)
                            If xFILE.CopyFile(Gs_INI_RecvSv & Ww_File_Date, Gs_INI_TargetDir & Ww_File_Tmp) = -1 Then
                                Ww_ErrMsg = "指定サーバから本部連携ファイルがコピーできませんでした。ファイル名：" _
                                        & Ww_File_Date & "コピー元フォルダ:" & Gs_INI_RecvSv
                                Gs_ErrMsg = "エラーNo.27:指定サーバからファイルがコピーできませんでした。ファイル名：" _
                                        & Ww_File_Date
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            ' --- サイズが異なっていればエラー (転送中にファイル更新されたとみなす)
                            Wl_FileLen = FileLen(Gs_INI_RecvSv & Ww_File_Date)
                            ' The server file's length is read after the copy, so a differing
                            ' local size means the source changed during transfer.
                            If Wl_FileLen <> FileLen(Gs_INI_TargetDir & Ww_File_Tmp) Then
                                Ww_ErrMsg = "指定サーバから本部連携データが正常にコピーできませんでした。" _
                                        & "ファイル名：" & Ww_File_Date
                                Gs_ErrMsg = "エラーNo.28:指定サーバからファイルが正常にコピーできませんでした。" _
                                        & "ファイル名：" & Ww_File_Date
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            ' --- PC上のファイルの名前を変更
                            If xFILE.RenameFile(Gs_INI_TargetDir & Ww_File_Tmp, Ww_File_Date) = -1 Then
                                ' RenameFile gets the bare target name, so the staged file becomes
                                ' the .date file inside Gs_INI_TargetDir itself.
                                Ww_ErrMsg = "PCの日付ファイルの名前変更ができませんでした。" _
                                        & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Tmp
                                Gs_ErrMsg = "エラーNo.22:PCのファイルの名前変更ができませんでした。" _
                                        & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Tmp
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            ' --- 日付ファイルの場合は前回の日付と比較して当日分だけコピー
                            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", "日付ファイルコピー成功　ファイル名：" & _
                                                Ww_File_Date & ", ファイルサイズ:" & Wl_FileLen)
                            '
                            ' --- 前回の日付ファイルがなければコピー
                            If Not System.IO.File.Exists(Gs_INI_DateDir & Ww_File_Date) Then
                                ' No saved copy in Gs_INI_DateDir means this data has not been
                                ' recorded as received, so it is fetched.
                                Wb_CopyFlg = True
                            Else
                                ' --- PCの日付ファイルを取得
                                If Not xOBJ.Read1Line(Gs_INI_TargetDir & Ww_File_Date, Ww_PC_Date) Then
                                    ' An unreadable file becomes "". For the new value that is not
                                    ' a date and leads to a copy; for the saved value it sorts
                                    ' below any non-empty new value.
                                    Ww_PC_Date = ""
                                End If
                                ' --- 前回の日付ファイルを取得
                                If Not xOBJ.Read1Line(Gs_INI_DateDir & Ww_File_Date, Ww_Date_Date) Then
                                    Ww_Date_Date = ""
                                End If
                                ' --- PCの日付ファイルが正常日付の時は処理判定
                                If IsDate(Ww_PC_Date) Then
                                    ' --- 前回 < PC　はコピー
                                    If Ww_Date_Date < Ww_PC_Date Then
                                        ' The two values are compared as strings, not parsed, so
                                        ' the newer one only wins when both files use the same
                                        ' fixed-width format. An equal or earlier new value leaves
                                        ' Wb_CopyFlg False and the .tar is skipped.
                                        Wb_CopyFlg = True
                                    End If
                                Else
                                    ' A new date file whose first line is not a date cannot be
                                    ' judged, so the data is fetched anyway.
                                    Wb_CopyFlg = True
                                End If
                            End If
                        Else
                            ' Without a .date on the server there is nothing to compare against,
                            ' so the .tar is always fetched.
                            Wb_CopyFlg = True
                        End If
                        '
                        If Wb_CopyFlg Then
                            ' --- サーバの本部連携データの存在チェック
                            If Not System.IO.File.Exists(Gs_INI_RecvSv & Ww_Files(Ww_Kensu)) Then
                                ' The file was listed by Dir earlier in this call, so its absence
                                ' here is treated as an error that stops all remaining files.
                                Ww_ErrMsg = "サーバの本部連携データがありません。" _
                                        & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                Gs_ErrMsg = "エラーNo.31:指定サーバに指定ファイルがありません。" _
                                       & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            Ww_File_Tmp = xFILE.GetFileName(Ww_Files(Ww_Kensu)) & ".tmp"
                            '
                            ' --- サーバのデータをコピー(上書き)
                            If xFILE.CopyFile(Gs_INI_RecvSv & Ww_Files(Ww_Kensu), Gs_INI_TargetDir & Ww_File_Tmp) Then
                                Ww_ErrMsg = "サーバから本部連携データをコピーできませんでした。" _
                                        & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                Gs_ErrMsg = "エラーNo.27:指定サーバからファイルがコピーできませんでした。" _
                                        & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            ' --- サイズが異なっていればエラー (転送中にファイル更新されたとみなす)
                            Wl_FileLen = FileLen(Gs_INI_RecvSv & Ww_Files(Ww_Kensu))
                            ' Same size check as for the date file, again reading the server
                            ' length after the copy.
                            If Wl_FileLen <> FileLen(Gs_INI_TargetDir & Ww_File_Tmp) Then
                                Ww_ErrMsg = "指定サーバから本部連携データが正常にコピーできませんでした。" _
                                        & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                Gs_ErrMsg = "エラーNo.28:指定サーバからファイルが正常にコピーできませんでした。" _
                                        & "ファイル名：" & Gs_INI_RecvSv & Ww_Files(Ww_Kensu)
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            ' --- PC上のファイルの名前を変更
                            If xFILE.RenameFile(Gs_INI_TargetDir & Ww_File_Tmp, Ww_Files(Ww_Kensu)) = -1 Then
                                ' On success the .tar appears in Gs_INI_TargetDir under its server
                                ' name, and only after the size check has passed.
                                Ww_ErrMsg = "PCの店舗ファイルの名前変更ができませんでした。" _
                                        & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Tmp
                                Gs_ErrMsg = "エラーNo.22:PCのファイルの名前変更ができませんでした。" _
                                        & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Tmp
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", "店舗ファイルのコピー完了　ファイル名：" & _
                                                Ww_Files(Ww_Kensu) & ", ファイルサイズ：" & Wl_FileLen)
                            '
                            ' --- 今回の日付ファイルが存在すれば　日付ファイルを更新
                            If System.IO.File.Exists(Gs_INI_TargetDir & Ww_File_Date) Then
                                ' The new date is saved to Gs_INI_DateDir only after the .tar is
                                ' in place, so a failure earlier keeps the old saved date and the
                                ' next run fetches the data again.
                                If xFILE.CopyFile(Gs_INI_TargetDir & Ww_File_Date, Gs_INI_DateDir & Ww_File_Date) = -1 Then
                                    Ww_ErrMsg = "PCのファイルがコピーできませんでした(" & Gs_INI_TargetDir & Ww_File_Date & ")"
                                    Gs_ErrMsg = "エラーNo.24:PCのファイルがコピーできませんでした。" _
                                                & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Date
                                    GoTo Pf_RecvHRenkei_LAN_Err
                                End If
                                Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", "日付ファイルをコピー " & Gs_INI_TargetDir & Ww_File_Date & " --> " & Gs_INI_DateDir & Ww_File_Date)
                            End If
                        End If
                        '
                        ' --- 今回の日付ファイルがあれば 確実に削除(ファイル属性:読み取り専用)
                        If System.IO.File.Exists(Gs_INI_TargetDir & Ww_File_Date) Then
                            ' The local date file is removed whether or not the .tar was copied;
                            ' when it was skipped, Gs_INI_DateDir keeps its earlier copy as the
                            ' reference for the next run.
                            If xFILE.DelFile(Gs_INI_TargetDir & Ww_File_Date) = -1 Then
                                Ww_ErrMsg = "PCのファイルが削除できませんでした(" & Gs_INI_TargetDir & Ww_File_Date & ")"
                                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。" _
                                            & "ファイル名：" & Gs_INI_TargetDir & Ww_File_Date
                                GoTo Pf_RecvHRenkei_LAN_Err
                            End If
                            '
                            Call Pf_LogOutput(Gs_INI_ProcID & "(LAN)", "今回日付ファイルを削除 " & Gs_INI_TargetDir & Ww_File_Date)
                        End If
                        '
                    Next

                End If
            End If
        End If

        ' Reached when every listed file was fetched or skipped without error, or when there was
        ' nothing to receive.
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID & "(LAN)", "正常終了")
        Pf_RecvHRenkei_LAN = True
        On Error GoTo 0
        Exit Function
' Reached by explicit GoTo, where Err.Number is 0 and only Ww_ErrMsg carries the reason, or by a
' runtime error, whose number and text go into Ps_Msg.
Pf_RecvHRenkei_LAN_Err:
        '
        ' --- 処理終了
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID & "(LAN)", Ps_Msg)
        End If
        If Ww_ErrMsg <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID & "(LAN)", Ww_ErrMsg)
        End If
        ' The runtime error text takes priority over Ww_ErrMsg in the generic message.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:本部連携データ受信処理(LAN)にてエラーが発生しました。エラー内容：" _
                           & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:本部連携データ受信処理(LAN)にてエラーが発生しました。エラー内容：" _
                           & Ww_ErrMsg
            End If
        End If
        ' The return value stays False from the first assignment.
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID & "(LAN)", "異常終了")

    End Function
    '
	' ------------------------------------
	' 関数名 : Pf_RecvHaisin
	' 機能 : 配信ファイル受信処理
	'        tarファイル(管理データ)の受信のみ
	'
	' 返り値 : True   - 正常終了
	'          False  - 異常終了
	' 機能説明 : 配信フォルダ内のtarファイルを全て端末へ受信
	' ------------------------------------
	Private Function Pf_RecvHaisin() As Boolean
        '
        Dim Ww_FileName As String
        ' Holds the comma-separated target codes; only entries exactly 10 characters long are
        ' processed, and others are skipped silently.
        Dim Ww_Dir() As Object
        Dim Ww_New_Dir As String
        Dim Ww_ErrMsg As String
        '
		Dim Wi_BTrn As Integer
		'
		Pf_RecvHaisin = False
		On Error GoTo Pf_RecvHaisin_Err
		'
		Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
		'
		Ww_ErrMsg = ""
		'
		Ps_Msg = ""
		'
		Ww_Dir = Split(Gs_INI_TargetCD, ",")
		'
		If Trim(Ww_Dir(0)) = "" Then
			' --- 受信対象なし
		Else

            ' Codes are handled in list order, and the first failure leaves the loop, so later
            ' codes are not received in that call.
            For Wi_BTrn = 0 To UBound(Ww_Dir)
                '現在の店舗が対象店舗かチェックする
                If Len(Ww_Dir(Wi_BTrn)) = 10 Then
                    ' Example: code "ABCDE-FGHX" gives Gs_UserID "ABCDEFGH" from characters 1–5
                    ' and 7–9, dropping character 6, and Gs_INI_SubCD "X". These and Gs_Password
                    ' are assigned before Pf_ChangeDirectory and Pf_RecvProc run for that code,
                    ' and the next code overwrites them.
                    Gs_UserID = Mid(Ww_Dir(Wi_BTrn), 1, 5) & Mid(Ww_Dir(Wi_BTrn), 7, 3)
                    '副ＣＤの読込み
                    Gs_INI_SubCD = Mid(Ww_Dir(Wi_BTrn), 10, 1)
                    'パスワードの作成

                    Gs_Password = Gf_CreatePwd(Gs_UserID, Gs_INI_SubCD)
                    '
                    ' --- 対象フォルダへ移動
                    Ww_New_Dir = Pf_ChangeDirectory()
                    ' An empty result from Pf_ChangeDirectory means no working folder could be
                    ' set.
                    If Ww_New_Dir = "" Then
                        Ww_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
                        GoTo Pf_RecvHaisin_Err
                    End If
                    '
                    Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "配信ファイル受信対象店舗ＣＤ：" & Gs_UserID)

                    ' The first nine characters plus "*.rcv.tar" form the pattern,
                    ' "ABCDE-FGH*.rcv.tar" for the example code; the same pattern is passed for
                    ' both name arguments.
                    Ww_FileName = Mid(Ww_Dir(Wi_BTrn), 1, 9) & "*.rcv.tar"
                    '
                    ' --- 共通部分　復旧Ｆ以外
                    If Not Pf_RecvProc(Ww_New_Dir, Ww_FileName, Ww_FileName, False, False, False) Then
                        Ww_ErrMsg = "共通受信処理が異常終了しました。"
                        GoTo Pf_RecvHaisin_Err
                    End If

                    ' The check uses the exact name without a wildcard, for example
                    ' "ABCDE-FGH.rcv.tar"; its absence is only logged, not treated as a failure.
                    Ww_FileName = Mid(Ww_Dir(Wi_BTrn), 1, 9) & ".rcv.tar"
                    '
                    ' --- 受信できたかチェック
                    If System.IO.File.Exists(Gs_INI_TargetDir & Ww_FileName) Then
                        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "配信ファイルが受信できました。 ファイル名：" & Mid(Ww_Dir(Wi_BTrn), 1, 9) & ".rcv.tar")
                    Else
                        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "受信対象の配信ファイルがありませんでした。")
                    End If

                End If
                '
            Next
        End If
        '
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_RecvHaisin = True
        On Error GoTo 0
        Exit Function
' Same priority as in the LAN handler: a numbered Gs_ErrMsg is kept, otherwise runtime error text
' beats Ww_ErrMsg.
Pf_RecvHaisin_Err:
        '
        ' --- 処理終了
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ww_ErrMsg <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ww_ErrMsg)
        End If
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:配信ファイル受信処理にてエラーが発生しました。エラー内容：" _
                           & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:配信ファイル受信処理にてエラーが発生しました。エラー内容：" _
                           & Ww_ErrMsg
            End If
        End If
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
    End Function
	
	''' <summary>
	''' Resolves the working folder with Pf_ChangeDirectory, then asks Pf_RecvProc for .dat files
	''' matching a pattern built from Gs_INI_KouCD and Gs_INI_TenCD.
	''' </summary>
	Private Function Pf_RecvMivirex() As Boolean
		'
		Dim Ww_FileName As String
        Dim Ww_ErrMsg As String
		Dim Ww_New_Dir As String

		Pf_RecvMivirex = False
		On Error GoTo Pf_RecvMivirex_Err
		'
		Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
		'
		Ww_ErrMsg = ""
		'
		Ps_Msg = ""
		'
		' --- 対象フォルダへ移動
		Ww_New_Dir = Pf_ChangeDirectory()
		' Without a working folder no transfer is attempted.
		If Ww_New_Dir = "" Then
			Ww_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
			GoTo Pf_RecvMivirex_Err
		End If

		' Example: with Gs_INI_KouCD "12" and Gs_INI_TenCD "345" the pattern is
		' "01*.12345.999999.dat".
		Ww_FileName = "01*." & Gs_INI_KouCD & Gs_INI_TenCD & ".999999.dat"

		' --- 共通部分
		If Not Pf_RecvProc(Ww_New_Dir, Ww_FileName, Ww_FileName, True, False, False) Then
			Ww_ErrMsg = "共通受信処理が異常終了しました。"
			GoTo Pf_RecvMivirex_Err
		End If
		
		' --- 処理終了
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")

        Pf_RecvMivirex = True
        On Error GoTo 0
        Exit Function
Pf_RecvMivirex_Err:
        '
        ' --- 処理終了
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ww_ErrMsg <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ww_ErrMsg)
        End If
        ' A numbered Gs_ErrMsg set earlier, for example inside Pf_RecvProc, is left unchanged.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:大倉データ受信処理にてエラーが発生しました。エラー内容：" _
                           & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:大倉データ受信処理にてエラーが発生しました。エラー内容：" _
                           & Ww_ErrMsg
            End If
        End If
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
    End Function

    ''' <summary>
    ''' Same sequence as the function above, but the pattern "*.*" asks Pf_RecvProc for every file
    ''' in the working folder.
    ''' </summary>
    Private Function Pf_RecvCoop() As Boolean
        '
        Dim Ww_FileName As String
        Dim Ww_ErrMsg As String
        Dim Ww_New_Dir As String
        Pf_RecvCoop = False
        On Error GoTo Pf_RecvCoop_Err
        '
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
        '
        Ww_ErrMsg = ""
        '
        Ps_Msg = ""
        '
        ' --- 対象フォルダへ移動
        Ww_New_Dir = Pf_ChangeDirectory()
        ' Without a working folder no transfer is attempted.
        If Ww_New_Dir = "" Then
            Ww_ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvCoop_Err
        End If

        Ww_FileName = "*.*"

        ' --- 共通部分
        If Not Pf_RecvProc(Ww_New_Dir, Ww_FileName, Ww_FileName, True, False, False) Then
            Ww_ErrMsg = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvCoop_Err
        End If

        ' --- 処理終了
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")

        Pf_RecvCoop = True
        On Error GoTo 0
        Exit Function
Pf_RecvCoop_Err:
        '
        ' --- 処理終了
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If
        If Ww_ErrMsg <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ww_ErrMsg)
        End If
        ' As in the other handlers, an existing Gs_ErrMsg wins; otherwise Ps_Msg beats Ww_ErrMsg
        ' in the generic No.21 text.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:コープデータ受信処理にてエラーが発生しました。エラー内容：" _
                           & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:コープデータ受信処理にてエラーが発生しました。エラー内容：" _
                           & Ww_ErrMsg
            End If
        End If
        ' The return value stays False from the first assignment.
        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
    End Function

End Module
