' Runs one file-transfer session over SFTP, driven by an INI file and by the command-line
' arguments. Main writes an NG flag file first, finds the sftp work folder beside the program
' folder, and loads the settings with Gf_ReadIni into the module-level Gs_INI_* globals. It then
' checks that the password DLL is present and calls Gf_SFTPNetconnect. The flag file is then
' rewritten as OK or as NG with Gs_ErrMsg. Every step writes progress through Pf_LogOutput.
' Gf_ProcIDBalanse sorts the process ID into kind 1 or kind 2, and that kind decides which
' folders, files and record-length settings Gf_ReadIni requires.
Imports VB = Microsoft.VisualBasic
Imports System.IO

Module mdl_common

    ''' <summary>
    ''' Attr = 0 is followed by User1 = 2, so index 1 has no name; the numbering is kept as it
    ''' stands.
    ''' </summary>
    Public Enum enmFile
        Attr = 0
        User1 = 2
        User2 = 3
        Size = 4
        Month = 5
        Day = 6
        Time = 7
        FileName = 8
    End Enum

    ''' <summary>
    ''' Shared helper instances used by every procedure in the module; Main and Gf_ReadIni rely on
    ''' xFILE and xSFTP being ready before any settings are read.
    ''' </summary>
    Public xNET As New clsNetwork
    Public xFILE As New clsFile
    Public xARC As New clsArchive
    Public xOBJ As New clsObject
    Public xSFTP As New clsSftp

    ''' <summary>
    ''' Bare file names, combined at run time with the program folder, its parent, or the DIR_*
    ''' folders below.
    ''' </summary>
    Public Const FILE_INI As String = "zaiko.ini"          '設定ファイル名
    Public Const FILE_OTCINI As String = "otc.ini"          'OTC用設定ファイル
    Public Const FILE_LOG As String = "sftpvannet.log"                    'エラーログファイル名
    Public Const FILE_FLG_EXP As String = "CONNECT.TXT"   '接続フラグファイル
    Public Const FILE_LIST As String = "FileSize.txt"     'ファイル一覧
    Public Const FILE_SFTP As String = "PSFTP.exe"        'SFTP実行実体
    Public Const FILE_RET As String = "PSFTPRET.txt"      'SFTP実行結果
    Public Const FILE_NEWVER As String = "NewVersion.tar"          '配信ファイル(納品書)
    Public Const FILE_NEWDATE As String = "NewVersion.date"        '配信ファイル(納品書)
    Public Const FILE_DLL As String = "SDNVANCom.dll"              'DLLファイル
    Public Const FILE_EXE As String = "sftpvannet.exe"             '通信処理

    Public Const FILE_MOTHR As String = "999999001MOTHR.tmp.Z"        'マザー配信データ
    Public Const FILE_MOTHRDATE As String = "999999001MOTHR.date"     'マザー配信データ
    Public Const FILE_SUISYOUDATE As String = "SUISYOU.date"          '推奨用バージョンチェック

    ''' <summary>
    ''' Folder fragments carry a backslash on both sides so that they can be placed between a base
    ''' path and a file name, as in parent &amp; DIR_LOG &amp; FILE_LOG.
    ''' </summary>
    Public Const DIR_LOG As String = "\log\"              'ログファイル格納フォルダ
    Public Const DIR_INI As String = "\ini\"              '設定ファイル格納フォルダ
    Public Const DIR_SFTP As String = "\sftp\"            'ワーク用フォルダ
    Public Const DIR_SYS As String = "\tanavan\"          'プログラム配置用フォルダ

    Public Const EXT_TMP As String = ".tmp"
    Public Const EXT_DAT As String = ".dat"
    Public Const EXT_SV As String = "-SV"            'サーバフォルダ名
    Public Const EXT_TAR As String = ".tar"
    Public Const EXT_DATE As String = ".date"

    Public Const SVDIR_HOME As String = "/"              '初期
    Public Const DIRCMD_OK As String = "Listing directory"    'ディレクトリ取得成功

    Public Const LNK_PWD As String = "<LNK_PASSWORD>"
    ''' <summary>
    ''' Status written as the first field of the flag file; Gf_FlgCheck compares the first two
    ''' characters of that file with Gc_OK.
    ''' </summary>
    Public Const Gc_OK As String = "OK"
    Public Const Gc_NG As String = "NG"

    ''' <summary>
    ''' The Gs_INI_* values are filled in once by Gf_ReadIni, and some of them are normalised there,
    ''' for example by adding a trailing backslash.
    ''' </summary>
    Public Gs_INI_Test As Boolean 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_Group As String   'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_ProcID As String  'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_KouCD As String   'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TenCD As String   'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_OroshiCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TargetDir As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TargetFile As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TargetCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TarCCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_TarOCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）

    Public Gs_INI_DLVer As String   'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_HonbuCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_SendSv As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_RecvSv As String 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_SubCD As String 'iniデータ取得後の値のチェック（初期値に戻さない）

    Public Gs_INI_SendRecLen As Integer 'iniデータ取得後の値のチェック（初期値に戻さない）
    Public Gs_INI_KakuteiFlg As String

    Public Gs_INI_DateDir As String
    Public Gs_INI_PortNo As String
    Public Gs_INI_Session As String
    ''' <summary>
    ''' Holds milliseconds: the TIMEOUT setting in hours multiplied by 3,600,000.
    ''' </summary>
    Public Gi_INI_TimeOut As Integer

    Public Gs_INI_HONBUDLVer As String 'INIファイルのDLVer

    ''' <summary>
    ''' 統合?psftp.exeのメインパス
    ''' </summary>
    ''' <remarks></remarks>
    Public Gs_INI_VANDir As String
    Public Gs_INI_HONBUDir As String

    ''' <summary>
    ''' "9" selects the LAN-only local path and "1" the interactive SFTP path; Gf_ReadIni sets it.
    ''' </summary>
    Public Gs_Connect As String
    Public Gs_ComArg As String
    ''' <summary>
    ''' Built by Gf_ReadIni, either from the retailer and store codes or from the first part of
    ''' TARGET_CD.
    ''' </summary>
    Public Gs_UserID As String
    Public Gs_Password As String
    Public Gs_ConnUrl As String
    ''' <summary>
    ''' Program folder with no trailing backslash; the code appends "\" itself each time it uses
    ''' this value.
    ''' </summary>
    Public Gs_SysPath As String
    Public Gs_FlgPath As String
    ''' <summary>
    ''' Stays empty until a failure sets it; Main writes it into the NG flag file at the end.
    ''' </summary>
    Public Gs_ErrMsg As String


    ''' <summary>
    ''' True only for the process IDs listed in Gf_ReadIni; it switches the code validation from
    ''' retailer/store codes to TARGET_CD.
    ''' </summary>
    Public Gb_OrosiFlg As Boolean

    Public Sub Main()

        ' The arguments are trimmed and upper-cased here, so every later comparison is
        ' case-insensitive, including the "OTC" test and INI: parsing.
        Gs_ComArg = Trim(UCase(Command()))
        '-----------------------------------------------------------------------
        '   共通処理設定
        '-----------------------------------------------------------------------
        Gs_SysPath = My.Application.Info.DirectoryPath
        ' Strip a trailing backslash so that the program folder has one form everywhere.
        If VB.Right(Gs_SysPath, 1) = "\" Then Gs_SysPath = VB.Left(Gs_SysPath, Len(Gs_SysPath) - 1)
        Gs_FlgPath = Gs_SysPath & "\" & FILE_FLG_EXP
        ' Writes NG before any work starts, so a run that dies unexpectedly still leaves an NG
        ' flag carrying the exception message.
        Gf_FlgOutput(Gs_FlgPath, Gc_NG, "例外エラーが発生しました。")
        Gs_ErrMsg = ""
        '-----------------------------------------------------------------------
        '   処理開始
        '-----------------------------------------------------------------------
        Pf_LogOutput("通信処理", "開始")
        Dim lsWork As String
        ' The work folder sits under the parent of the program folder, for example C:\app\tanavan\
        ' gives C:\app\sftp\.
        lsWork = xFILE.GetParentDir(Gs_SysPath & "\", 0) & DIR_SFTP   'ワークフォルダは親フォルダ下に配置

        If Directory.Exists(lsWork) = False Then
            '-----------------------------------------------------------------------
            '   ワークフォルダは存在しない場合
            '-----------------------------------------------------------------------
            Pf_LogOutput("通信処理", "作業フォルダ[" & lsWork & "]が見つかりません。")
            Gs_ErrMsg = "エラーNo.01:通信処理作業フォルダがありませんでした。フォルダ名：" & lsWork
        Else
            ' The work folder is set before the settings are read, and only when the folder
            ' exists.
            xSFTP.SetWorkDir(lsWork)
            ' On failure Gf_ReadIni has already logged the detail and set Gs_ErrMsg, so this
            ' branch only falls through to the NG ending.
            If Gf_ReadIni() = False Then
            Else
                Pf_LogOutput("通信処理", "処理ID[" & Gs_INI_ProcID & "]")
                '-----------------------------------------------------------------------
                '   各通信シェルコマンドの実行
                '-----------------------------------------------------------------------
                '   パスワード用のdllがコピーされていない場合は終了
                '-----------------------------------------------------------------------
                If File.Exists(Gs_SysPath & "\" & FILE_DLL) = False Then
                    ' The password DLL must sit in the program folder, because Gf_CreatePwd
                    ' creates its component.
                    Pf_LogOutput("通信処理", "パスワード発行用ファイルが見つかりません。")
                    Gs_ErrMsg = "エラーNo.34:パスワード発行用ファイルが見つかりません。ファイル名：" & Gs_SysPath & "\" & FILE_DLL
                ElseIf Gf_SFTPNetconnect() = False Then
                Else
                    Pf_LogOutput("通信処理", "正常終了")
                    ' The success path writes OK and leaves at once, skipping the NG ending below.
                    Gf_FlgOutput(Gs_FlgPath, Gc_OK, "")
                    Exit Sub
                End If
            End If
        End If
        '-----------------------------------------------------------------------
        '   終了処理
        '-----------------------------------------------------------------------
        Pf_LogOutput("通信処理", "異常終了")
        ' Every failure branch ends here, so the flag file always ends with either OK or NG plus a
        ' message.
        Gf_FlgOutput(Gs_FlgPath, Gc_NG, Gs_ErrMsg)

    End Sub

    ''' <summary>
    ''' Returns True only when every check required by the process ID passes. Any failed check, and
    ''' any runtime error, jumps to ERR_OWARI, where lsWork names the offending item for the log.
    ''' </summary>
    Public Function Gf_ReadIni() As Boolean
        On Error GoTo ERR_OWARI
        ' Starts as False, so every early exit reports failure.
        Gf_ReadIni = False

        Dim IniFilePath As String
        Dim ls_INIFile As String
        Dim ls_connect As String
        Dim lsWork As String
        Dim liProcID As Short

        '処理IDによって参照する設定ファイルが異なる場合
        'OTC連携処理との兼ね合いで要対応
        If Gs_ComArg = "OTC" Then
            ' The exact argument "OTC" selects otc.ini; any other argument is parsed for an INI:
            ' token by Gf_IniFileGet.
            ls_INIFile = FILE_OTCINI
        Else
            'OTC連携以外の場合
            ls_INIFile = Gf_IniFileGet()
        End If
        IniFilePath = Gf_IniPathGet(ls_INIFile)

        '（任意）商品DLバージョン
        Gs_INI_DLVer = xFILE.ReadIni(IniFilePath, "CONNECT", "DLVER")

        'サーバ接続URL ※ファイル詳細ダウンロード時に使用
        Gs_ConnUrl = xFILE.ReadIni(IniFilePath, "CONNECT", "SFTPURL")

        'LAN内通信を行う場合は「LAN」を入力
        '省略の場合、或いは「LAN」以外の場合、LAN限定居通信は行わない
        ls_connect = xFILE.ReadIni(IniFilePath, "CONNECT", "LAN_CONNECT")

        '（任意）SFTPポート設定
        Gs_INI_PortNo = xFILE.ReadIni(IniFilePath, "CONNECT", "PORTNO")

        '（任意）SFTP認証タイプ
        Gs_INI_Session = xFILE.ReadIni(IniFilePath, "CONNECT", "SESSION")

        '（任意）タイムアウト
        lsWork = xFILE.ReadIni(IniFilePath, "CONNECT", "TIMEOUT", "10")
        ' The default "10" gives 10 × 60 × 60 × 1000 = 36,000,000 ms. A value that is not numeric
        ' makes Double.Parse raise an error, which jumps to ERR_OWARI.
        Gi_INI_TimeOut = Val(Double.Parse(lsWork) * 60 * 60 * 1000)

        '商品DLバージョン　本部連携時に参照
        Gs_INI_HONBUDLVer = xFILE.ReadIni(IniFilePath, "CONNECT", "DLVER_HONBU")

        '各取引先コード(6桁)
        Gs_INI_KouCD = xFILE.ReadIni(IniFilePath, "SDNCD", "KOUCD")

        '（小売の場合のINI設定)
        Gs_INI_TenCD = xFILE.ReadIni(IniFilePath, "SDNCD", "TENCD")
        '（卸の場合のINI設定)
        Gs_INI_OroshiCD = xFILE.ReadIni(IniFilePath, "SDNCD", "OROCD")

        ' An empty HONBUCD falls back to the retailer code KOUCD.
        Gs_INI_HonbuCD = xFILE.ReadIni(IniFilePath, "SDNCD", "HONBUCD")
        If Gs_INI_HonbuCD = "" Then
            Gs_INI_HonbuCD = Gs_INI_KouCD
        End If

        ' An empty SUBCD becomes "0".
        Gs_INI_SubCD = xFILE.ReadIni(IniFilePath, "SDNCD", "SUBCD")
        If Gs_INI_SubCD = "" Then
            Gs_INI_SubCD = "0"
        End If

        'テストモード　"1"が入力されている場合テストモードとする
        '中身を見てテストもーどを変化させるのはココだけ
        Gs_INI_Test = IIf(xFILE.ReadIni(IniFilePath, "FTP", "TEST_MODE") = "1", True, False)   '"1"か"0"

        'グループ
        Gs_INI_Group = xFILE.ReadIni(IniFilePath, "FTP", "GROUP")

        '商品DL
        Gs_INI_ProcID = xFILE.ReadIni(IniFilePath, "FTP", "PROC_ID")

        '返品
        Gs_INI_TargetDir = xFILE.ReadIni(IniFilePath, "FTP", "TARGET_DIR")
        'OTC送信へ移行中
        Gs_INI_TargetFile = xFILE.ReadIni(IniFilePath, "FTP", "TARGET_FILE")
        'OTC送信へ移行中
        Gs_INI_TargetCD = xFILE.ReadIni(IniFilePath, "FTP", "TARGET_CD")    '改行区切り

        '■　DIRセット　■
        'フォルダ設定項目（小売では共通のため卸配下で対応可
        '（卸の場合のINI設定) 通常のピッキングデータ送信
        Gs_INI_SendSv = xFILE.ReadIni(IniFilePath, "DIRSET", "SND_SV")

        '（卸の場合のINI設定)　自動発注連携処理のデータをVANに移動するときの元フォルダ（SV）
        Gs_INI_RecvSv = xFILE.ReadIni(IniFilePath, "DIRSET", "RCV_SV")

        '（卸の場合のINI設定)　自動発注連携処理のデータをVANに移動するときの元日付フォルダ(可変)
        Gs_INI_DateDir = xFILE.ReadIni(IniFilePath, "DIRSET", "RCV_DATE_DIR")

        '（卸の場合のINI設定)　条件に応じて発生する各種リクエストのデータをVANに移動するときの元フォルダ（DB）
        Gs_INI_VANDir = xFILE.ReadIni(IniFilePath, "DIRSET", "VAN_DB")

        '（卸の場合のINI設定)　条件に応じて発生する各種リクエストのデータをVANに移動するときの元フォルダ（DB）
        Gs_INI_HONBUDir = xFILE.ReadIni(IniFilePath, "DIRSET", "HB_MRG_DB")

        ' A non-empty GROUP is only logged and ends in failure, and so is an empty PROC_ID;
        ' neither reaches the checks below.
        If Gs_INI_Group <> "" Then
            lsWork = "グループ[" & Gs_INI_Group & "]"
        ElseIf Gs_INI_ProcID = "" Then
            lsWork = "通信処理ID[" & Gs_INI_ProcID & "]"
        Else
            ' Kind -1 means the process ID is not in Gf_ProcIDBalanse's table, and reading fails.
            liProcID = Gf_ProcIDBalanse(Gs_INI_ProcID)
            If liProcID = -1 Then
                '   処理IDチェック
                lsWork = "処理ID[" & Gs_INI_ProcID & "]"
            Else
                '   オロシフラグ設定
                Select Case Gs_INI_ProcID
                    ' These IDs and the two sending IDs below set the flag to True; every other ID
                    ' resets it to False.
                    Case "発注受信", "H発注受信", "H検品受信", "H支払受信", "H返品受信", "受領受信", "商品受信", "支払受信"
                        Gb_OrosiFlg = True
                    Case "納品送信", "H欠品送信"
                        Gb_OrosiFlg = True
                    Case Else
                        Gb_OrosiFlg = False
                End Select

                ' Kind 1 needs TARGET_DIR to be set and to exist. A missing trailing backslash is
                ' added first, so "D:\in" becomes "D:\in\".
                Select Case liProcID
                    Case 1
                        '   対象フォルダチェック
                        If Gs_INI_TargetDir = "" Then
                            lsWork = "対象フォルダ[" & Gs_INI_TargetDir & "]"
                            GoTo ERR_OWARI
                        Else
                            Gs_INI_TargetDir = Gs_INI_TargetDir & IIf(VB.Right(Gs_INI_TargetDir, 1) = "\", "", "\")
                        End If

                        If Directory.Exists(Gs_INI_TargetDir) = False Then
                            lsWork = "対象フォルダ[" & Gs_INI_TargetDir & "]がありません。"
                            GoTo ERR_OWARI
                        End If
                End Select
                ' Kind 2 needs only TARGET_FILE to be non-empty; its existence is not checked.
                Select Case liProcID
                    Case 2
                        '   対象フォルダチェック
                        If Gs_INI_TargetFile = "" Then
                            lsWork = "対象フォルダ[" & Gs_INI_TargetFile & "]"
                            GoTo ERR_OWARI
                        End If
                    Case Else
                End Select

                '対象取引先
                Gs_INI_TarCCD = ""
                Gs_INI_TarOCD = ""
                ' Without the flag, KOUCD must be six numeric characters and TENCD three. The user
                ' ID is the first five characters of KOUCD plus TENCD, so "123456" and "789" give
                ' "12345789".
                If Not Gb_OrosiFlg Then
                    '   小売CDチェック
                    If Not Len(Gs_INI_KouCD) = 6 Or Not IsNumeric(Gs_INI_KouCD) Then
                        lsWork = "小売CD[" & Gs_INI_KouCD & "]"
                        GoTo ERR_OWARI
                    End If

                    '   店CDチェック
                    If Not Len(Gs_INI_TenCD) = 3 Or Not IsNumeric(Gs_INI_TenCD) Then
                        lsWork = "店CD[" & Gs_INI_TenCD & "]"
                        GoTo ERR_OWARI
                    End If

                    '   ユーザーID生成
                    Gs_UserID = Mid(Gs_INI_KouCD, 1, 5) & Gs_INI_TenCD
                Else
                    '   対象CDチェック
                    Dim aCD = Split(Gs_INI_TargetCD, ",")
                    ' TARGET_CD must split into exactly two comma-separated parts: "111111,222"
                    ' gives TarCCD "111111" and TarOCD "222". Any other count leaves both empty
                    ' and fails below.
                    If UBound(aCD) = 1 Then
                        Gs_INI_TarCCD = aCD(0)
                        Gs_INI_TarOCD = aCD(1)
                    End If

                    If Gs_INI_TarCCD = "" Or Gs_INI_TarOCD = "" Then
                        lsWork = "対象CD[" & Gs_INI_TargetCD & "]"
                        GoTo ERR_OWARI
                    End If

                    '   ユーザーID生成
                    Gs_UserID = Gs_INI_TarCCD
                End If

                ' Only the head-office IDs combined with LAN_CONNECT = "LAN" take the local mode;
                ' every other case uses interactive mode.
                If (Gs_INI_ProcID = "本部連携" Or Gs_INI_ProcID = "本部連携受信") _
                        And ls_connect = "LAN" Then
                    Gs_Connect = "9" 'ローカル
                Else
                    Gs_Connect = "1" '対話形式
                End If

                ' In local send mode SND_SV is given a trailing backslash and must exist.
                If Gs_INI_ProcID = "本部連携" And Gs_Connect = "9" Then
                    '   送信先サーバフォルダチェック
                    If Gs_INI_SendSv = "" Then
                        lsWork = "送信先サーバフォルダが設定されていません。"
                        GoTo ERR_OWARI
                    Else
                        Gs_INI_SendSv = Gs_INI_SendSv & IIf(VB.Right(Gs_INI_SendSv, 1) = "\", "", "\")
                    End If

                    If Directory.Exists(Gs_INI_SendSv) = False Then
                        lsWork = "送信先サーバフォルダ[" & Gs_INI_SendSv & "]がありません。"
                        GoTo ERR_OWARI
                    End If

                End If

                ' In local receive mode RCV_SV gets the same treatment as SND_SV above.
                If Gs_INI_ProcID = "本部連携受信" And Gs_Connect = "9" Then
                    '   受信元サーバフォルダチェック
                    If Gs_INI_RecvSv = "" Then
                        lsWork = "受信元サーバフォルダが設定されていません。"
                        GoTo ERR_OWARI
                    Else
                        Gs_INI_RecvSv = Gs_INI_RecvSv & IIf(VB.Right(Gs_INI_RecvSv, 1) = "\", "", "\")
                    End If

                    If Directory.Exists(Gs_INI_RecvSv) = False Then
                        lsWork = "受信元サーバフォルダ[" & Gs_INI_RecvSv & "]がありません。"
                        GoTo ERR_OWARI
                    End If

                End If

                ' These two IDs require RCV_DATE_DIR to be set and to exist, with a trailing
                ' backslash added.
                If Gs_INI_ProcID = "バージョンアップ" Or Gs_INI_ProcID = "本部連携受信" Then
                    '   （商品_DLバージョンアップ）日付ファイルフォルダチェック
                    If Gs_INI_DateDir = "" Then
                        lsWork = "日付ファイルフォルダが設定されていません。"
                        GoTo ERR_OWARI
                    Else
                        Gs_INI_DateDir = Gs_INI_DateDir & IIf(VB.Right(Gs_INI_DateDir, 1) = "\", "", "\")
                    End If

                    If Directory.Exists(Gs_INI_DateDir) = False Then
                        lsWork = "日付ファイルフォルダ[" & Gs_INI_DateDir & "]がありません。"
                        GoTo ERR_OWARI
                    End If

                ElseIf Gs_INI_ProcID = "マザー受信" Or Gs_INI_ProcID = "在庫共有受信" Then
                    ' These two IDs fall back to the program folder when no date folder is set.
                    If Gs_INI_DateDir = "" Then
                        Gs_INI_DateDir = Gs_SysPath & "\"
                    End If
                End If

                '
                If liProcID = 2 Then
                    '   データ最大サイズの取得（分割する為
                    Select Case Gs_INI_ProcID
                        ' The FIXSIZE key is chosen by process ID; other kind-2 IDs get an empty
                        ' value and therefore a length of 0.
                        Case "卸発注", "OTC発注", "OTC送信"
                            lsWork = xFILE.ReadIni(IniFilePath, "FIXSIZE", "HATYU")
                        Case "分譲送信", "小分発注"
                            lsWork = xFILE.ReadIni(IniFilePath, "FIXSIZE", "IDO")
                        Case "納品送信"
                            lsWork = xFILE.ReadIni(IniFilePath, "FIXSIZE", "NOHN")
                        Case "H欠品送信"
                            lsWork = xFILE.ReadIni(IniFilePath, "FIXSIZE", "KEPPIN")   'ヒントダメダメ
                        Case Else
                            lsWork = ""
                    End Select
                    ' An empty setting becomes 0. A value that is not numeric fails the implicit
                    ' conversion to Integer, which jumps to ERR_OWARI.
                    If lsWork = "" Then
                        Gs_INI_SendRecLen = 0
                    Else
                        Gs_INI_SendRecLen = lsWork
                    End If
                Else
                    '   Getした納品受信データを行番号に従い分割する為
                    Gs_INI_SendRecLen = 0
                End If
                ' An empty KAKUTEIFLG defaults to "0".
                lsWork = xFILE.ReadIni(IniFilePath, "FTP", "KAKUTEIFLG")
                If lsWork = "" Then
                    Gs_INI_KakuteiFlg = "0"
                Else
                    Gs_INI_KakuteiFlg = lsWork
                End If
                '
                Gf_ReadIni = True
                Exit Function
            End If
        End If

ERR_OWARI:

        ' A runtime error replaces the item description with the error number and its text.
        If Err.Number <> 0 Then
            lsWork = "異常終了<" & Err.Number & ">" & Err.Description
        End If
        Pf_LogOutput("INIファイル読込", lsWork)
        ' The user-facing message is the same for every cause; the detail appears only in the log.
        Gs_ErrMsg = "エラーNo.02:INIファイルの設定に誤りがあります。通信処理が起動できませんでした。"
        Gf_ReadIni = False

    End Function

    ''' <summary>
    ''' Maps a process ID to kind 1 or kind 2; Gf_ReadIni uses the kind to choose which folder and
    ''' file settings it requires. The match is exact and case-sensitive on the full string.
    ''' </summary>
    Private Function Gf_ProcIDBalanse(ByRef asProcID As String) As Short

        Select Case asProcID

            Case "卸納品"
                Gf_ProcIDBalanse = 1
                '
            Case "在庫共有受信"
                Gf_ProcIDBalanse = 1
                '
            Case "マザー受信"
                Gf_ProcIDBalanse = 1
                '
            Case "相互連携受信"
                Gf_ProcIDBalanse = 1
                '
            Case "受注伝票受信購買"
                Gf_ProcIDBalanse = 1
                '
            Case "バーター伝票受信"
                Gf_ProcIDBalanse = 1
                '
            Case "卸納品購買"
                Gf_ProcIDBalanse = 1
                '
            Case "OTC受信"
                Gf_ProcIDBalanse = 1
                '
            Case "発注受信"
                Gf_ProcIDBalanse = 1
                '
            Case "H発注受信"
                Gf_ProcIDBalanse = 1
                '
            Case "H検品受信"
                Gf_ProcIDBalanse = 1
                '
            Case "H支払受信"
                Gf_ProcIDBalanse = 1
                '
            Case "H返品受信"
                Gf_ProcIDBalanse = 1
                '
            Case "受領受信"
                Gf_ProcIDBalanse = 1
                '
            Case "商品受信"
                Gf_ProcIDBalanse = 1
                '
            Case "支払受信"
                Gf_ProcIDBalanse = 1
                '
            Case "退院"
                Gf_ProcIDBalanse = 1
                '
            Case "バージョンアップ"
                Gf_ProcIDBalanse = 1
                '
            Case "バックアップ受信"
                Gf_ProcIDBalanse = 1
                '
            Case "本部連携受信"
                Gf_ProcIDBalanse = 1
                '
            Case "配信ファイル受信"
                Gf_ProcIDBalanse = 1
                '
            Case "大倉受信"
                Gf_ProcIDBalanse = 1
                '
            Case "コープ受信"
                Gf_ProcIDBalanse = 1
                '
            Case "卸発注"
                Gf_ProcIDBalanse = 2
                '
            Case "分譲送信"
                Gf_ProcIDBalanse = 2
                '
            Case "小分発注"
                Gf_ProcIDBalanse = 2
                '
            Case "在庫共有送信"
                Gf_ProcIDBalanse = 2
                '
            Case "相互連携送信"
                Gf_ProcIDBalanse = 2
                '
            Case "本部連携"
                Gf_ProcIDBalanse = 2
                '
            Case "OTC送信"
                Gf_ProcIDBalanse = 2
                '
            Case "納品送信"
                Gf_ProcIDBalanse = 2
                '
            Case "H欠品送信"
                Gf_ProcIDBalanse = 2
                '
            Case "入院"
                Gf_ProcIDBalanse = 2
                '
            Case "バックアップ"
                Gf_ProcIDBalanse = 2
                '
            Case "配信ファイル送信"
                Gf_ProcIDBalanse = 2
                '
            Case "バージョンアップ送信"
                Gf_ProcIDBalanse = 2
                '
            Case "大倉送信"
                Gf_ProcIDBalanse = 2
                '
            Case "コープ送信"
                Gf_ProcIDBalanse = 2
                '
            Case Else
                ' Any unlisted ID returns -1, which Gf_ReadIni treats as an invalid setting.
                Gf_ProcIDBalanse = -1
                '
        End Select

    End Function

    ''' <summary>
    ''' Gets a password for a user ID and sub code from the SDNVANCom component; Main checks for
    ''' that DLL first.
    ''' </summary>
    Public Function Gf_CreatePwd(ByRef asUsrID As String, ByRef asSubCD As String) As String

        Dim xVAN As New SDNVANCom.SDNVANCom
        Gf_CreatePwd = xVAN.PWDGet(asUsrID, asSubCD)

    End Function

    ''' <summary>
    ''' Reads a flag file written by Gf_FlgOutput and returns True only when it exists and its text
    ''' starts with Gc_OK.
    ''' </summary>
    Public Function Gf_FlgCheck(ByRef asFilePath As String) As Boolean

        Gf_FlgCheck = False

        Dim lsWork As String
        ' Dir returns an empty string when no file matches, so a missing flag file gives False
        ' without opening anything.
        lsWork = Dir(asFilePath, FileAttribute.Archive)
        If lsWork = "" Then Exit Function

        Dim liFile As Short
        liFile = FreeFile()
        FileOpen(liFile, asFilePath, OpenMode.Binary, OpenAccess.Read, OpenShare.Default)

        Dim lsText As String
        Input(liFile, lsText)
        FileClose(liFile)

        ' Only the first two characters are compared, so "OK,..." passes and "NG,..." does not.
        If Mid(lsText, 1, 2) = Gc_OK Then
            Gf_FlgCheck = True
        End If

    End Function

    ''' <summary>
    ''' Replaces the flag file with one line of the form "status,message" followed by CRLF, then
    ''' waits until the file can be seen again.
    ''' </summary>
    Public Sub Gf_FlgOutput(ByRef asFilePath As String, ByRef asText As String, ByRef asErrMsg As String)

        ' Errors are ignored during delete and write, so a locked or failing file does not stop
        ' Main from finishing.
        On Error Resume Next

        ' The delete is repeated, yielding to the message loop each time, until the old file is
        ' gone, so the new file is written fresh.
        Do While File.Exists(asFilePath)
            Kill(asFilePath)
            Application.DoEvents()
        Loop


        Dim liFile As Short
        liFile = FreeFile()
        FileOpen(liFile, asFilePath, OpenMode.Binary, OpenAccess.Write, OpenShare.Default)
        ' FilePut in Binary mode writes the text with no length prefix, so the file holds, for
        ' example, "NG,message" followed by CRLF.
        FilePut(liFile, asText & "," & asErrMsg & vbCrLf)
        FileClose(liFile)
        liFile = 0

        On Error GoTo 0
        ' From here on an error jumps to TRYEND, which closes the file number if it is still open.
        On Error GoTo TRYEND

        Dim liCnt As Integer
        Dim lsWork As String

        ' Each pass calls ProcWait(1) and then checks for the file. The miss is logged only once
        ' liCnt exceeds 20, which is on the 22nd pass, and the wait then ends.
        liCnt = 0
        Do
            xFILE.ProcWait(1)
            lsWork = Dir(asFilePath, FileAttribute.Normal)
            If liCnt > 20 And lsWork = "" Then
                Pf_LogOutput("FLG出力", "フラグファイルが存在しない")
                GoTo TRYEND
            End If
            If lsWork <> "" Then Exit Do
            liCnt = liCnt + 1
        Loop

        On Error GoTo 0
        Exit Sub

TRYEND:
        If liFile <> 0 Then
            FileClose(liFile)
            liFile = 0
        End If

    End Sub

    ''' <summary>
    ''' Appends one time-stamped line to sftpvannet.log in the log folder beside the program folder;
    ''' any error is swallowed so logging never stops the run.
    ''' </summary>
    Public Sub Pf_LogOutput(ByRef asModule As String, ByRef asMsg As String)

        On Error GoTo ERREND

        Dim lsWork As String

        ' When the log folder does not exist, nothing is written and no folder is created.
        lsWork = xFILE.GetParentDir(Gs_SysPath & "\") & DIR_LOG
        If Directory.Exists(lsWork) = False Then Exit Sub

        Dim liFile As Short
        Dim lsLogFile As String

        liFile = FreeFile()
        lsLogFile = lsWork & FILE_LOG
        FileOpen(liFile, lsLogFile, OpenMode.Append, OpenAccess.Default, OpenShare.Default)
        ' Line format: "yy/MM/dd HH:mm:ss: [module]message", for example "24/01/05 09:30:00:
        ' [通信処理]開始".
        PrintLine(liFile, Format(Now(), "yy/MM/dd HH:mm:ss") & ": [" & asModule & "]" & asMsg)
        FileClose(liFile)

        Exit Sub

' Empty handler: a failure to log is dropped silently.
ERREND:

    End Sub

    ''' <summary>
    ''' Returns the INI path, preferring the ini folder beside the program folder and otherwise the
    ''' bare file name.
    ''' </summary>
    Public Function Gf_IniPathGet(ByRef asIniFile As String) As String

        On Error GoTo ERR_OWARI

        Gf_IniPathGet = ""
        Dim lsWork As String

        lsWork = xFILE.GetParentDir(Gs_SysPath & "\") & DIR_INI & asIniFile
        ' When the file is not in the ini folder, the bare name is returned unchanged for ReadIni
        ' to resolve.
        If Not File.Exists(lsWork) Then
            lsWork = asIniFile
        End If

        Gf_IniPathGet = lsWork

        Exit Function

ERR_OWARI:
    End Function

    ''' <summary>
    ''' Finds an INI:name token in the upper-cased arguments and returns it, or zaiko.ini when there
    ''' is none.
    ''' </summary>
    Public Function Gf_IniFileGet() As String

        On Error GoTo ERR_OWARI

        Gf_IniFileGet = ""
        Dim sDATA() As String
        Dim lsWork As String
        Dim lsRetIniName As String

        ' Double spaces are collapsed before the split. Tokens left empty, and tokens without
        ' exactly one colon, are skipped because their split does not have exactly two parts.
        lsWork = Replace(Trim(Gs_ComArg), "  ", " ")
        For Each Str As String In Split(lsWork, " ")
            sDATA = Split(Str, ":")
            ' A later INI: token overrides an earlier one. Because the arguments are upper-cased,
            ' "ini:otc2.ini" gives "OTC2.INI".
            If UBound(sDATA) = 1 Then
                If UCase(sDATA(0)) = "INI" Then lsRetIniName = sDATA(1)
            End If
        Next

        ' With no usable INI: token the default settings file is used.
        If lsRetIniName = "" Then
            lsRetIniName = FILE_INI
        End If

        Gf_IniFileGet = lsRetIniName

        Exit Function

ERR_OWARI:
    End Function

End Module
