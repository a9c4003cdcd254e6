' Runs one SFTP transfer job, chosen by the INI process ID in Gs_INI_ProcID. Gf_SFTPNetconnect may
' build a password, then dispatches to a per-job send or receive function, then calls
' Gf_SendVanInfo for most jobs and returns the job's result. Each receive function shown gets the
' center-side folder from Pf_ChangeDirectory, which derives it from the same process ID and
' Gs_UserID, and then hands that folder and file patterns to Pf_RecvProc. Errors follow one shared
' rule: the first code that sets Gs_ErrMsg wins, and later handlers only fill it when it is still
' empty.
Partial Module mdl_sftp
    ''' <summary>
    ''' Module-level holder for runtime error text. Each receive function clears it on entry and
    ''' fills it in its handler from Err, and it decides which detail goes into the fallback error
    ''' No.21 message.
    ''' </summary>
    Dim Ps_Msg As String

    Public Function Gf_SFTPNetconnect() As Boolean

        Dim Lf_Ret As Boolean
        Dim Ls_ErrMsg As String

        ' Starts as False, so every exit through Proc_Err reports failure without setting the
        ' result again.
        Gf_SFTPNetconnect = False

        On Error GoTo Proc_Err

        Pf_LogOutput("SFTP送受信", "処理ID<" & Gs_INI_ProcID & "> 処理開始")

        ' The two distribution-file job IDs skip password creation, and every other ID refreshes
        ' Gs_Password from Gs_UserID and Gs_INI_SubCD before dispatching.
        Select Case Gs_INI_ProcID
            Case "配信ファイル受信", "配信ファイル送信"
                'パスワードの作成なし
            Case Else
                Gs_Password = Gf_CreatePwd(Gs_UserID, Gs_INI_SubCD)
        End Select


        ' Each ID must also be known to Pf_ChangeDirectory, or the chosen receive function fails
        ' with error No.04 there. Adding a job means adding a case in both selects.
        Select Case Gs_INI_ProcID

            Case "卸納品"
                Lf_Ret = Pf_RecvONohin				'Ｄａｔファイル受信

            Case "在庫共有受信"
                Lf_Ret = Pf_RecvZKyoyu				'在庫共有受信
            Case "マザー受信"
                Lf_Ret = Pf_RecvMother				'マザー受信
            Case "相互連携受信"
                Lf_Ret = Pf_RecvSRenkei             '相互連携受信
            Case "受注伝票受信購買"
                Lf_Ret = Pf_RecvDenKoubai           '受注伝票受信購買
            Case "バーター伝票受信"
                Lf_Ret = Pf_RecvBarter              'バーター伝票受信
            Case "卸納品購買"
                Lf_Ret = Pf_RecvNohKoubai           '卸納品購買
            Case "OTC受信"
                Lf_Ret = Pf_RecvOTC                 'OTC受信
            ' Eight distinct IDs share one receive routine, so that routine presumably tells them
            ' apart by reading Gs_INI_ProcID itself.
            Case "発注受信", "受領受信", "H発注受信", "H検品受信", "H支払受信", "H返品受信", "商品受信", "支払受信"
                Lf_Ret = Pf_RecvHachu()             'H発注/H検品/H返品/商品

            Case "退院"
                Lf_Ret = Pf_RecvTaiin               '退院
            Case "バージョンアップ"                         'バージョンアップ
                Lf_Ret = Pf_RecvVersionUp()
            Case "バックアップ受信"                         'バックアップ受信
                Lf_Ret = Pf_RecvBackup()
            Case "本部連携受信"                             '本部連携受信

                ' A connection type of "9" selects the LAN variant of the head-office link, and
                ' any other value uses the normal variant. The send case for "本部連携" below follows
                ' the same rule.
                If Gs_Connect = "9" Then
                    Lf_Ret = Pf_RecvHRenkei_LAN()
                Else
                    Lf_Ret = Pf_RecvHRenkei()
                End If
            Case "配信ファイル受信"							'配信ファイル受信
                Lf_Ret = Pf_RecvHaisin()
            Case "大倉受信"                                 '大倉受信
                Lf_Ret = Pf_RecvMivirex()
            Case "コープ受信"                               'コープ受信
                Lf_Ret = Pf_RecvCoop()

            Case "卸発注"
                Lf_Ret = Pf_SendOHachu				'Ｄａｔファイル送信
            ' Both IDs use one sender. Pf_ChangeDirectory maps both to the user's "/recv/" folder.
            Case "分譲送信", "小分発注"
                Lf_Ret = Pf_SendIDO                 '分譲伝票送信  '分譲→小分発注
            Case "在庫共有送信"
                Lf_Ret = Pf_SendZKyoyu				'在庫共有送信

            Case "相互連携送信"                             '相互連携送信
                Lf_Ret = Pf_SendSRenkei()

            Case "本部連携"									'本部連携送信
                If Gs_Connect = "9" Then
                    Lf_Ret = Pf_SendHRenkei_LAN()
                Else
                    Lf_Ret = Pf_SendHRenkei()
                End If
            Case "OTC送信"
                Lf_Ret = Pf_SendOTC()               'OTC送信
            Case "納品送信"
                Lf_Ret = Pf_SendNohin()             '納品送信
            Case "H欠品送信"
                Lf_Ret = Pf_SendKeppin()            '欠品送信
            Case "入院"
                Lf_Ret = Pf_SendNyuin()             '入院
            Case "バックアップ"                             'バックアップ送信
                Lf_Ret = Pf_SendBackup()

            Case "配信ファイル送信"							'配信ファイル送信
                Lf_Ret = Pf_SendHaisin()

            Case "バージョンアップ送信"                     'バージョンアップ送信
                Lf_Ret = Pf_SendVerup()
            Case "大倉送信"                                 '大倉送信
                Lf_Ret = Pf_SendMivirex()
            Case "コープ送信"                               'コープ送信
                Lf_Ret = Pf_SendCoop()
            ' An unknown ID sets error No.03 before jumping. Because Gs_ErrMsg is then non-empty,
            ' the handler keeps No.03 instead of the generic No.21.
            Case Else
                Pf_LogOutput("SFTP送受信", "規定外の処理ID<" & Gs_INI_ProcID & ">")
                Gs_ErrMsg = "エラーNo.03:INIファイルのPROC_ID[" & Gs_INI_ProcID & "]が規定外です。"
                GoTo Proc_Err
        End Select

        ' Gs_ErrMsg is saved and restored around the VAN information step, so whatever that step
        ' writes cannot replace the message left by the transfer. It also runs when Lf_Ret is
        ' False, because a failed job returns here normally rather than jumping to Proc_Err.
        Ls_ErrMsg = Gs_ErrMsg

        Select Case Gs_INI_ProcID
            Case "配信ファイル受信", "配信ファイル送信"
                '配信ファイル送受信の場合は、VANプロバイダ情報ファイルは送信しない

            Case Else
                Gf_SendVanInfo()            'VANプロバイダ情報作成
        End Select

        Gs_ErrMsg = Ls_ErrMsg

        Pf_LogOutput("SFTP送受信", "処理ID<" & Gs_INI_ProcID & "> 処理結果<" & Lf_Ret & ">")
        ' A False here comes from the job function returning normally, while runtime errors in
        ' this function go through Proc_Err.
        Gf_SFTPNetconnect = Lf_Ret
        Exit Function

Proc_Err:
        Pf_LogOutput("SFTP送受信", "処理ID<" & Gs_INI_ProcID & "> 処理結果<false>")
        Dim ErrMsg As String = ""
        ' Err.Number is zero when the handler is reached by GoTo, so ErrMsg stays empty and the
        ' log line at the end is blank.
        If Err.Number <> 0 Then
            ErrMsg = "異常終了<" & Err.Number & ">" & Err.Description
        End If
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:センタとの通信処理にてエラーが発生しました。" & ErrMsg
        End If
        Pf_LogOutput("SFTP送受信", ErrMsg)
        Exit Function
    End Function


    '********************************************************************************/
    '* 概要：処理IDに応じたセンタ側の作業フォルダを決定する
    '* 戻値：作業フォルダのパス（設定できない時は空文字）
    '* 備考：
    '********************************************************************************/
    Private Function Pf_ChangeDirectory() As String

        ' An empty return is the failure signal. The receive functions shown test for it and stop
        ' with their own message.
        Pf_ChangeDirectory = ""

        On Error GoTo Proc_Err

        Dim Ls_RemoteDir As String
        ' Paths are built as "/" + user + "/sub/" + trailing slash. For example, Gs_UserID "U01"
        ' with "卸納品" gives "/U01/send/", while the shared master and version jobs use
        ' "/kyotsu/..." without the user ID.
        Ls_RemoteDir = "/"

        Select Case Gs_INI_ProcID
            Case "卸納品"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "在庫共有受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/kyoyu/"

            Case "マザー受信"
                Ls_RemoteDir = Ls_RemoteDir & "kyotsu/mother/"

                '相互連携受信、H発注・H検品・H返品・商品・支払、Dat受信、Z発注（分譲）、（本部連携受信）
                '受注伝票受信購買、バーター伝票受信
            Case "相互連携受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/etc/"

            Case "受注伝票受信購買"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "バーター伝票受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/barter/"

                '卸納品購買、OTC受信
            Case "卸納品購買"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "OTC受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/otc/"

            Case "発注受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "受領受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "H発注受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "H検品受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "H支払受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "H返品受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "商品受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "支払受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

            Case "退院"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/dock/"

            Case "バージョンアップ"
                '店舗単位バージョンアップ対応
                If Gs_INI_TargetCD = "" Then
                    Ls_RemoteDir = Ls_RemoteDir & "kyotsu/newver/" & Gs_INI_DLVer & "/"
                Else
                    Ls_RemoteDir = Ls_RemoteDir & "kyotsu/newver/" & Gs_INI_TargetCD & "/"
                End If

            Case "バックアップ受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/backup/"

            Case "本部連携受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/honbu/"
                '配信、相互連携受信、H発注・H検品・H返品・商品・支払、Dat受信、Z発注（分譲）
            Case "配信ファイル受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/dock/"

                '大倉受信
            Case "大倉受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

                'コープ受信
            Case "コープ受信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/send/"

                '卸発注
            Case "卸発注"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"

                '分譲送信
            Case "分譲送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"

                '小分発注追加(610)
            Case "小分発注"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"

            Case "在庫共有送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/kyoyu/"

                '(17)相互連携送信（AT）追加対応
            Case "相互連携送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/etc/"
            Case "本部連携"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/honbu/"
            Case "OTC送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/otc/"

            Case "納品送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"
            Case "H欠品送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"
            Case "入院"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/dock/"
            Case "バックアップ"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/backup/"
            Case "配信ファイル送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/dock/"

            Case "バージョンアップ送信"
                '店舗単位バージョンアップ対応
                If Gs_INI_TargetCD = "" Then
                    Ls_RemoteDir = Ls_RemoteDir & "kyotsu/newver/" & Gs_INI_DLVer & "/"
                Else
                    Ls_RemoteDir = Ls_RemoteDir & "kyotsu/newver/" & Gs_INI_TargetCD & "/"
                End If

                '大倉送信
            Case "大倉送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"

                'コープ送信
            Case "コープ送信"
                Ls_RemoteDir = Ls_RemoteDir & Gs_UserID & "/recv/"

            ' An unknown ID records error No.04 and returns "". Gs_ErrMsg is then already set, so
            ' the handler's No.21 message is not applied.
            Case Else
                Pf_LogOutput("フォルダ設定処理", "規定外の処理ID<" & Gs_INI_ProcID & ">")
                Gs_ErrMsg = "エラーNo.04:センタフォルダの設定ができませんでした。PROC_ID[" & Gs_INI_ProcID & "]が規定外です。"
                GoTo Proc_Err
        End Select

        Pf_ChangeDirectory = Ls_RemoteDir
        Exit Function

Proc_Err:

        Dim ErrMsg As String = ""
        If Err.Number <> 0 Then
            ErrMsg = "異常終了<" & Err.Number & ">" & Err.Description
        End If

        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:センタフォルダ設定ができませんでした。エラー内容：" & ErrMsg
        End If

        ' An explicit GoTo leaves Err.Number at zero, so the log falls back to a plain
        ' abnormal-end marker.
        If ErrMsg = "" Then
            Pf_LogOutput("フォルダ設定処理", "異常終了")
        Else
            Pf_LogOutput("フォルダ設定処理", ErrMsg)
        End If
        Exit Function
    End Function

    '********************************************************************************/
    '* 概要：納品ＤＡＴファイル受信
    '* 戻値：True=正常終了
    '* 備考：
    '********************************************************************************/
    Private Function Pf_RecvONohin() As Boolean

        Dim Ls_Serch As String
        Dim Ls_RemoteDir As String
        Dim Ls_RetMsg As String

        Pf_RecvONohin = False

        On Error GoTo Proc_Err

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ls_RetMsg = ""
        ' Cleared so that a message from an earlier call cannot leak into this call's error text.
        Ps_Msg = ""

        Ls_RemoteDir = Pf_ChangeDirectory()
        If Ls_RemoteDir = "" Then
            Ls_RetMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Proc_Err
        End If

        ' The pattern combines a fixed "22" prefix with the company code. With Gs_INI_KouCD "05"
        ' it becomes "22*.05*.*.dat". The same pattern is passed as both file arguments.
        Ls_Serch = "22*." & Gs_INI_KouCD & "*.*.dat"
        If Not Pf_RecvProc(Ls_RemoteDir, Ls_Serch, Ls_Serch, True, True, True) Then
            Ls_RetMsg = "共通受信処理が異常終了しました。"
            GoTo Proc_Err
        End If

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_RecvONohin = True
        Exit Function

Proc_Err:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ls_RetMsg <> "" Then
            Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ls_RetMsg)
        End If

        ' A message set earlier, for example inside Pf_RecvProc, is kept. Otherwise the runtime
        ' error text is preferred over the local step message.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:納品データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:納品データ受信処理にてエラーが発生しました。エラー内容：" & Ls_RetMsg
            End If
        End If

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function
    End Function

    '********************************************************************************/
    '* 概要：在庫共有データ、推奨品データ受信
    '* 戻値：True=正常終了
    '* 備考：
    '*     在庫共有は各店１回　るんるんタブレットが無かった頃の名残
    '*     推奨品は全店同じカード１枚
    '*     推奨品日付で日付が同じであれば配布しない
    '********************************************************************************/
    Private Function Pf_RecvZKyoyu() As Boolean

        Dim Ls_Serch As String
        Dim Ls_RemoteDir As String
        Dim Ls_RetMsg As String
        Dim Lf_Ret As Boolean
        Dim Ls_InDate As String
        Dim Ls_ServDate As String
        Dim Ls_akaFile As String
        Dim dir As String

        Pf_RecvZKyoyu = False

        On Error GoTo Proc_Err

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ls_RetMsg = ""
        ' The handler below checks Ps_Msg and Ls_RetMsg in that order, so both must start empty
        ' for each call.
        Ps_Msg = ""

        'ディレクトリの移動
        Ls_RemoteDir = Pf_ChangeDirectory()
        If Ls_RemoteDir = "" Then
            Ls_RetMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Proc_Err
        End If

        '共有データファイル処理
        Pf_LogOutput(Gs_INI_ProcID, "共有データファイル受信　開始")

        ' The exact store file name (company code + store code + "KYOYU.tmp.Z") goes with a
        ' wildcard pattern that also matches suffixed variants of that name.
        Ls_akaFile = Gs_INI_KouCD & Gs_INI_TenCD & "KYOYU.tmp.Z"
        Ls_Serch = Gs_INI_KouCD & Gs_INI_TenCD & "KYOYU*.tmp.Z"

        If Not Pf_RecvProc(Ls_RemoteDir, Ls_akaFile, Ls_Serch, False, False, False) Then
            Ls_RetMsg = "共通受信処理が異常終了しました。"
            GoTo Proc_Err
        End If

        Pf_LogOutput(Gs_INI_ProcID, "共有データファイル受信　正常終了")


        '推奨品データ処理
        Pf_LogOutput(Gs_INI_ProcID, "推奨品データ日付ファイル受信　開始")

        '推奨日付ファイルのダウンロード
        Ls_Serch = xFILE.GetFileName("SUISYOU.date") & "*.date"
        ' The recommended-items date file is fetched first. Whether it then exists in
        ' Gs_INI_TargetDir decides if anything further is done.
        If Not Pf_RecvProc(Ls_RemoteDir, Ls_Serch, Ls_Serch, False, False, False) Then
            Ls_RetMsg = "共通受信処理が異常終了しました。"
            GoTo Proc_Err
        End If

        ' No date file locally after the download means the center published no recommended items,
        ' and that counts as success.
        If Not System.IO.File.Exists(Gs_INI_TargetDir & "SUISYOU.date") Then
            Pf_LogOutput(Gs_INI_ProcID, "日付ファイルなしのため、推奨品配布なし")
        Else

            Pf_LogOutput(Gs_INI_ProcID, "日付ファイル受信完了 " & Gs_INI_TargetDir & "SUISYOU.date")

            Lf_Ret = False
            ' With no stored date from a previous run, the recommended data is always downloaded.
            If Not System.IO.File.Exists(Gs_INI_DateDir & "SUISYOU.date") Then
                Lf_Ret = True
            Else
                '日付ファイルのチェック
                '受信した日付ファイルの方が新しい時だけ、推奨品をダウンロード
                If Not xOBJ.Read1Line(Gs_INI_TargetDir & "SUISYOU.date", Ls_ServDate) Then
                    Ls_ServDate = ""
                End If
                If Not xOBJ.Read1Line(Gs_INI_DateDir & "SUISYOU.date", Ls_InDate) Then
                    Ls_InDate = ""
                End If

                ' This is a string comparison, not a date comparison, so it only orders dates
                ' correctly when both files use the same fixed-width format. An unreadable or
                ' non-date server value forces a download.
                If IsDate(Ls_ServDate) Then
                    If Ls_InDate < Ls_ServDate Then
                        Lf_Ret = True
                    End If
                Else
                    Lf_Ret = True
                End If
            End If

            If Lf_Ret Then
                '推奨品データファイルのダウンロード
                Pf_LogOutput(Gs_INI_ProcID, "推奨品データ受信　開始")

                Ls_Serch = "*SUISYOU.tmp.Z"
                If Not Pf_RecvProc(Ls_RemoteDir, Ls_Serch, Ls_Serch, False, False, False) Then
                    Ls_RetMsg = "共通受信処理が異常終了しました。"
                    GoTo Proc_Err
                End If


                'ファイル数の確認
                Dim sEnt() As String
                ' Counts the matching files in the local target folder after the download, not on
                ' the server. Exactly one is required: zero gives error No.19 "no file", and two
                ' or more gives error No.19 with the count.
                sEnt = System.IO.Directory.GetFileSystemEntries(Gs_INI_TargetDir, "*SUISYOU.tmp.Z")
                If sEnt.Length = 0 Then
                    Ls_RetMsg = "サーバ上に推奨品データファイルがありませんでした。"
                    Gs_ErrMsg = "エラーNo.19:センタに指定ファイルがありませんでした。ファイル名：*SUISYOU.tmp.Z"
                    GoTo Proc_Err
                ElseIf sEnt.Length <> 1 Then
                    Ls_RetMsg = "推奨品データファイルが複数あります。"
                    Gs_ErrMsg = "エラーNo.19:センタに推奨品ファイルが複数存在します。ファイル数：" & sEnt.Length.ToString
                    GoTo Proc_Err
                Else
                    '１ファイルのみの時
                    For Each dir In sEnt
                        Pf_LogOutput(Gs_INI_ProcID, "推奨品データファイル受信完了 " & dir)
                    Next

                    '正常受信ののち、日付ファイルをコピー
                    If xFILE.CopyFile(Gs_INI_TargetDir & "SUISYOU.date", Gs_INI_DateDir & "SUISYOU.date") = -1 Then
                        Ls_RetMsg = "PCのファイルがコピーできませんでした(" & Gs_INI_TargetDir & "SUISYOU.date)"
                        Gs_ErrMsg = "エラーNo.24:PCのファイルがコピーできませんでした。ファイル名：" & Gs_INI_TargetDir & "SUISYOU.date"
                        GoTo Proc_Err
                    End If
                    Pf_LogOutput(Gs_INI_ProcID, "日付ファイルをコピー " & Gs_INI_TargetDir & "SUISYOU.date --> " & Gs_INI_DateDir & "SUISYOU.date")
                End If
            Else
                Pf_LogOutput(Gs_INI_ProcID, "日付ファイルが同じため、推奨品受信不要")
            End If

            '推奨品日付ファイルの削除
            If xFILE.DelFile(Gs_INI_TargetDir & "SUISYOU.date") = -1 Then
                Ls_RetMsg = "PCのファイルが削除できませんでした(" & Gs_INI_TargetDir & "SUISYOU.date)"
                Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & "SUISYOU.date"
                GoTo Proc_Err
            End If
            Pf_LogOutput(Gs_INI_ProcID, "日付ファイルを削除 " & Gs_INI_TargetDir & "SUISYOU.date")
        End If

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        Pf_RecvZKyoyu = True
        Exit Function

Proc_Err:
        If Err.Number <> 0 Then
            'エラー内容の取得
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ls_RetMsg <> "" Then
            'FTP固有のエラー内容を取得
            Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ls_RetMsg)
        End If

        ' Specific codes already set (No.19, No.24, No.25) survive, and only otherwise is No.21
        ' built from Ps_Msg or, failing that, Ls_RetMsg.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:在庫共有データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:在庫共有データ受信処理にてエラーが発生しました。エラー内容：" & Ls_RetMsg
            End If
        End If

        Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")
        Exit Function
    End Function


End Module
