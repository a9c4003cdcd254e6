' Fetches each kind of data file from the server through Pf_RecvProc, one function per data kind,
' each returning True on success and False after logging. Every function gets the remote folder
' from Pf_ChangeDirectory, builds a wildcard filter from INI settings such as Gs_INI_KouCD,
' Gs_INI_TenCD or Gs_INI_TarOCD, and passes that filter to Pf_RecvProc with three Boolean flags.
' All of them share the module-level Ps_Msg and Gs_ErrMsg: Ps_Msg is cleared at each start, while
' a message already in Gs_ErrMsg is never overwritten. The mother-data receiver works in two
' stages. It first fetches a date file and compares it with a locally kept copy, then downloads
' the compressed data only when the server's date is newer or cannot be compared.
Option Strict Off
Option Explicit On

Imports System.IO
Imports SDNVANCom.FTP

Partial Module mdl_sftp

    ''' <summary>
    ''' マザーデータの受信処理
    ''' </summary>
    Private Function Pf_RecvMother() As Boolean
        ' The result stays False on every exit through the error label; only the success path at
        ' the end sets it to True.
        Pf_RecvMother = False

        ' Failures the code detects itself jump to the same label with GoTo while Err.Number is
        ' still 0. The handler therefore checks Err.Number and Ps_Ret separately to tell runtime
        ' errors from detected failures.
        On Error GoTo Pf_RecvMother_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        ' Ps_Msg is module-level and shared by all the receivers, so it is reset here; otherwise
        ' text left by an earlier call could be reported as this call's error.
        Ps_Ret = "" : Ps_Msg = ""

        ' An empty string from Pf_ChangeDirectory counts as failure, and no transfer is attempted
        ' without a remote folder.
        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvMother_Err
        End If

        ' The date file is requested first, with a wildcard before the .date suffix, and the same
        ' pattern is passed as both filter arguments.
        PS_RecvFilter = xFILE.GetFileName("999999001MOTHR.date") & "*.date"
        '日付ファイル受信
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, False, False, False) = False Then
            ' Only the Boolean from Pf_RecvProc is checked here; whether the expected file
            ' actually arrived is tested separately below.
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvMother_Err
        End If

        '日付ファイルが存在する？
        If Not File.Exists(Gs_INI_TargetDir & "999999001MOTHR.date") Then
            ' Reached when Pf_RecvProc reported success but 999999001MOTHR.date is not in
            ' Gs_INI_TargetDir, so nothing is read from a missing file.
            Ps_Ret = "サーバ上に日付情報が存在しないため、マザーデータを受信できません。"
            ' The specific No.19 message survives because the handler writes the generic No.21
            ' text only while Gs_ErrMsg is still empty.
            Gs_ErrMsg = "エラーNo.19:センタに指定ファイルがありませんでした。ファイル名：999999001MOTHR.date"
            GoTo Pf_RecvMother_Err
        Else
            Call Pf_LogOutput(Gs_INI_ProcID, "日付ファイル受信完了 " & Gs_INI_TargetDir & "999999001MOTHR.date")
        End If

        Dim Ps_ServerDate As String, Ps_PCDate As String
        Dim Pb_RecvMOTHR As Boolean
        ' The download defaults to off and is switched on by any of the three cases below: no
        ' local copy, an unreadable server date, or a newer server date.
        Pb_RecvMOTHR = False
        ' Gs_INI_DateDir holds the date file copied there by the last successful download; if it
        ' is absent, the data is always fetched.
        If File.Exists(Gs_INI_DateDir & "999999001MOTHR.date") Then

            ' Only the first line of each file is used, and a failed read leaves an empty string
            ' in place of the date.
            If Not xOBJ.Read1Line(Gs_INI_TargetDir & "999999001MOTHR.date", Ps_ServerDate) Then Ps_ServerDate = ""
            If Not xOBJ.Read1Line(Gs_INI_DateDir & "999999001MOTHR.date", Ps_PCDate) Then Ps_PCDate = ""

            ' A server line that IsDate rejects forces the download instead of skipping it.
            If Not IsDate(Ps_ServerDate) Then
                Pb_RecvMOTHR = True
            Else
                ' Both values are Strings, so this compares text character by character, not
                ' dates. It orders them correctly only when both lines share one fixed-width
                ' layout. An empty local value sorts before any server value, so a failed local
                ' read also triggers the download, and equal strings skip it.
                If Ps_PCDate < Ps_ServerDate Then
                    Pb_RecvMOTHR = True
                End If
            End If

        Else
            Pb_RecvMOTHR = True
        End If

        '更新あり
        If Pb_RecvMOTHR Then
            ' Apart from this wildcard the name is fixed, and the check below looks only for
            ' exactly 999999001MOTHR.tmp.Z.
            PS_RecvFilter = "999999001MOTHR*.tmp.Z"
            '最新データを取得
            If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, _
                            False, False, False) = False Then
                Ps_Ret = "共通受信処理が異常終了しました。"
                GoTo Pf_RecvMother_Err
            End If

            'ファイルが存在するかチェック
            If Not File.Exists(Gs_INI_TargetDir & "999999001MOTHR.tmp.Z") Then
                ' Reached when the data file is not in the target folder after the transfer, even
                ' though Pf_RecvProc returned True.
                Ps_Ret = "サーバ上に最新マザーデータファイルがありませんでした。"
                Gs_ErrMsg = "エラーNo.19:センタに指定ファイルがありませんでした。ファイル名：999999001MOTHR.tmp.Z"
                GoTo Pf_RecvMother_Err
            Else
                Call Pf_LogOutput(Gs_INI_ProcID, "最新マザーデータファイル受信完了 " & Gs_INI_TargetDir & "999999001MOTHR.tmp.Z")
            End If

            ' The local date copy is replaced only after the data file is confirmed present. A
            ' failed download therefore leaves the old date in place, and the next run compares
            ' against it and tries again. CopyFile signals failure by returning -1.
            If xFILE.CopyFile(Gs_INI_TargetDir & "999999001MOTHR.date", Gs_INI_DateDir & "999999001MOTHR.date") = -1 Then
                Ps_Ret = "PCのファイルがコピーできませんでした(" & Gs_INI_TargetDir & "999999001MOTHR.date)"
                Gs_ErrMsg = "エラーNo.24:PCのファイルがコピーできませんでした。ファイル名：" & Gs_INI_TargetDir & "999999001MOTHR.date"
                GoTo Pf_RecvMother_Err
            Else
                Call Pf_LogOutput(Gs_INI_ProcID, "日付ファイルをコピー " _
                                            & Gs_INI_TargetDir & "999999001MOTHR.date" _
                                            & " --> " & Gs_INI_DateDir & "999999001MOTHR.date")
            End If

        Else

            Call Pf_LogOutput(Gs_INI_ProcID, "日付ファイルが同じため、最新マザーデータ受信不要")

        End If

        ' The received date file is deleted on both paths, downloaded or not, so a successful run
        ' does not leave it in the target folder. DelFile signals failure with -1.
        If xFILE.DelFile(Gs_INI_TargetDir & "999999001MOTHR.date") = -1 Then
            Ps_Ret = "PCのファイルが削除できませんでした(" & Gs_INI_TargetDir & "999999001MOTHR.date)"
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & Gs_INI_TargetDir & "999999001MOTHR.date"
            GoTo Pf_RecvMother_Err
        Else
            Call Pf_LogOutput(Gs_INI_ProcID, "日付ファイルを削除 " & Gs_INI_TargetDir & "999999001MOTHR.date")
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvMother = True
        Exit Function

Pf_RecvMother_Err:
        ' Only a runtime error sets Ps_Msg here, with its number and description.
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        ' A detected failure is logged from Ps_Ret; when a runtime error occurs before Ps_Ret is
        ' set, only the line above is written.
        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        ' When Gs_ErrMsg is still empty, the No.21 text is built from Ps_Msg if it was set,
        ' otherwise from Ps_Ret. A message already present is kept, whether it was set just before
        ' the GoTo or before this function was called.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:マザーデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:マザーデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' 相互連携受信処理
    ''' </summary>
    Private Function Pf_RecvSRenkei() As Boolean

        ' This function follows the same result, error-label and message rules as Pf_RecvMother,
        ' but makes a single Pf_RecvProc call with no date comparison.
        Pf_RecvSRenkei = False

        On Error GoTo Pf_RecvSRenkei_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        ' Ps_Msg is cleared for the same reason as in Pf_RecvMother: it is shared module state.
        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvSRenkei_Err
        End If

        '受信フィルター指定
        '相互連携受信フィルターが指定されていなかったら、特定相互連携受信
        If InStr(Gs_INI_TargetFile, "*") = 0 Then
            ' When the configured name has no asterisk, the filter joins xFILE.GetFileName and
            ' xFILE.GetExt of the setting with an asterisk between them. A setting that already
            ' contains an asterisk is passed through unchanged.
            PS_RecvFilter = xFILE.GetFileName(Gs_INI_TargetFile) & "*" _
                            & xFILE.GetExt(Gs_INI_TargetFile)
        Else
            'ファイル名が不定の場合での対応（ファイル名末尾に日時を付与するため）
            PS_RecvFilter = Gs_INI_TargetFile
        End If

        '相互連携受信
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, False, False) = False Then
            ' The call above uses flags True, False, False, the same combination as Pf_RecvTaiin
            ' and different from the all-False mother receive.
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvSRenkei_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvSRenkei = True
        Exit Function


Pf_RecvSRenkei_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                ' Only the data name in the No.21 text differs from the other handlers; the
                ' precedence of Ps_Msg over Ps_Ret is the same.
                Gs_ErrMsg = "エラーNo.21:相互連携データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:相互連携データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' OTCデータ受信処理
    ''' </summary>
    Private Function Pf_RecvOTC() As Boolean

        Pf_RecvOTC = False

        On Error GoTo Pf_RecvOTC_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvOTC_Err
        End If

        ' The name must start with 1 followed directly by Gs_INI_KouCD, then contain .HATYU. and
        ' end in .dat, with any text allowed in the two wildcard positions.
        PS_RecvFilter = "1" & Gs_INI_KouCD & "*.HATYU.*.dat"
        'OTCデータ受信（フォルダ移動）
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, True, True) = False Then
            ' The call above passes True for all three flags, as do Pf_RecvDenKoubai,
            ' Pf_RecvBarter and Pf_RecvNohKoubai.
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvOTC_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvOTC = True
        Exit Function


Pf_RecvOTC_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:OTCデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:OTCデータ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' 各種発注データ受信処理
    ''' </summary>
    Private Function Pf_RecvHachu() As Boolean

        Pf_RecvHachu = False

        On Error GoTo Pf_RecvHachu_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvHachu_Err
        End If

        ' The process ID selects a five-letter prefix, and every pattern has the form
        ' PREFIX.22*.<Gs_INI_TarOCD>.*.dat. The IDs 発注受信 and H発注受信 share the JUCHU pattern, and
        ' 支払受信 and H支払受信 share SIHAR.
        Select Case Gs_INI_ProcID
            Case "発注受信", "H発注受信"
                PS_RecvFilter = "JUCHU.22*." & Gs_INI_TarOCD & ".*.dat"
            Case "H検品受信"
                PS_RecvFilter = "KENPN.22*." & Gs_INI_TarOCD & ".*.dat"
            Case "支払受信", "H支払受信"
                PS_RecvFilter = "SIHAR.22*." & Gs_INI_TarOCD & ".*.dat"
            Case "H返品受信"
                PS_RecvFilter = "HENPN.22*." & Gs_INI_TarOCD & ".*.dat"
            Case "商品受信"
                PS_RecvFilter = "SYOHN.22*." & Gs_INI_TarOCD & ".*.dat"
            Case "受領受信"
                PS_RecvFilter = "JURYO.22*." & Gs_INI_TarOCD & ".*.dat"
        End Select

        ' The flags are True, True, False: the third one differs from the OTC and purchase-data
        ' receivers.
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, _
                        True, True, False) = False Then
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvHachu_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvHachu = True
        Exit Function


Pf_RecvHachu_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                ' The message text names order data, whichever of the process IDs above was
                ' running.
                Gs_ErrMsg = "エラーNo.21:発注データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:発注データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")


    End Function

    ''' <summary>
    ''' 受注伝票購買データ受信処理
    ''' </summary>
    Private Function Pf_RecvDenKoubai() As Boolean

        Pf_RecvDenKoubai = False

        On Error GoTo Pf_RecvDenkoubai_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvDenkoubai_Err
        End If

        ' The middle segment must equal Gs_INI_KouCD followed directly by Gs_INI_TenCD, and the
        ' last segment is fixed at 999998.
        PS_RecvFilter = "22*." & Gs_INI_KouCD & Gs_INI_TenCD & ".999998.dat"

        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, True, True) = False Then
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvDenkoubai_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvDenKoubai = True
        Exit Function

' VB labels are case-insensitive, so this label is the target of the On Error statement above
' despite the different capitalisation.
Pf_RecvDenkoubai_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:受注伝票購買データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:受注伝票購買データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' バーター伝票データ受信処理
    ''' </summary>
    Private Function Pf_RecvBarter() As Boolean

        Pf_RecvBarter = False

        On Error GoTo Pf_RecvBarter_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvBarter_Err
        End If

        ' This uses the same fixed 999998 segment as Pf_RecvDenKoubai, but the middle segment is a
        ' wildcard, so files for any Gs_INI_KouCD and Gs_INI_TenCD match.
        PS_RecvFilter = "22*.*.999998.dat"

        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, True, True) = False Then
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvBarter_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvBarter = True
        Exit Function

Pf_RecvBarter_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:バーター伝票データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:バーター伝票データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' 卸納品購買データ受信処理
    ''' </summary>
    Private Function Pf_RecvNohKoubai() As Boolean

        Pf_RecvNohKoubai = False

        On Error GoTo Pf_RecvNohKoubai_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvNohKoubai_Err
        End If

        ' The last segment is a wildcard, so this pattern also matches the .999998.dat files that
        ' Pf_RecvDenKoubai requests for the same Gs_INI_KouCD and Gs_INI_TenCD.
        PS_RecvFilter = "22*." & Gs_INI_KouCD & Gs_INI_TenCD & ".*.dat"

        ' All three flags are True, matching the other purchase receivers.
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, True, True) = False Then
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvNohKoubai_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvNohKoubai = True
        Exit Function

Pf_RecvNohKoubai_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:卸納品購買データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:卸納品購買データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

    ''' <summary>
    ''' 退院データ受信処理
    ''' </summary>
    Private Function Pf_RecvTaiin() As Boolean

        Pf_RecvTaiin = False

        On Error GoTo Pf_RecvTaiin_Err

        Dim PS_RecvFilter As String, PS_RemotePath As String
        Dim Ps_Ret As String

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "開始")

        Ps_Ret = "" : Ps_Msg = ""

        PS_RemotePath = Pf_ChangeDirectory()
        If PS_RemotePath = "" Then
            Ps_Ret = "FTP送受信対象フォルダが設定できませんでした"
            GoTo Pf_RecvTaiin_Err
        End If

        ' Gs_INI_KouCD and Gs_INI_TenCD form the start of the name, and only names ending in
        ' .snd.tar match.
        PS_RecvFilter = Gs_INI_KouCD & Gs_INI_TenCD & "*.snd.tar"
        ' The flags are True, False, False, as in Pf_RecvSRenkei.
        If Pf_RecvProc(PS_RemotePath, PS_RecvFilter, PS_RecvFilter, True, False, False) = False Then
            Ps_Ret = "共通受信処理が異常終了しました。"
            GoTo Pf_RecvTaiin_Err
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "正常終了")
        On Error GoTo 0
        '終了
        Pf_RecvTaiin = True
        Exit Function

Pf_RecvTaiin_Err:
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Msg)
        End If

        If Ps_Ret <> "" Then
            Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, Ps_Ret)
        End If

        ' As in every receiver here, the generic No.21 text is written only if no earlier message
        ' is present, and the function then logs the abnormal end and returns False.
        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:退院データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:退院データ受信処理にてエラーが発生しました。エラー内容：" & Ps_Ret
            End If
        End If

        Call Pf_LogOutput("受信処理:" & Gs_INI_ProcID, "異常終了")

    End Function

End Module
