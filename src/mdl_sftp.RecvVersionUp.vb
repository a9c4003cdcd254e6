' Three SFTP receive routines live here: one for version-up data, one for backup data and one for
' head-office link data per selected store. Each one first calls Pf_ChangeDirectory to get the
' remote folder, then fetches files with Pf_RecvProc or the xSFTP commands into Gs_INI_TargetDir.
' For version checks, a date file just received into Gs_INI_TargetDir is compared with a saved
' copy in Gs_INI_DateDir. The matching tar is fetched only when the local copy is missing, the
' server date is newer or the server date is unreadable. The received date file is then copied
' into Gs_INI_DateDir, so the next run compares against it. Every failure jumps to a Proc_Err
' block that logs the error and fills Gs_ErrMsg only if it is still empty, so a specific message
' set before the jump wins over the generic No.21 text.
Option Strict Off
Option Explicit On

Partial Module mdl_sftp
	
	'       機能：最新バージョンデータ受信処理
	'  引き数：なし
	'  戻り値：True  - 送信成功
	'          Fasle - 送信失敗
	'備考説明：
	Private Function Pf_RecvVersionUp() As Boolean
		
		' Both run-time errors and explicit failures end at Proc_Err. The function returns
		' True only after reaching the normal end.
		On Error GoTo Proc_Err
		
		Dim Rtn As Boolean
		Dim Ls_msg As String
		Dim Ls_Path As String
		Dim Ls_FileName As String
		Dim Ls_Date_Local As String
        Dim Ls_Date_Server As String
		
		'初期処理
		Pf_RecvVersionUp = False
		
		' This start log entry is always followed by either the 正常終了 or the 異常終了 entry before the
		' function returns.
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
		
		Ls_msg = ""
		' Ps_Msg is module-level and cleared here, so Proc_Err only sees run-time error text from
		' this call.
		Ps_Msg = ""
		
		'FTP送受信対象フォルダに移動
		Ls_Path = Pf_ChangeDirectory
		' An empty path from Pf_ChangeDirectory counts as failure, and nothing is transferred.
		If Ls_Path = "" Then
			Ls_msg = "FTP送受信対象フォルダが設定できませんでした"
			GoTo Proc_Err
		End If
		
        '送信ファイル名
        Ls_FileName = xFILE.GetFileName("NewVersion.date") & "*.date"
		
		' The pattern is passed as both name arguments with all three flags False, the same form
		' used by every Pf_RecvProc call in this module.
		Rtn = Pf_RecvProc(Ls_Path, Ls_FileName, Ls_FileName, False, False, False)
		If Rtn = False Then
			Ls_msg = "共通受信処理が異常終了しました。"
			GoTo Proc_Err
		End If
		
        '受信確認
        If System.IO.File.Exists(Gs_INI_TargetDir & "NewVersion.date") = False Then
			' A True result from Pf_RecvProc is not taken as proof of arrival, so the exact local
			' file is checked as well.
			Ls_msg = "サーバ上に日付情報が存在しないため、最新バージョンを受信できません。"
			' Setting Gs_ErrMsg here keeps this specific message, because Proc_Err does not
			' overwrite a non-empty Gs_ErrMsg.
			Gs_ErrMsg = "エラーNo.19:センタに指定ファイルがありませんでした。ファイル名：NewVersion.date"
			GoTo Proc_Err
		End If
		
        Pf_LogOutput(Gs_INI_ProcID, "日付ファイル受信完了 " & Gs_INI_TargetDir & "NewVersion.date")
		
		'新しいバージョンがあるか調べる
		Rtn = False
        ' With no saved date file in Gs_INI_DateDir (for example on the first run), the tar is
        ' always fetched.
        If System.IO.File.Exists(Gs_INI_DateDir & "NewVersion.date") = False Then
            Rtn = True
        Else
            'サーバ上の日付取得
            Rtn = xOBJ.Read1Line(Gs_INI_TargetDir & "NewVersion.date", Ls_Date_Server)
            ' When a read fails the date becomes an empty string. An empty server date fails
            ' IsDate below and so forces a download, and an empty local date sorts before any
            ' non-empty server date.
            If Rtn = False Then
                Ls_Date_Server = ""
            End If

            'PC上の日付取得
            Rtn = xOBJ.Read1Line(Gs_INI_DateDir & "NewVersion.date", Ls_Date_Local)
            If Rtn = False Then
                Ls_Date_Local = ""
            End If

            '新しいバージョンがあるか調べる
            '日付で調べる①PC上のバージョンがシンボルのデータより古い
            Rtn = False
            ' The comparison below is between two strings, so it follows character order: local
            ' "2013/12/12" against server "2014/01/05" differs at the fourth character ('3' < '4')
            ' and gives True.
            If IsDate(Ls_Date_Server) = True Then
                '比較
                If Ls_Date_Local < Ls_Date_Server Then
                    Rtn = True
                End If
            Else
                ' A server date that cannot be parsed as a date forces the download rather than
                ' skipping it.
                Rtn = True
            End If
        End If
        '新しいバージョンがあったら
        If Rtn = True Then
            '送信ファイル名
            Ls_FileName = xFILE.GetFileName("NewVersion.tar") & "*.tar"

            ' This runs only when a newer version was found, so the tar is never fetched when the
            ' dates show the PC is current.
            Rtn = Pf_RecvProc(Ls_Path, Ls_FileName, Ls_FileName, False, False, False)
            If Rtn = False Then
                Ls_msg = "共通受信処理が異常終了しました。"
                GoTo Proc_Err
            End If

            '受信確認
            If System.IO.File.Exists(Gs_INI_TargetDir & "NewVersion.tar") = False Then
                Ls_msg = "サーバ上に最新バージョンファイルがありませんでした。"
                Gs_ErrMsg = "エラーNo.19:センタに指定ファイルがありませんでした。ファイル名：NewVersion.tar"
                GoTo Proc_Err
            End If

            Pf_LogOutput(Gs_INI_ProcID, "最新バージョンファイル受信完了 " & Gs_INI_TargetDir & "NewVersion.tar")

            '日付ファイルをDate下（)にコピー
            If xFILE.CopyFile(Gs_INI_TargetDir & "NewVersion.date", Gs_INI_DateDir & "NewVersion.date") = -1 Then
                Ls_msg = "PCのファイルがコピーできませんでした(" & Gs_INI_TargetDir & "NewVersion.date)"
                Gs_ErrMsg = "エラーNo.24:PCのファイルがコピーできませんでした。ファイル名：" & Gs_INI_TargetDir & "NewVersion.date"
                GoTo Proc_Err
            End If

            Pf_LogOutput(Gs_INI_ProcID, "日付ファイルをコピー " & Gs_INI_TargetDir & "NewVersion.date --> " & Gs_INI_DateDir & "NewVersion.date")

        End If

		'DATEファイルを削除

		If xFILE.DelFile(Gs_INI_TargetDir & "NewVersion.date") = -1 Then
			' The received date file is deleted whether or not a newer version was found. DelFile
			' reports failure with -1.
			Ls_msg = "PCのファイルが削除できませんでした(" & Gs_INI_TargetDir & "NewVersion.date)"
			Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & "NewVersion.date"
			GoTo Proc_Err
		End If
		
		Pf_LogOutput(Gs_INI_ProcID, "日付ファイルを削除 " & Gs_INI_TargetDir & "NewVersion.date")
		
		'正常終了
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
		' The return value is set True only on this path, after the handler is switched off. Every
		' jump to Proc_Err leaves it at the initial False.
		On Error GoTo 0
		Pf_RecvVersionUp = True
		Exit Function
		
Proc_Err: 
		' Err.Number is nonzero only when a run-time error caused the jump. An explicit GoTo
		' leaves it at zero, so Ps_Msg stays empty and Ls_msg supplies the detail.
		If Err.Number <> 0 Then
			Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
		End If
		
		'異常終了
		If Ls_msg <> "" Then
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ls_msg)
		End If
		
		' Order of priority: a specific Gs_ErrMsg set before the jump, then the run-time error
		' text, then Ls_msg. For example, a failed directory change gives No.21 followed by the
		' folder message.
		If Gs_ErrMsg = "" Then
			If Ps_Msg <> "" Then
				Gs_ErrMsg = "エラーNo.21:バージョンアップデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
			Else
				Gs_ErrMsg = "エラーNo.21:バージョンアップデータ受信処理にてエラーが発生しました。エラー内容：" & Ls_msg
			End If
		End If
		
		' The function ends here with the False it was given at the start.
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
	End Function
	
	
	'       機能：バックアップデータ受信処理
	'  引き数：なし
	'  戻り値：True  - 送信成功
	'          Fasle - 送信失敗
	'備考説明：
	Private Function Pf_RecvBackup() As Boolean
		
		On Error GoTo Proc_Err
		
		Dim Rtn As Boolean
		Dim Ls_msg As String
		Dim Ls_Path As String
		Dim Ls_FileName As String
		
		'初期処理
		Pf_RecvBackup = False
		
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")
		
		Ls_msg = ""
		Ps_Msg = ""
		
		'FTP送受信対象フォルダに移動
		Ls_Path = Pf_ChangeDirectory
		' As in the version-up routine, an empty path stops the function before any transfer.
		If Ls_Path = "" Then
			Ls_msg = "FTP送受信対象フォルダが設定できませんでした"
			GoTo Proc_Err
		End If
		
		'送信ファイル名
		Ls_FileName = Gs_INI_KouCD & Gs_INI_TenCD & "*.tar"
		
		' All tar files whose names start with Gs_INI_KouCD followed by Gs_INI_TenCD are
		' requested. There is no local existence check afterwards, so the result rests only on
		' Pf_RecvProc.
		Rtn = Pf_RecvProc(Ls_Path, Ls_FileName, Ls_FileName, False, False, False)
		If Rtn = False Then
			Ls_msg = "共通受信処理が異常終了しました。"
			GoTo Proc_Err
		End If
		
		'正常終了
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
		On Error GoTo 0
		Pf_RecvBackup = True
		Exit Function
Proc_Err: 
		
		If Err.Number <> 0 Then
			Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
		End If
		
		'異常終了
		If Ls_msg <> "" Then
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ls_msg)
		End If
		
		' The same priority applies here: an existing Gs_ErrMsg, then run-time error text, then
		' Ls_msg.
		If Gs_ErrMsg = "" Then
			If Ps_Msg <> "" Then
				Gs_ErrMsg = "エラーNo.21:バックアップデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
			Else
				Gs_ErrMsg = "エラーNo.21:バックアップデータ受信処理にてエラーが発生しました。エラー内容：" & Ls_msg
			End If
		End If
		
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
	End Function
	
	
	'       機能：本部連携データ受信処理
	'  引き数：なし
	'  戻り値：True  - 送信成功
	'          Fasle - 送信失敗
	'備考説明：
	Private Function Pf_RecvHRenkei() As Boolean
		
		
		On Error GoTo Proc_Err
		
		Dim Rtn As Boolean
		
		Dim Ls_msg As String
		Dim Ls_Path As String
		Dim Ls_FileName As String
		Dim Ls_Name As String
		Dim Ls_Size As String
		Dim Li_Cnt As Integer
		Dim Ls_ReadDay_Tenpo As String
		Dim Ls_ReadDay_Server As String
		Dim Ls_DateFile As String

        'ver05-->
        Dim Ls_FileList As Object()
        Dim Li_SlctTenpoCnt As Integer
        Dim arrSlctTenpo As Object()
        'ver05<--

        '初期処理
        Pf_RecvHRenkei = False

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ls_msg = ""
        Ps_Msg = ""

        '選択店舗を分割
        arrSlctTenpo = Split(Gs_INI_TargetCD, ",")

        ' Split on an empty or blank Gs_INI_TargetCD gives one blank element, so nothing is
        ' received and the function still returns True. Only element 0 is tested here. Later blank
        ' entries are skipped by the check in the second loop.
        If Trim(arrSlctTenpo(0)) = "" Then
            '選択店舗なし
        Else

            '展開先ディレクトリに移動
            Ls_Path = Pf_ChangeDirectory
            If Ls_Path = "" Then
                Ls_msg = "FTP送受信対象フォルダが設定できませんでした"
                GoTo Proc_Err
            End If


            '===== (Start) ver05 2013.12.12  =====

            'ver05
            '選択店舗ごとに出力ファイル数が異なるため"*.dat"でなく"*.date"に設定する
            Ls_FileName = "*.date"


            'ファイルリスト作成(FFコマンド)
            Rtn = xSFTP.DirCommand(Ls_Path, Ls_FileName)

            ' DirCommand lists every remote *.date entry. CreateFileList_SlctTenpo then narrows
            ' this to the selected stores, and it must fill Ls_FileList, because the loop below
            ' reads that list with UBound.
            If Rtn = False Then
                Ls_msg = "ファイルリスト取得通信に失敗しました"
                GoTo Proc_Err
            End If


            '選択店舗ごとのファイルリストを作成
            Rtn = xSFTP.CreateFileList_SlctTenpo(Ls_FileList, arrSlctTenpo)

            If Rtn = False Then
                Ls_msg = "ファイルリスト生成処理に失敗しました"
                GoTo Proc_Err
            End If


            '選択店舗ファイル一括受信(MGETコマンド)
            Rtn = xSFTP.GetCommand(Ls_Path, Ls_FileList)


            ' GetCommand fetches every entry of Ls_FileList in one call. Any failure stops
            ' processing before a single file is checked.
            If Rtn = False Then
                Ls_msg = "ファイル受信通信に失敗しました"
                GoTo Proc_Err
            End If


            '受信ファイル毎に処理
            '先頭行はタイトルなのでカウンタは1から
            For Li_Cnt = 1 To UBound(Ls_FileList)

                'ファイル名取得
                Ls_Name = Ls_FileList(Li_Cnt)(enmFile.FileName)
                ' Each list row is indexed by enmFile, and row 0 is a title row. The size is kept
                ' as text and converted with CInt in the check below, so a non-numeric size raises
                ' a run-time error that ends at Proc_Err.
                Ls_Size = Ls_FileList(Li_Cnt)(enmFile.Size)

                ' Each received file is expected in Gs_INI_TargetDir under GetFileName of the
                ' listed name plus ".tmp". It must exist and match the listed size before it is
                ' renamed to the listed name.
                Ls_DateFile = Gs_INI_TargetDir & xFILE.GetFileName(Ls_FileList(Li_Cnt)(enmFile.FileName)) & ".tmp"

                'ファイル存在チェック
                If System.IO.File.Exists(Ls_DateFile) = False Then
                    '存在しない
                    Ls_msg = "ファイル受信に失敗しました(" & Ls_Name & ")"
                    Gs_ErrMsg = "エラーNo.17:センタからファイルが受信できませんでした。ファイル名：" & Ls_Name
                    GoTo Proc_Err
                End If

                'ファイルサイズの比較
                If FileLen(Ls_DateFile) <> CInt(Ls_Size) Then
                    Ls_msg = "ファイルサイズが異なります(" & Ls_Name & ")"
                    Gs_ErrMsg = "エラーNo.18:センタのファイルが正常に受信できませんでした。ファイル名：" & Ls_Name
                    GoTo Proc_Err
                End If

                Pf_LogOutput(Gs_INI_ProcID, "受信ファイル名：" & Ls_DateFile & ",ファイルサイズ：" & Ls_Size)

                'ファイル名変更前に.tand.dateファイルを削除
                If xFILE.DelFile(Gs_INI_TargetDir & Ls_Name) = -1 Then
                    ' Any file already holding the final name is deleted first, so the rename from
                    ' .tmp can take that name.
                    Ls_msg = "PCのファイルが削除できませんでした(" & Ls_DateFile & ")"
                    Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Ls_Name
                    GoTo Proc_Err
                End If

                'ファイル名変更(*.tmp --> *.date)
                If xFILE.RenameFile(Ls_DateFile, Ls_Name) <> 0 Then
                    ' RenameFile reports success with 0. Any other value stops processing of
                    ' all remaining files.
                    Ls_msg = "PCのファイル名の変更ができませんでした(" & Ls_DateFile & ")"
                    Gs_ErrMsg = "エラーNo.22:PCのファイル名の変更ができませんでした。ファイル名：" & Ls_DateFile
                    GoTo Proc_Err
                End If

                Pf_LogOutput(Gs_INI_ProcID, "受信ファイル名変更 " & Ls_DateFile & " --> " & Ls_Name)

            Next Li_Cnt


            'ver05
            '受信した*.dateファイルの数だけ処理
            For Li_SlctTenpoCnt = 0 To UBound(arrSlctTenpo)

                '既にupGradeしていればスキップ
                If arrSlctTenpo(Li_SlctTenpoCnt) <> "" Then


                    '===== (End) ver05 2013.12.12  =====

                    'バージョンチェック
                    '新しいバージョンがあるか調べる
                    Rtn = False

                    '日付ファイル名の設定
                    Ls_DateFile = arrSlctTenpo(Li_SlctTenpoCnt) & ".date"


                    'バージョンチェック
                    If System.IO.File.Exists(Gs_INI_TargetDir & Ls_DateFile) = True Then
                        '存在するので日付比較

                        If System.IO.File.Exists(Gs_INI_DateDir & Ls_DateFile) = False Then
                            ' A missing saved copy for this store in Gs_INI_DateDir means its tar
                            ' is fetched.
                            Rtn = True
                        Else
                            'サーバ上の日付取得
                            Rtn = xOBJ.Read1Line(Gs_INI_TargetDir & Ls_DateFile, Ls_ReadDay_Server)
                            If Rtn = False Then
                                Ls_ReadDay_Server = ""
                            End If

                            'PC上の日付取得
                            Rtn = xOBJ.Read1Line(Gs_INI_DateDir & Ls_DateFile, Ls_ReadDay_Tenpo)
                            If Rtn = False Then
                                Ls_ReadDay_Tenpo = ""
                            End If

                            '新しいバージョンがあるか調べる
                            '日付で調べる①PC上のバージョンがシンボルのデータより古い
                            Rtn = False
                            If IsDate(Ls_ReadDay_Server) = True Then
                                '比較
                                If Ls_ReadDay_Tenpo < Ls_ReadDay_Server Then
                                    Rtn = True
                                End If
                            Else
                                ' An unparseable server date forces the download. A store with no
                                ' received date file at all is also given Rtn True by the outer
                                ' Else.
                                Rtn = True
                            End If
                        End If
                    Else
                        'ないのでバージョンUPにしておく
                        'バージョン無いから下記処理のシンボルから受信させる　最初に受信 PC上に　TenCd.date　ファイルがあるかを基準としてTrueにする
                        Rtn = True
                    End If

                    '新しいバージョンがあったら
                    If Rtn = True Then
                        'バージョンファイルがあった場合は本体もダウンロードする

                        '追加2008/05/07 文字列取得位置をシンボル内部に追加
                        Ls_FileName = arrSlctTenpo(Li_SlctTenpoCnt) & "*" & ".tar"

                        'バージョン上げするファイル
                        Rtn = Pf_RecvProc(Ls_Path, Ls_FileName, Ls_FileName, False, False, False)

                        ' One store's failed Pf_RecvProc aborts all the stores after it, because
                        ' the jump leaves the loop.
                        If Rtn = False Then
                            Ls_msg = "店舗ファイルの受信ができませんでした。ファイル名：" & arrSlctTenpo(Li_SlctTenpoCnt) & ".tar"
                            GoTo Proc_Err
                        End If

                        '受信確認(実体）
                        If System.IO.File.Exists(Gs_INI_TargetDir & arrSlctTenpo(Li_SlctTenpoCnt) & ".tar") = False Then
                            ' The exact store-code-plus-.tar file is checked, not the wildcard
                            ' pattern. If it is missing this is only logged, and the date is not
                            ' saved, so the next run treats the store as new again.
                            Pf_LogOutput(Gs_INI_ProcID, "店舗ファイルがありませんでした。ファイル名：" & arrSlctTenpo(Li_SlctTenpoCnt) & ".tar")
                        Else
                            Pf_LogOutput(Gs_INI_ProcID, "店舗ファイルの受信完了　ファイル名：" & arrSlctTenpo(Li_SlctTenpoCnt) & ".tar")
                            '日付ファイルをDate下（待避）
                            If System.IO.File.Exists(Gs_INI_TargetDir & Ls_DateFile) = True Then
                                ' The date file is saved into Gs_INI_DateDir only after the
                                ' store's tar is present, which keeps the saved date in step with
                                ' what was received.
                                If xFILE.CopyFile(Gs_INI_TargetDir & Ls_DateFile, Gs_INI_DateDir & Ls_DateFile) = -1 Then
                                    Ls_msg = "PCのファイルがコピーできませんでした(" & Gs_INI_TargetDir & Ls_DateFile & ")"
                                    Gs_ErrMsg = "エラーNo.24:PCのファイルがコピーできませんでした。ファイル名：" & Gs_INI_TargetDir & Ls_DateFile
                                    GoTo Proc_Err
                                End If

                                Pf_LogOutput(Gs_INI_ProcID, "今回日付ファイルをコピー " & Gs_INI_TargetDir & Ls_DateFile & " --> " & Gs_INI_DateDir & Ls_DateFile)
                            End If
                        End If
                    End If

                    'DATEファイルを削除
                    If System.IO.File.Exists(Gs_INI_TargetDir & Ls_DateFile) = True Then
                        ' The store's received date file is deleted whenever it exists, whether or
                        ' not a tar was fetched.
                        If xFILE.DelFile(Gs_INI_TargetDir & Ls_DateFile) = -1 Then
                            Ls_msg = "PCのファイルが削除できませんでした(" & Gs_INI_TargetDir & Ls_DateFile & ")"
                            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & Ls_DateFile
                            GoTo Proc_Err
                        End If

                        Pf_LogOutput(Gs_INI_ProcID, "今回日付ファイルを削除 " & Gs_INI_TargetDir & Ls_DateFile)
                    End If

                End If
            Next Li_SlctTenpoCnt

        End If

		'正常終了
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
		On Error GoTo 0
		' True is returned here both after every selected store is processed and when no store was
		' selected.
		Pf_RecvHRenkei = True
		Exit Function
		
		
Proc_Err: 
		If Err.Number <> 0 Then
			Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
		End If
		
		'異常終了
		If Ls_msg <> "" Then
			Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ls_msg)
		End If
		
		' The same priority as in the other two routines decides which message ends up in
		' Gs_ErrMsg.
		If Gs_ErrMsg = "" Then
			If Ps_Msg <> "" Then
				Gs_ErrMsg = "エラーNo.21:本部連携データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
			Else
				Gs_ErrMsg = "エラーNo.21:本部連携データ受信処理にてエラーが発生しました。エラー内容：" & Ls_msg
			End If
		End If
		
		Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
	End Function
	
End Module
