' Wraps the Tar32 library's command-line entry point to create, extract and list gzip tar
' archives. Each method builds an option string, passes it to Tar with a 5000-character output
' buffer, and treats a zero return as success.
Option Strict Off
Option Explicit On
Friend Class clsArchive
	' **  Zip Functions  **

	' 圧縮ファイルの中から特定のファイルを取り出す。（解凍）
	Private Declare Function UnZip Lib "UNZIP32.DLL" (ByVal hWnd As Integer, ByVal szCmdLine As String, ByVal szOutPut As String, ByVal dwsize As Integer) As Integer
	Private Declare Function Tar Lib "Tar32" (ByVal hWnd As Integer, ByVal szCmdLine As String, ByVal szOutPut As String, ByVal dwsize As Integer) As Integer
	Public Function CompTar(ByVal asCmpFilePath As String, ByVal asArcDir As String, ByVal asArcFiles As String) As Boolean
		Dim cmdline As String
		Dim szOutp As String
		Dim intRet As Integer
		' Tar writes its text output into this preallocated buffer, whose length matches the size
		' argument.
		szOutp = New String(" ", 5000)
		
		CompTar = False
		cmdline = "-zcvf " & asCmpFilePath & " " & asArcDir & " " & asArcFiles
		
		intRet = Tar(0, cmdline, szOutp, 5000)
		
		If intRet = 0 Then
			CompTar = True
		End If
		
		System.Windows.Forms.Application.DoEvents()
		
	End Function
	Public Function DecompTar(ByVal asCmpFilePath As String, ByVal asDecompDir As String, Optional ByRef asFiles As String = "*.*") As Boolean
		Dim cmdline As String
		Dim szOutp As String
		Dim intRet As Integer
		szOutp = New String(" ", 5000)
		
		DecompTar = False
		' asFiles defaults to "*.*", so every entry is extracted into the directory given after
		' -o.
		cmdline = "-zxvf " & asCmpFilePath & " -o " & asDecompDir & " " & asFiles

		intRet = Tar(0, cmdline, szOutp, 5000)

		If intRet = 0 Then
			DecompTar = True
		End If
		System.Windows.Forms.Application.DoEvents()
		
	End Function
	Public Function ListTar(ByVal asCmpFilePath As String, ByRef rsFileList() As String) As Boolean
		Dim cmdline As String
		Dim szOutp As String
		Dim intRet As Integer
		Dim i As Short
		Dim vRowList, vColList, vTmp As Object
		Dim nCount As Short
		
		szOutp = New String(" ", 5000)
		
		ListTar = False
		
		cmdline = "-t " & asCmpFilePath
		
		intRet = Tar(0, cmdline, szOutp, 5000)
		
		If intRet = 0 Then
			' Rowリストの抽出
			vRowList = Split(szOutp, vbLf)
			nCount = 0
			i = 0
			For Each vColList In vRowList
				vTmp = Split(vColList, vbTab)
				
				' Skips the first output line and any line whose first character is Nul.
				If nCount > 0 And Not Asc(Mid(vTmp(0), 1, 1)) = 0 Then
					' The array grows by one per accepted line, so it stays unassigned when none
					' qualify even though ListTar returns True.
					ReDim Preserve rsFileList(i)
					rsFileList(i) = vTmp(0)
					i = 1 + i
				End If
				nCount = nCount + 1
			Next
			ListTar = True
		End If
		
	End Function
End Class
