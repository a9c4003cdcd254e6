' Gathers a heartbeat report about this PC and the installed VAN programs, writes it as one
' tab-separated line to a per-user text file, and passes that file to Gf_SendProc for upload to
' the remote info folder. Gf_SendVanInfo drives the flow and calls three helpers in a fixed order.
' Pf_GetVanVer checks that the VAN database and program files are in place. Its "ERR" result makes
' Pf_GetPresNm skip the name lookups, and Pf_GetHonbuVer reads the head-office version. The
' helpers report failure by putting "ERR" in their outputs rather than throwing, so the report is
' still built with "ERR" in any field that could not be read. Error text passes through the shared
' Ps_Msg field to Pf_LogOutput.
Imports System.IO
Imports System.Data.OleDb
Imports System.Management

Module mdl_vaninfo

    ''' <summary>
    ''' The first four are file names looked up under the VAN or head-office directory. Pc_FILE_HEAD
    ''' prefixes the report file name, and Pc_SVDIR is the remote folder, which is sent with a
    ''' leading slash added.
    ''' </summary>
    Private Const Pc_FILE_VAN_PG As String = "KusuriVanPG.mde"
    Private Const Pc_FILE_VAN_PGR As String = "KusuriVanPG.mdb"
    Private Const Pc_FILE_VAN_DB As String = "KusuriVanDB.mdb"
    Private Const Pc_FILE_HONBU_PG As String = "KusuriVanHonbuPG.mde"
    Private Const Pc_FILE_HEAD As String = "VAN_INFO_"
    Private Const Pc_SVDIR As String = "kyotsu/info/"

    ''' <summary>
    ''' Each error path overwrites this with the last "number:description" text just before logging
    ''' it.
    ''' </summary>
    Private Ps_Msg As String

    'ハートビート処理
    Public Function Gf_SendVanInfo() As Boolean
        ' Returns True only when the upload succeeds and the local copy is then deleted. Every
        ' other path falls through ErrorProc, logs "失敗" and returns False.
        Dim lsErrMsg As String

        Dim lsHonbuVer As String
        Dim lsOsNm As String
        Dim lsOsNmBit As String
        Dim lsVanSys As String
        Dim lsVanRes As String
        Dim lsVanVer As String
        Dim lsVanVerBit As String
        Dim lsShutruVer As String
        Dim lsShutruHonbuVer As String

        Dim lsFlNmR As String
        Dim lsFlNmRPath As String
        Dim lsFlInf As Object
        Dim lnFlsiz As Long
        Dim lsRmDir As String
        Dim lsDLFile As String
        Dim lsSysInfo As String
        Dim lnFileNo As Short = 0


        lsOsNm = ""
        lsOsNmBit = ""
        lsVanSys = ""
        lsVanRes = ""
        lsErrMsg = ""
        Gf_SendVanInfo = False
        Call Pf_LogOutput("VANINFO送信", "開始")

        ' For user ID "A01" the file is "VAN_INFO_A01.txt", and the wildcard "VAN_INFO_A01*.txt"
        ' is passed to Gf_SendProc together with it.
        lsFlNmR = Pc_FILE_HEAD & Gs_UserID & ".txt"
        lsDLFile = Pc_FILE_HEAD & Gs_UserID & "*.txt"

        lsFlNmRPath = Gs_SysPath & "\" & lsFlNmR
        ' Deleting first means the File.Exists check after the write only sees a file written by
        ' this run.
        Call xFILE.DelFile(lsFlNmRPath)

        'バージョン
        lsVanVer = Pf_GetVanVer()
        ' Processing continues after this log. Pf_GetPresNm receives the "ERR" value and leaves
        ' both names as "ERR".
        If lsVanVer = "ERR" Then
            Call Pf_LogOutput("VANINFO送信", "正常なVAN環境ではありません")
        End If

        'パソコン情報
        Try
            Dim moReturn As ManagementObjectCollection
            Dim mo As ManagementObject
            Dim moSearch As New ManagementClass("Win32_OperatingSystem")

            moReturn = moSearch.GetInstances()
            For Each mo In moReturn
                'Win32_OperatingSystem オペレーティングシステムの情報
                lsOsNm = mo("Caption") & ":" & mo("Version")
                Try
                    ' If reading OSArchitecture throws, the code records the 32-bit label instead.
                    lsOsNmBit = mo("OSArchitecture")
                Catch ex As Exception
                    lsOsNmBit = "32ビット"
                End Try
                mo.Dispose()
            Next
            moReturn.Dispose()
            moSearch.Dispose()
        Catch ex As Exception
            lsOsNm = "不明"
            lsOsNmBit = "不明"
        End Try

        'バージョン名称、レセコン名称
        Call Pf_GetPresNm(lsVanVer, lsVanSys, lsVanRes)
        ' CR and LF are removed so that a multi-line database value cannot split the single-line
        ' record.
        lsVanSys = Replace(Replace(lsVanSys, vbCr, ""), vbLf, "")
        lsVanRes = Replace(Replace(lsVanRes, vbCr, ""), vbLf, "")

        'ドライブバージョン
        lsShutruVer = Gs_INI_DLVer

        'VANモジュールのバージョン
        Try
            Dim oVersion As System.Diagnostics.FileVersionInfo
            ' This is the file version of the running assembly, written under the "sftpvannet.exe
            ' Ver:" label. It becomes "ERR" if the version cannot be read.
            oVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo( _
                System.Reflection.Assembly.GetExecutingAssembly().Location)
            lsVanVerBit = oVersion.FileVersion
        Catch
            lsVanVerBit = "ERR"
        End Try

        '本部バージョン
        Call Pf_GetHonbuVer(lsHonbuVer)
        lsShutruHonbuVer = Gs_INI_HONBUDLVer


        ' The record has nine fields, each followed by a tab, so the line ends with a tab. When
        ' Gs_INI_KakuteiFlg is "0" the seventh field is empty, which puts two tabs in a row after
        ' the executable version.
        lsSysInfo = ""
        lsSysInfo = lsSysInfo & lsOsNm & vbTab
        lsSysInfo = lsSysInfo & lsOsNmBit & vbTab
        lsSysInfo = lsSysInfo & lsVanSys & vbTab
        lsSysInfo = lsSysInfo & lsVanRes & vbTab
        lsSysInfo = lsSysInfo & lsShutruVer & vbTab
        lsSysInfo = lsSysInfo & "sftpvannet.exe Ver:" & lsVanVerBit & vbTab
        If Gs_INI_KakuteiFlg = "0" Then
            lsSysInfo = lsSysInfo & vbTab
        Else
            lsSysInfo = lsSysInfo & "KakuteiFlagON" & vbTab
        End If
        lsSysInfo = lsSysInfo & lsHonbuVer & vbTab
        lsSysInfo = lsSysInfo & lsShutruHonbuVer & vbTab


        'VanInfo書き込み
        Try
            lnFileNo = FreeFile()
            lsFlNmRPath = Gs_SysPath & "\" & lsFlNmR
            FileOpen(lnFileNo, lsFlNmRPath, OpenMode.Binary, OpenAccess.Write)
            FilePut(lnFileNo, lsSysInfo)
            FileClose(lnFileNo)
            lnFileNo = 0
        Catch ex As Exception
            ' A report cut short is closed and deleted, so the empty file below is sent instead.
            Try
                If lnFileNo <> 0 Then FileClose(lnFileNo)
            Catch
            End Try
            Call xFILE.DelFile(lsFlNmRPath)
        End Try

        ' If even the empty file cannot be created, control jumps to ErrorProc with lnFileNo
        ' possibly still set. The close near the end of the function handles that handle.
        If (Not File.Exists(lsFlNmRPath)) Then
            Try
                lnFileNo = FreeFile()
                lsFlNmRPath = Gs_SysPath & "\" & lsFlNmR
                FileOpen(lnFileNo, lsFlNmRPath, OpenMode.Binary, OpenAccess.Write)
                FilePut(lnFileNo, "")
                FileClose(lnFileNo)
                lnFileNo = 0
            Catch ex As Exception
                GoTo ErrorProc
            End Try
        End If
        Call Pf_LogOutput("VANINFO送信", "データ出力成功")

        lsRmDir = "/" & Pc_SVDIR
        ' The size is a byte count, and it is 0 for the empty fallback file.
        lnFlsiz = FileLen(lsFlNmRPath)

        ' ReDim makes a two-element array, but only index 1 is filled, as "path,name,size". For
        ' example: "<SysPath>\VAN_INFO_A01.txt,VAN_INFO_A01.txt,120".
        ReDim lsFlInf(1)
        lsFlInf(1) = lsFlNmRPath & "," & lsFlNmR & "," & lnFlsiz

        ' On a failed send the local file is kept and only the message is set here.
        If Gf_SendProc(lsRmDir, lsFlInf, lsDLFile, False) = False Then
            lsErrMsg = "共通送信処理が異常終了しました。"
        Else
            ' DelFile is treated as failing when it returns nonzero. In that case the function
            ' returns False even though the upload itself went through.
            If xFILE.DelFile(lsFlNmRPath) <> 0 Then
                lsErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & lsFlNmRPath
            Else
                Call Pf_LogOutput("VANINFO送信", "PCの送信済みファイルの削除完了　ファイル名：" & lsFlNmRPath)
                Call Pf_LogOutput("VANINFO送信", "成功")
                Gf_SendVanInfo = True
                GoTo NormalProc
            End If
        End If

ErrorProc:
        ' Err is logged only when its number is nonzero. lsErrMsg covers failures that raised no
        ' exception.
        If Err.Number Then
            Ps_Msg = CStr(Err.Number) & ":" & Err.Description
            Call Pf_LogOutput("VANINFO送信", Ps_Msg)
        End If

        'その他のエラーメッセージ
        If Not lsErrMsg = "" Then
            Call Pf_LogOutput("VANINFO送信", lsErrMsg)
        End If

        ' This closes a handle left open when the fallback write threw after FileOpen succeeded.
        If lnFileNo Then FileClose(lnFileNo)
        Call Pf_LogOutput("VANINFO送信", "失敗")

NormalProc:
    End Function


    'VANバージョン抽出
    Private Function Pf_GetVanVer() As String

        ' Returns "N" when three checks pass: the VAN database exists, it opens with the Jet
        ' provider, and Pc_FILE_VAN_PG is installed beside it. Any failed check returns "ERR". No
        ' data is read from the database.
        Dim lcnMdb As New OleDbConnection
        Dim lsVanDir As String
        Dim lsMDB As String
        Dim lsVer As String = ""

        ' An empty setting falls back to Gs_SysPath. Otherwise a trailing backslash is ensured, so
        ' "D:\Van" becomes "D:\Van\".
        If Gs_INI_VANDir = "" Then
            lsVanDir = Gs_SysPath & "\"
        Else
            If Right(Gs_INI_VANDir, 1) <> "\" Then
                lsVanDir = Gs_INI_VANDir & "\"
            Else
                lsVanDir = Gs_INI_VANDir
            End If
        End If

        lsMDB = lsVanDir & Pc_FILE_VAN_DB
        If (Not File.Exists(lsMDB)) Then
            GoTo ErrorProc
        End If

        Dim lsKadoFlg As String = "N"

        Try
            lcnMdb.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                             "Data Source=" & lsMDB & ";" & _
                             "Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
            lcnMdb.Open()
        Catch ex As Exception
            GoTo ErrorProc
        End Try


        ' The connection is opened only to prove the database can be opened, and it is closed
        ' straight away.
        lcnMdb.Close()
        lcnMdb = Nothing

        If (Not File.Exists(lsVanDir & Pc_FILE_VAN_PG)) Then   'INSTALLチェック
            GoTo ErrorProc
        End If

        lsVer = lsKadoFlg
        GoTo NormalProc

ErrorProc:
        If Err.Number Then
            Ps_Msg = CStr(Err.Number) & ":" & Err.Description
            Call Pf_LogOutput("Pf_GetVanVer", "<エラー発生>" & Ps_Msg)
        End If
        ' No connection is open on any path that reaches this point: either the open failed or the
        ' connection was already closed.
        lcnMdb = Nothing

        lsVer = "ERR"
NormalProc:
        Pf_GetVanVer = lsVer

    End Function


    'VANシステム名とレセコン名を抽出
    Private Function Pf_GetPresNm(ByVal asVanVer As String, ByRef asVanSys As String, ByRef asVanRes As String) As Boolean

        ' Reads two settings from TMパラメータ: 設定情報4 of the "起動" row becomes the system name and 設定情報1
        ' of the "レセコン" row becomes the rece name. Both outputs start as "ERR" and are assigned
        ' only after both queries finish, so any exception leaves both as "ERR". A missing row or
        ' a null value gives "ERR" for that field only.
        Dim lcnMdb As New OleDbConnection
        Dim lcmmdDB As New OleDbCommand
        Dim lcmmdRes As New OleDbCommand
        Dim lsResNm As String
        Dim lsSQL As String
        Dim lsPresCd As String
        Dim lcolDB As OleDbDataReader
        Dim lbVanDB As Boolean

        Pf_GetPresNm = False

        lbVanDB = False
        Dim lsMDB As String
        Dim lbDrLink As Boolean
        Dim lbReseLink As Boolean

        ' These flags record which reader is open, and lbVanDB records the connection, so that
        ' ErrorProc closes only what is actually open.
        lbDrLink = False
        lbReseLink = False
        asVanSys = "ERR"
        asVanRes = "ERR"

        If asVanVer = "ERR" Then
            GoTo ErrorProc
        End If

        If Gs_INI_VANDir = "" Then
            lsMDB = Gs_SysPath & "\" & Pc_FILE_VAN_DB
        Else
            If Right(Gs_INI_VANDir, 1) <> "\" Then
                lsMDB = Gs_INI_VANDir & "\" & Pc_FILE_VAN_DB
            Else
                lsMDB = Gs_INI_VANDir & Pc_FILE_VAN_DB
            End If
        End If

        If (Not File.Exists(lsMDB)) Then
            GoTo ErrorProc
        End If

        Try
            lcnMdb.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                             "Data Source=" & lsMDB & ";" & _
                             "Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
            lcnMdb.Open()
        Catch ex As Exception
            GoTo ErrorProc
        End Try

        lbVanDB = True

        'VANシステム名
        lsSQL = "SELECT 設定情報4 AS バージョン FROM TMパラメータ WHERE 設定区分=""起動"""
        Try
            lcmmdDB.Connection = lcnMdb
            lcmmdDB.CommandText = lsSQL
            lcolDB = lcmmdDB.ExecuteReader()
        Catch ex As Exception
            GoTo ErrorProc
        End Try

        lbDrLink = True

        ' If several rows match, only the first one is read.
        If Not lcolDB.HasRows Then
            lsPresCd = "ERR"
        Else
            lcolDB.Read()
            If IsDBNull(lcolDB.Item("バージョン")) Then
                lsPresCd = "ERR"
            Else
                lsPresCd = lcolDB.Item("バージョン").ToString
            End If
        End If
        lcolDB.Close()
        lcmmdDB.Dispose()
        lbDrLink = False

        'レセコン名
        lsSQL = "SELECT 設定情報1 AS レセコン FROM TMパラメータ WHERE 設定区分=""レセコン"""
        Try
            lcmmdRes.Connection = lcnMdb
            lcmmdRes.CommandText = lsSQL
            lcolDB = lcmmdRes.ExecuteReader()
        Catch ex As Exception
            GoTo ErrorProc
        End Try

        lbReseLink = True

        If Not lcolDB.HasRows Then
            lsResNm = "ERR"
        Else
            lcolDB.Read()
            If IsDBNull(lcolDB.Item("レセコン")) Then
                lsResNm = "ERR"
            Else
                lsResNm = lcolDB.Item("レセコン").ToString
            End If
        End If
        lcolDB.Close()
        lcmmdRes.Dispose()
        lbReseLink = False

        lcnMdb.Close()
        lcnMdb = Nothing
        lbVanDB = False

        ' Returns True only on this full pass. The caller uses just the ByRef values.
        asVanSys = lsPresCd
        asVanRes = lsResNm

        Pf_GetPresNm = True
        GoTo NormalProc

ErrorProc:
        If Err.Number Then
            Ps_Msg = CStr(Err.Number) & ":" & Err.Description
            Call Pf_LogOutput("Pf_GetPresNm", "<エラー発生>" & Ps_Msg)
        End If

        If lbDrLink = True Then
            lcolDB.Close()
            lcmmdDB.Dispose()
        End If
        If lbReseLink = True Then
            lcolDB.Close()
            lcmmdRes.Dispose()
        End If
        If lbVanDB = True Then
            lcnMdb.Close()
            lcnMdb = Nothing
            lbVanDB = False
        End If

        Pf_GetPresNm = False

NormalProc:

    End Function

    'サーバーなどの本部バージョン抽出
    Private Function Pf_GetHonbuVer(ByRef asHonbuVer As String) As Boolean

        ' Opens the head-office program file without a password and takes Max(VER) from TVER. On
        ' an empty table, Max still returns one row holding null, so both the null case and the
        ' no-rows case map to "ERR".
        Dim lcnMdb As New OleDbConnection
        Dim lcmmd As New OleDbCommand
        Dim lsMDB As String
        Dim lsSQL As String
        Dim lsVer As String
        Dim lcolDB As OleDbDataReader
        Dim lbVanDB As Boolean
        Dim lbLink As Boolean

        Pf_GetHonbuVer = False

        lbVanDB = False
        lbLink = False
        ' Set first so that an early jump to ErrorProc still leaves "ERR". The result stays False
        ' on every error, because ErrorProc never sets it.
        asHonbuVer = "ERR"

        If Gs_INI_HONBUDir = "" Then
            lsMDB = Gs_SysPath & "\" & Pc_FILE_HONBU_PG
        Else
            If Right(Gs_INI_HONBUDir, 1) <> "\" Then
                lsMDB = Gs_INI_HONBUDir & "\" & Pc_FILE_HONBU_PG
            Else
                lsMDB = Gs_INI_HONBUDir & Pc_FILE_HONBU_PG
            End If
        End If

        If (Not File.Exists(lsMDB)) Then   'INSTALLチェック
            GoTo ErrorProc
        End If

        Try
            'Access97以降
            lcnMdb.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                             "Data Source=" & lsMDB & ";"
            lcnMdb.Open()
        Catch ex As Exception
            GoTo ErrorProc
        End Try

        lbVanDB = True

        lsSQL = "SELECT Max(VER) AS バージョン FROM TVER"
        Try
            lcmmd.Connection = lcnMdb
            lcmmd.CommandText = lsSQL
            lcolDB = lcmmd.ExecuteReader()
        Catch ex As Exception
            GoTo ErrorProc
        End Try

        lbLink = True

        If Not lcolDB.HasRows Then
            lsVer = "ERR"
        Else
            lcolDB.Read()
            If IsDBNull(lcolDB.Item("バージョン")) Then
                lsVer = "ERR"
            Else
                lsVer = lcolDB.Item("バージョン").ToString
            End If
        End If

        lcolDB.Close()
        lcmmd.Dispose()
        lbLink = False

        lcnMdb.Close()
        lcnMdb = Nothing
        lbVanDB = False
        asHonbuVer = lsVer
        Pf_GetHonbuVer = True

        ' Exit Function skips ErrorProc, whose cleanup is needed only after a failure.
        Exit Function

ErrorProc:
        If Err.Number Then
            Ps_Msg = CStr(Err.Number) & ":" & Err.Description
            Call Pf_LogOutput("Pf_GetHonbuVer", "<エラー発生>" & Ps_Msg)
        End If

        ' The same flag scheme as in Pf_GetPresNm, so only an open reader and connection are
        ' closed.
        If lbLink = True Then
            lcolDB.Close()
            lcmmd.Dispose()
        End If

        If lbVanDB = True Then
            lcnMdb.Close()
            lcnMdb = Nothing
            lbVanDB = False
        End If

    End Function

End Module
