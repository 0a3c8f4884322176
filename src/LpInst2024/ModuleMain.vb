' Runs an updater for an installed application, driven by the LpInst.xml file next to the
' installer. Main reads the Bootstrap settings and finds the install folder from an app-type XML,
' then from legacy ini files. It decides whether to run unattended or to ask for a folder, and
' then calls ProcUpdate. ProcUpdate passes each BootstrapFiles entry to ProcInstall and then runs
' the AFTER entries from the Function section. It reports through the shared DialogWait form. When
' a networked server copy is older than the client, Main can repeat the whole update against the
' server folder by swapping gsTargetPath for the duration.
Imports System.IO
Imports EldeBex.LpInst2024
Imports Microsoft.Win32

Namespace LpInst2024
Module ModuleMain

#Region "定数＆変数＆オブジェクト"

	'------------------------------------------------------------------
	' アプリケーション関連
	Friend gsAppTitle As String				' アプリケーションタイトル
	''' <summary>
	''' Folder holding the installer payload and LpInst.xml. It comes from command-line argument 0,
	''' or from the executable's folder when there are no arguments, and switches to its TEST
	''' subfolder when the _Test marker exists.
	''' </summary>
	Friend gsAppPath As String				' アプリケーションパス
	''' <summary>
	''' Install folder being updated, with a trailing separator added through AddYenMark. During the
	''' server pass in Main it temporarily holds the server folder, and it is restored afterwards.
	''' </summary>
	Friend gsTargetPath As String			' arg0:実行ファイルパス
	''' <summary>
	''' Two-letter product id chosen from glInstModel in Main. It prefixes the app-type XML name
	''' and, joined with gnYear, forms the section names read from that XML and from UpdateDate.ini.
	''' </summary>
	Friend gsAppId As String				' アプリケーションID

	' コマンドラインパラメータ用
	Friend gnYear As Integer
	''' <summary>
	''' Model code from Bootstrap/InstModel. It selects gsAppId, the legacy ini and section in
	''' GetInstDirIniFile, and whether ProcUpdate stamps the version into LpSet.mdb.
	''' </summary>
	Friend glInstModel As Integer			' インストールするモデルコード

	' 今日の日付
	Friend gsToday As String
	Friend gsCommonAppDataPath As String	' "C:\Documents and Settings\All Users\Application Data\"

	' インストールを自動判定して行った化のフラグ
	Friend gbExecAuto As Boolean
	' アップデート待機中画面のフェイスオブジェクト
	Friend DialogWait As FormWait

	''' <summary>
	''' Set by Main to LpInst.xml under gsAppPath; the Bootstrap, BootstrapFiles and Function
	''' settings are all read from this file.
	''' </summary>
	Friend gsXmlPath As String			' Arg1:Iniファイルパス

	''' <summary>
	''' True only while Main is running the second update pass against the server folder.
	''' </summary>
	Friend gbUpdateServer As Boolean

#End Region

#Region "クラスオブジェクト"
	Friend gclsHandleDao As New LpHandleDao.ClassHandleDao
#End Region

#Region "バートストチェック処理"

	'------------------------------------------------------------------
	Friend Sub Main()
		' Work folder under the user's temp path. An app-type XML found here takes priority over
		' the common application data copy.
		Dim sTempPath As String

		Dim sUpdateDay As String
		Dim sAppTypeXmlPath As String
		Dim sInstPath As String

		Dim asArray() As String

		' Any failing statement in Main is skipped and execution continues with the next one. The
		' error is cleared at the end, so nothing is reported to the caller.
		On Error Resume Next

		' ------------------------------------------------------------------
		' ステータス情報初期設定
		If Len(Command()) > 0 Then
			' With arguments, only element 0 of the parsed command line is used, as the payload
			' folder.
			asArray = GetCommandArray(Command())
			gsAppPath = asArray(0)
			asArray = Nothing
		Else
			gsAppPath = My.Application.Info.DirectoryPath
		End If
		gsAppPath = AddYenMark(gsAppPath)
		' When a file at gsAppPath & "_Test" exists, everything below reads its XML and payload
		' from the TEST subfolder instead.
		If File.Exists(gsAppPath & "_Test") Then
			gsAppPath = gsAppPath & "TEST\"
		End If
		gsXmlPath = gsAppPath & "LpInst.xml"
		' ------------------------------------------------------------------
		gnYear = GetXmlSettingInteger(gsXmlPath, "Bootstrap", "ExeYear")
		glInstModel = GetXmlSettingInteger(gsXmlPath, "Bootstrap", "InstModel")
		gsAppTitle = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispDlgCaption")
		' Ranges not listed, such as 200–299 and 400 and above, fall to "GA". For example, model
		' 150 gives "KL" and model 250 gives "GA".
		Select Case glInstModel
			Case 0 To 99
				gsAppId = "ML"
			Case 100 To 199
				gsAppId = "KL"
			Case 300 To 399
				gsAppId = "CL"
			Case Else
				gsAppId = "GA"
		End Select

		gsCommonAppDataPath = AddYenMark(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)) & "LandPlan\"
		sTempPath = AddYenMark(Path.GetTempPath) & "LandPlan\"
		sUpdateDay = ""
		sAppTypeXmlPath = ""
		gsTargetPath = ""

		' Looks for Lp<id>2000.xml in the temp work folder first, then in common application data.
		' For example, id "CL" with year 2024 reads section "CL2024" from LpCL2000.xml.
		If File.Exists(sTempPath & "Lp" & gsAppId & "2000.xml") Then
			sAppTypeXmlPath = sTempPath & "Lp" & gsAppId & "2000.xml"
		Else
			If File.Exists(gsCommonAppDataPath & "Lp" & gsAppId & "2000.xml") Then
				sAppTypeXmlPath = gsCommonAppDataPath & "Lp" & gsAppId & "2000.xml"
			End If
		End If

		If sAppTypeXmlPath <> "" Then
			sInstPath = GetXmlSettingStr(sAppTypeXmlPath, gsAppId & gnYear, "InstPath")
			' A stored InstPath is used only if that folder still exists; otherwise the legacy ini
			' lookup below gets a chance.
			If Directory.Exists(sInstPath) Then
				gsTargetPath = AddYenMark(sInstPath)
			End If
			sUpdateDay = GetXmlSettingStr(sAppTypeXmlPath, gsAppId & gnYear, "UpdateDay")
		End If
		' GetInstDirIniFile returns Nothing when it finds no folder. A VB string comparison treats
		' Nothing as equal to "", so the later tests still see this as empty.
		If gsTargetPath = "" Then
			gsTargetPath = GetInstDirIniFile()
		End If

		' UpdateDay falls back to Update\UpdateDate.ini in the install folder when the XML gave
		' none, and GA products read it from there in every case.
		If sUpdateDay = "" Or gsAppId = "GA" Then
			If File.Exists(gsTargetPath & "Update\UpdateDate.ini") Then
				Dim clsIniFile As New ClassHandleIniFile
				clsIniFile.FileName = gsTargetPath & "Update\UpdateDate.ini"
				clsIniFile.Section = gsAppId & gnYear
				sUpdateDay = clsIniFile.GetString("UpdateDay")
				clsIniFile = Nothing
			End If
		End If

		' ------------------------------------------------------------------
		' 今日の日付
		gsToday = FormatDate(Now, "yyyyMMddHHmm")
		' Unattended mode needs all four conditions: a known install folder, an update day, the
		' main executable already present there, and an update day equal to today by calendar day.
		gbExecAuto = False

		If gsTargetPath <> "" Then
			If sUpdateDay <> "" Then
				Dim sExeName As String
				sExeName = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeName")
				If File.Exists(gsTargetPath & sExeName) Then
					If DateDiff(DateInterval.Day, Now, CDate(sUpdateDay)) = 0 Then
						gbExecAuto = True
					End If
				End If
			End If
		End If


		''''''''''''''''''''''
		' ------------------------------------------------------------------
		DialogWait = New FormWait
		' In interactive mode the user must confirm the folder in FormTargetPath. The wait form is
		' shown modelessly while the update runs. It is hidden and then reopened modally so the
		' result stays on screen until OK, which ProcUpdate enables. ShowDialog cannot be called
		' on a form that is already visible.
		If gbExecAuto = False Then
			' ターゲットフォルダーを選択する
			Using frmTargetPath As New FormTargetPath
				If frmTargetPath.ShowDialog = DialogResult.OK Then
					DialogWait.Show()
					ProcUpdate(False)
					DialogWait.Hide()
					DialogWait.ShowDialog()
				End If
			End Using
		Else
			' In unattended mode the form is only shown during the work and then closed, so no
			' confirmation is needed.
			DialogWait.Show()
			ProcUpdate(True)
		End If
		DialogWait.Close()
		DialogWait.Dispose()
		''''''''''''''''''''''

		' ------------------------------------------------------------------
		' サーバーアップデート処理
		If GetXmlSettingInteger(gsXmlPath, "Bootstrap", "ChkServer") = 0 Then
			' サーバーチェックを行わない場合は処理なし
		Else
			Dim sNetPath As String
			' CheckNetwork returns a server folder only for a networked install; an empty string
			' means no server update is attempted.
			sNetPath = CheckNetwork(gsTargetPath)
			If sNetPath = "" Then
				' サーバーが見つからない
			Else
				If sNetPath.StartsWith(gsTargetPath) Then
					' サーバーとクライアントが同一
				Else
					' The server path may point at its File subfolder. For example,
					' "\\srv\Land\File\" loses its last five characters and becomes "\\srv\Land\",
					' the folder holding the executable.
					If sNetPath.EndsWith("File\") = True Then
						sNetPath = sNetPath.Substring(0, sNetPath.Length - 5)
					End If
					Dim sServerEXE As String
					sServerEXE = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeName")
					If File.Exists(sNetPath & sServerEXE) Then
						Dim sServerEXEVersion As String
						Dim sClientEXEVersion As String

						sClientEXEVersion = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeVersion")
						sServerEXEVersion = GetFileVersion(sNetPath & sServerEXE)

						' Both versions are prefixed with gnYear before conversion. A negative
						' difference means the server's executable is older than the ExeVersion
						' this installer carries.
						If GetVersionNumeric(gnYear & "." & sServerEXEVersion) - GetVersionNumeric(gnYear & "." & sClientEXEVersion) < 0 Then
							Dim sServerUpdateStatus As String

							sServerUpdateStatus = GetXmlSettingStr(gsTargetPath & "LandSetting.xml", "Other", "ServerUpdateStatus")
							' gsToday is stamped to the minute, so a stored answer is reused only
							' within the minute it was given; a later run asks again.
							If sServerUpdateStatus = "" OrElse Not sServerUpdateStatus.StartsWith(gsToday) Then
								If MsgBox("サーバーに新しいプログラムがインストールされていません。" & vbCrLf & "アップデートを行いますか？" & vbCrLf & vbCrLf & _
										  "サーバーのバージョン： " & sServerEXE & "  Ver." & sServerEXEVersion, vbYesNo, gsAppTitle) = vbYes Then
									sServerUpdateStatus = gsToday & "Y"
								Else
									sServerUpdateStatus = gsToday & "N"
								End If
								' The answer is saved as gsToday plus Y or N in the client's
								' LandSetting.xml.
								PutXmlSetting(gsTargetPath & "LandSetting.xml", "Other", "ServerUpdateStatus", sServerUpdateStatus)
							End If
							If sServerUpdateStatus = gsToday & "Y" Then
								' gsTargetPath and gbUpdateServer are switched so that ProcUpdate
								' and ProcInstall write into the server folder; both are restored
								' after the pass.
								Dim sClientAppPath As String
								sClientAppPath = gsTargetPath
								gsTargetPath = sNetPath
								gbUpdateServer = True
								' A fresh FormWait is needed because the previous one was closed
								' and disposed above.
								DialogWait = New FormWait
								If gbExecAuto = False Then
									' ターゲットフォルダーを選択する
									Using frmTargetPath As New FormTargetPath
										If frmTargetPath.ShowDialog = DialogResult.OK Then
											DialogWait.Show()
											ProcUpdate(False)
											DialogWait.Hide()
											DialogWait.ShowDialog()
										End If
									End Using
								Else
									DialogWait.Show()
									ProcUpdate(True)
								End If
								DialogWait.Close()
								DialogWait.Dispose()
								gsTargetPath = sClientAppPath
								gbUpdateServer = False
							End If
						End If
					End If
				End If
			End If
		End If

		' ------------------------------------------------------------------
		If Err.Number <> 0 Then Err.Clear()
		' ------------------------------------------------------------------

	End Sub
	'------------------------------------------------------------------
	Private Function GetInstDirIniFile() As String
		' Errors are ignored throughout this function; a failed read simply leaves the path empty.
		On Error Resume Next
		Dim clsIniFile As ClassHandleIniFile
		Dim sKey As String = ""
		Dim sValue As String = ""
		Dim sInstPath As String = ""
		' Only models 10–99 and 320–399 consult LandPlan.Ini, which is read as key/value pairs
		' with Input.
		Select Case glInstModel
			Case 10 To 99, 320 To 399
				If File.Exists(gsCommonAppDataPath & "LandPlan.Ini") Then
					Dim FileNum As Integer
					FileNum = FreeFile()
					FileOpen(FileNum, gsCommonAppDataPath & "LandPlan.Ini", OpenMode.Input)
					Do Until EOF(FileNum)
						Input(FileNum, sKey)
						Input(FileNum, sValue)
						' An EXEVERSION value that does not start with gnYear discards any path
						' already found and stops reading, so the per-model ini below is used
						' instead.
						If sKey.ToUpper.StartsWith("EXEVERSION") Then
							If sValue.StartsWith(gnYear.ToString()) = False Then
								sInstPath = ""
								Exit Do
							End If
						End If
						If sKey.ToUpper.StartsWith("EXEPATH") Then
							' EXEPATH is accepted only when the folder exists; a later valid
							' EXEPATH line replaces an earlier one.
							If Directory.Exists(DeleteYenMark(sValue)) Then sInstPath = sValue
						End If
					Loop
					FileClose(FileNum)
				End If
		End Select
		If ThatsNull(sInstPath) = "" Then
			Dim sIniName As String = ""
			Dim sSection As String = ""
			' Each model range maps to its own legacy ini and section. For example, model 412
			' reads section GA2008 of LpGA2000.ini, and model 100 reads section KL99 of
			' LpKL99.ini.
			Select Case glInstModel
				Case 0 To 99
					sIniName = "LpML2000.ini"
					sSection = "ML" & gnYear
				Case 100
					sIniName = "LpKL99.ini"
					sSection = "KL99"
				Case 101 To 199
					sIniName = "LpKL2000.ini"
					sSection = "KL2000"
				Case 200 To 299
					sIniName = "LpGL2000.ini"
					sSection = "GL2000"
				Case 300 To 399
					sIniName = "LpCL2000.ini"
					sSection = "CL" & gnYear
				Case 400 To 499
					sIniName = "LpGA2000.ini"
					Select Case glInstModel
						Case 400 To 409
							sSection = "GA2000"
						Case 410 To 414
							sSection = "GA2008"
						Case 415 To 499
							sSection = "GA2015"
					End Select
				Case 600

				Case 700
					' 未定
			End Select

			If File.Exists(gsCommonAppDataPath & sIniName) Then
				clsIniFile = New ClassHandleIniFile
				clsIniFile.FileName = gsCommonAppDataPath & sIniName
				clsIniFile.Section = sSection
				sInstPath = clsIniFile.GetString("InstPath")
				clsIniFile = Nothing
			End If
		End If
		' The function's return value is set only when a path was found; otherwise it stays at its
		' default, Nothing.
		If sInstPath <> "" Then GetInstDirIniFile = AddYenMark(sInstPath)

		If Err.Number <> 0 Then Err.Clear()
	End Function
	'------------------------------------------------------------------
	Friend Sub ProcUpdate(ByVal bExecStandalone As Boolean)
		Dim sErr As String
		Dim nLoop As Integer
		Dim sLine As String
		Dim sVal() As String
		'----------------------------------------------------------------
		Dim M As Integer
		'----------------------------------------------------------------
		On Error Resume Next
		'----------------------------------------------------------------
		If Len(gsTargetPath) = 0 Then Exit Sub
		'----------------------------------------------------------------
		' Sec.[BootstrapFiles]
		'----------------------------------------------------------------
		sErr = ""
		DialogWait.Message2 = ""
		' Keys File1 to File100 are all probed, so gaps in the numbering are allowed.
		For nLoop = 1 To 100
			' Key
			sLine = GetXmlSettingStr(gsXmlPath, "BootstrapFiles", "File" & nLoop.ToString())
			If sLine <> "" Then
				sVal = sLine.Split(","c)
				sVal(1) = ToRealPath(sVal(1))
				' Fields after the third are joined back with commas, so options may contain
				' commas. For example, "A.ocx,Dir\,EXECHECKVERSION;1,64,0,0" gives the option
				' "EXECHECKVERSION;1,64,0,0".
				If sVal.GetUpperBound(0) > 2 Then
					For M = 3 To sVal.GetUpperBound(0)
						sVal(2) = sVal(2) & "," & sVal(M)
					Next
				End If
				' ProcInstall receives the option twice: upper-cased for matching keywords, and in
				' its original case for the PUT settings, whose section, key and value must keep
				' their case. Each entry's error text is appended to sErr.
				sErr = sErr & ProcInstall(sVal(0), sVal(1), UCase(sVal(2)), sVal(2))
			End If
		Next
		'------------------------------------------------------------------
		' Sec.[Function]
		'----------------------------------------------------------------
		' [After] Functionの実行
		ProcUpdateFunctionAfter(sErr)
		'----------------------------------------------------------------
		DialogWait.Message2 = "バージョン情報を更新中..."
		' For these models, row ID 61 of Environ in LpSet.mdb gets "year,version". For example,
		' year 2024 and ExeVersion "1.2" store '2024,1.2', with any single quote doubled for SQL.
		Select Case glInstModel
			Case 10 To 99, 320 To 399
				Dim sSQL As String
				If File.Exists(gsTargetPath & "File\LpSet.mdb") Then
					sSQL = ""
					sSQL = sSQL & "UPDATE Environ "
					sSQL = sSQL & "Set SetName='" & gnYear & "," & Replace(GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeVersion"), "'", "''") & "' "
					sSQL = sSQL & "WHERE ID=61;"
					Dim clsDb As New ClassHandleDatabase
					clsDb.ConnectionPath = gsTargetPath & "File\LpSet.mdb"
					clsDb.ConnectionOpen("")
					clsDb.Execute(sSQL)
					clsDb.ConnectionClose("")
					clsDb.ConnectionDispose()
				End If

		End Select
		'----------------------------------------------------------------
		If Len(GetXmlSettingStr(gsXmlPath, "Bootstrap", "ShortCut")) <> 0 Then
			DialogWait.Message2 = "ショートカットを作成中..."
			Dim sTargetEXE As String
			sTargetEXE = gsTargetPath & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeName")
			ClassHandleNativeMethodsFile.MakeShortCut(sTargetEXE, GetXmlSettingStr(gsXmlPath, "Bootstrap", "ShortCut"), GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeTitle"))
		End If
		'----------------------------------------------------------------
		If Len(sErr) = 0 Then
			Dim sEndMsg As String
			sEndMsg = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispEndMsg")
			If Len(sEndMsg) = 0 Then sEndMsg = "アップデートが完了しました。"
			DialogWait.Message1 = sEndMsg
			DialogWait.Message2 = ""
		Else
			Dim sEndMsg As String
			sEndMsg = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispEndErrMsg")
			If Len(sEndMsg) = 0 Then sEndMsg = "アップデート時にエラーが発生しました。"
			DialogWait.Message1 = sEndMsg
			DialogWait.Message2 = sErr
		End If
		' Enabling OK here is what lets the user close the modal wait form opened by Main.
		DialogWait.ButtonOKEnabled = True
		DialogWait.Refresh()
		'----------------------------------------------------------------
		If Err.Number <> 0 Then Err.Clear()

		'----------------------------------------------------------------
	End Sub

	' Function実行
	Private Sub ProcUpdateFunctionAfter(ByRef sErr As String)
		Dim nLoop As Integer
		Dim sLine As String
		Dim sVal() As String
		' ----------------------------------------------------------------
		' A failing routine adds its name and error to sErr, and the next Function entry runs.
		On Error Resume Next
		' Reads Function1 to Function100 from the Function section. Each entry is name, timing,
		' message, then an optional argument.
		For nLoop = 1 To 100
			' Key
			sLine = GetXmlSettingStr(gsXmlPath, "Function", "Function" & nLoop.ToString)
			If sLine <> "" Then
				sVal = sLine.Split(","c)
				' Padding the array to four elements lets sVal(3) be read even when the entry has
				' no argument; the missing element is Nothing, and ThatsNull or ThatsNullInt
				' receives it.
				ReDim Preserve sVal(3)
				' Only entries whose timing is AFTER, in any letter case, run here. A name that
				' matches no case below does nothing and records no error.
				If UCase(sVal(1)) = "AFTER" Then
					DialogWait.Message2 = sVal(2)
					Select Case sVal(0)
						Case "Update2018CriH3011"
							Update2018CriH3011()
						Case "Update2018ValH3011"
							Update2018ValH3011()
						Case "Update2018ExpH3011"
							Update2018ExpH3011()
						Case "Update2018SetH3011"
							Update2018SetH3011()
						Case "Update2018CriH3103"
							Update2018CriH3103()
						Case "Update2018CriInsertKB"
							Update2018CriInsertKB(ThatsNullInt(sVal(3)))
						Case "Update2018CriH3104"
							Update2018CriH3104()
						Case "Update2018ExpH3104A"
							Update2018ExpH3104A()
						Case "Update2018ExpH3104B"
							Update2018ExpH3104B()
						Case "Update2018LandSettingH3104"
							Update2018LandSettingH3104()
						Case "Update2019ValR0108"
							Update2019ValR0108()
						Case "Update2019ExpR0108"
							Update2019ExpR0108()
						Case "Update2019SetR0108"
							Update2019SetR0108()
						Case "Update2019SetR0109"
							Update2019SetR0109()
						Case "Update2019ValR0109"
							Update2019ValR0109()
						Case "Update2019CriR0111"
							Update2019CriR0111()
						Case "Update2019ExpR0111"
							Update2019ExpR0111()
						Case "Update2019ValR0111"
							Update2019ValR0111()
						Case "Update2019CopyCriValR0110"
							Update2019CopyCriValR0110(ThatsNull(sVal(3)))
						Case "Update2019CriR0203"
							Update2019CriR0203()
						Case "Update2019ValR0203"
							Update2019ValR0203()
						Case "Update2019CriR0204"
							Update2019CriR0204()
						Case "Update2020CriR0208"
							Update2020CriR0208()
						Case "Update2020SetR0210"
							Update2020SetR0210()
						Case "Update2020ExpR0210"
							Update2020ExpR0210()
						Case "Update2020CopyCriValR0210"
							Update2020CopyCriValR0210(ThatsNull(sVal(3)))
						Case "Update2020CriR0211"
							Update2020CriR0211()
						Case "Update2020ExpR0211"
							Update2020ExpR0211()
						Case "Update2020ValR0211"
							Update2020ValR0211()
						Case "Update2020ValR0301"
							Update2020ValR0301()
						Case "Update2020CriR0302"
							Update2020CriR0302()
						Case "Update2020CriR0303"
							Update2020CriR0303(0)
						Case "Update2020CriR0303B"
							Update2020CriR0303B()
						Case "Update2020CriR0303_1"
							Update2020CriR0303(1)
						Case "Update2020ExpR0304B"
							Update2020ExpR0304B()
						Case "Update2021ExpR0307"
							Update2021ExpR0307()
						Case "Update2021CopyCriValR0310"
							Update2021CopyCriValR0310(ThatsNull(sVal(3)))
						Case "Update2021CriR0311"
							Update2021CriR0311()
						Case "Update2021ValR0311"
							Update2021ValR0311()
						Case "Update2021PackageR0311"
							Update2021PackageR0311()
						Case "Update2021CriR0403"
							Update2021CriR0403(0)
						Case "Update2021CriR0403B"
							Update2021CriR0403B()
						Case "Update2021CriR0403_1"
							Update2021CriR0403(1)
						Case "Update2022LpCoverUser"
							Update2022LpCoverUser()
						Case "Update2022CopyCriValR0410"
							Update2022CopyCriValR0410(ThatsNull(sVal(3)))
						Case "Update2022CriR0411"
							Update2022CriR0411()
						Case "Update2022ValR0411"
							Update2022ValR0411()
						Case "Update2022PackageR0411"
							Update2022PackageR0411()
						Case "Update2022SetR0411"
							Update2022SetR0411()
						Case "Update2022CsvConvR0411"
							Update2022CsvConvR0411()
						Case "Update2022CriR0502"
							Update2022CriR0502()
						Case "Update2022ExpR0502"
							Update2022ExpR0502()
						Case "Update2022CriR0503"
							Update2022CriR0503(0)
						Case "Update2022CriR0503B"
							Update2022CriR0503B()
						Case "Update2022CriR0503_1"
							Update2022CriR0503(1)
						Case "Update2022PackageR0503"
							Update2022PackageR0503()
						Case "Update2022ExpR0504"
							Update2022ExpR0504()
						Case "Update2023CopyCriValR0510"
							Update2023CopyCriValR0510(ThatsNull(sVal(3)))
						Case "Update2023CriR0511"
							Update2023CriR0511()
						Case "Update2023ValR0511"
							Update2023ValR0511()
						Case "Update2023PackageR0511"
							Update2023PackageR0511()
						Case "Update2023ExpR0511"
							Update2023ExpR0511()
						Case "Update2023LandSettingR0511"
							Update2023LandSettingR0511()
						Case "Update2023CoverR0511"
							Update2023CoverR0511()
						Case "Update2023SetR0601"
							Update2023SetR0601()
						Case "Update2023CriR0603"
							Update2023CriR0603(0)
						Case "Update2023ExpR0605"
							Update2023ExpR0605()
						Case "Update2023PackageR0605"
							Update2023PackageR0605()
						Case "Update2023ExpMaintR0604_2"
							Update2023ExpMaintR0604_2()
						Case "Update2024ValR0608"
							Update2024ValR0608()
						Case "Update2024ExpR0611"
							Update2024ExpR0611()
						Case "Update2024SetSettingTip"
							Update2024SetSettingTip()
						Case "Update2024CriR0611"
							Update2024CriR0611()
						Case "Update2024ValR0611"
							Update2024ValR0611()
						Case "Update2024CopyCriValR0610"
							Update2024CopyCriValR0610(ThatsNull(sVal(3)))
						Case "Update2024CriR0701"
							Update2024CriR0701()
						Case "Update2024ValR0701"
							Update2024ValR0701()
						Case "Update2024SetR0701"
							Update2024SetR0701()
						Case "Update2024CriR0703"
							Update2024CriR0703(0)
						Case "Update2024PackageR0704"
							Update2024PackageR0704()
						Case "Update2024ExpMaintR0704_2"
							Update2024ExpMaintR0704_2()
						Case "UpdateGarden3MastaH2912"
							ModuleFunctionG.UpdateGarden3MastaH2912()
						Case "UpdateGarden3SetH2912"
							ModuleFunctionG.UpdateGarden3SetH2912()
						Case "UpdateGarden3MitDeleteRecodeH3004"
							ModuleFunctionG.UpdateGarden3MitDeleteRecodeH3004()
						Case "UpdateGarden3StandardData"
							ModuleFunctionG.UpdateGarden3StandardData()
						Case "UpdateGarden3IniR0507"
							ModuleFunctionG.UpdateGarden3IniR0507()
						Case "UpdateGarden3MastaR0507"
							ModuleFunctionG.UpdateGarden3MastaR0507()
						Case "UpdateGarden3MastaR0509"
							ModuleFunctionG.UpdateGarden3MastaR0509()
						Case "UpdateGarden3CriRoumu"
							ModuleFunctionG.UpdateGarden3CriRoumu(ThatsNull(sVal(3)))
						Case "ResetSetEnvironStartDirectory"
							ModuleFunctionEtc.ResetSetEnvironStartDirectory()
						Case "UpdateFileCopy"
							ModuleFunctionEtc.UpdateFileCopy(ThatsNull(sVal(3)))
						Case "UpdateCriAddTiku"
							ModuleFunctionEtc.UpdateCriAddTiku(ThatsNull(sVal(3)))
						Case "UpdateCriAddTiku2"
							ModuleFunctionEtc.UpdateCriAddTiku2(ThatsNull(sVal(3)))
						Case "UpdateCriAddKB"
							ModuleFunctionEtc.UpdateCriAddKB(ThatsNull(sVal(3)))
						Case "UpdateCriIndUserCodeBug2023"
							ModuleFunctionEtc.UpdateCriIndUserCodeBug2023()
						Case "UpdateCover_UtiwakeCorpoNameNull"
							ModuleFunctionEtc.UpdateCoverUtiwakeCorpoNameNull()
						Case "UpdateSetInvoice"
							ModuleFunctionEtc.UpdateSetInvoice(ThatsNull(sVal(3)))
						Case "UpdateCover_114Meltero"
							ModuleFunctionEtc.UpdateCover114Meltero()
						Case "UpdateCover_114Meltero2"
							ModuleFunctionEtc.UpdateCover114Meltero2()
						Case "UpdateCover_156Mitetix"
							ModuleFunctionEtc.UpdateCover156Mitetix()
						Case "UpdateCover_156MitetixUndo"
							ModuleFunctionEtc.UpdateCover156MitetixUndo()
					End Select
					If Err.Number <> 0 Then sErr = sErr & sVal(0) & vbCrLf & "エラー番号=" & Err.Number & vbCrLf & "エラー内容=" & Err.Description & vbCrLf & vbCrLf : Err.Clear()
				End If
			End If
		Next
		' ----------------------------------------------------------------

	End Sub

	''' <summary>
	''' Takes the text after the first "=" and splits it on commas. For example, "Key=a,b" gives
	''' {"a","b"}. With no "=", InStr returns 0 and the whole line is split.
	''' </summary>
	Private Sub GetIniLineToValue(ByRef sLine As String, ByRef sValue() As String)
		Dim nPos As Integer
		Dim sValueList As String
		nPos = InStr(sLine, "=")
		sValueList = Right(sLine, Len(sLine) - nPos)
		sValue = Split(sValueList, ",")
		' ----------------------------------------------------------------
	End Sub

	' インストール処理
	Private Function ProcInstall(ByRef sName As String, ByRef sDir As String, ByRef sOption As String, ByRef sOption2 As String) As String
		Dim sErr As String
		Dim N As Integer

		Dim sOldName As String

		On Error Resume Next
		' ----------------------------------------------------------------
		sErr = ""
		Dim clsDbD As New ClassHandleDatabase
		Dim clsDbS As New ClassHandleDatabase
		' An entry with an empty name only ensures that the target folder exists.
		If Len(sName) = 0 Then
			If Directory.Exists(sDir) = False Then
				MkDir(sDir)
			End If
		Else
			Dim asSubOption(0) As String
			' 複数テーブル
			If InStr(sOption, ";") > 0 Then
				asSubOption = Split(sOption, ";")
				ReDim Preserve asSubOption(3)
				sOption = asSubOption(0)
			End If
			' ----------------------------------------------------------------
			Select Case UCase(sOption)
				'------------------------------------------------------------------
				' テーブルコピー
				' TABLE(OPENCHK)
				'------------------------------------------------------------------
				' テーブルコピー（バージョンチェックなしでOPENCHKに限定）
				Case "TABLE(OPENCHK)"
					' The shipped database is copied to Temp.mdb in the target folder, and only
					' the OpenChk table is copied from it into the installed file with the same
					' name. Temp.mdb is removed afterwards.
					DialogWait.Message2 = "OpenChkテーブルを更新中..."
					If File.Exists(sDir & "Temp.mdb") Then
						File.Delete(sDir & "Temp.mdb")
					End If
					FileCopy(gsAppPath & sName, sDir & "Temp.mdb")
					clsDbD.ConnectionPath = sDir & Path.GetFileName(sName)
					clsDbD.ConnectionOpen("")
					clsDbS.ConnectionPath = sDir & "Temp.mdb"
					clsDbS.ConnectionOpen("")
					CopyTable2(clsDbS, clsDbD, "OpenChk", "", "")
					clsDbD.ConnectionClose("")
					clsDbD.ConnectionDispose()
					clsDbS.ConnectionClose("")
					clsDbS.ConnectionDispose()
					Kill(sDir & "Temp.mdb")
				' Works like TABLE(OPENCHK), but the table and the two further CopyTable2
				' arguments come from the option's second to fourth parts.
				Case "TABLE"
					' テーブルコピー（バージョンチェックなし）
					' [Key]TABLE
					' [Value（Comma区切り）]MEN_CODE
					DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."
					' sName = LpSource.mdb
					If File.Exists(sDir & "Temp.mdb") Then
						File.Delete(sDir & "Temp.mdb")
					End If
					FileCopy(gsAppPath & sName, sDir & "Temp.mdb")
					clsDbD.ConnectionPath = sDir & Path.GetFileName(sName)
					clsDbD.ConnectionOpen("")
					clsDbS.ConnectionPath = sDir & "Temp.mdb"
					clsDbS.ConnectionOpen("")
					CopyTable2(clsDbS, clsDbD, asSubOption(1), asSubOption(2), asSubOption(3))
					clsDbD.ConnectionClose("")
					clsDbD.ConnectionDispose()
					clsDbS.ConnectionClose("")
					clsDbS.ConnectionDispose()
					Kill(sDir & "Temp.mdb")
				' Copies straight from LpSource.mdb in the payload folder into sDir & sName,
				' without a temporary copy.
				Case "TABLECOPY"
					DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."
					clsDbD.ConnectionPath = sDir & sName
					clsDbD.ConnectionOpen("")
					clsDbS.ConnectionPath = gsAppPath & "LpSource.mdb"
					clsDbS.ConnectionOpen("")
					CopyTable2(clsDbS, clsDbD, asSubOption(1), asSubOption(2), asSubOption(3))
					clsDbD.ConnectionClose("")
					clsDbD.ConnectionDispose()
					clsDbS.ConnectionClose("")
					clsDbS.ConnectionDispose()
				Case "TABLECOPYVERSION"
					DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."
					' asSubOption is passed by reference, and its fourth part is replaced by the
					' first "|" field inside the callee.
					CopyTableBeforeCheckVersion(sDir & sName, asSubOption)
				' Copies the installed file to its name before the first dot plus gsToday plus
				' ".old". For example, LpSet.mdb becomes "LpSet" & gsToday & ".old", and an older
				' backup with that exact name is replaced.
				Case "BACKUPOLD"
					'------------------------------------------------------------------
					' 旧ファイルをバックアップ
					' [名称].Xxx「[年月日].old」
					'------------------------------------------------------------------
					Dim sFileName As String
					DialogWait.Message2 = "ファイルコピー中..."
					sFileName = Path.GetFileName(sName)
					Select Case InStr(sFileName, ".")
						Case Is > 0
							sOldName = Left(sFileName, InStr(sFileName, ".") - 1) & gsToday & ".old"
						Case Else
							sOldName = sFileName & gsToday & ".old"
					End Select
					If File.Exists(sDir & sOldName) Then
						Kill(sDir & sOldName)
					End If
					If File.Exists(sDir & sFileName) Then
						FileCopy(sDir & sFileName, sDir & sOldName)
					End If
				Case "DELETE"
					' ファイル削除
					' sDir \ sName
					'------------------------------------------------------------------
					If File.Exists(sDir & Path.GetFileName(sName)) Then
						DialogWait.Message2 = Path.GetFileName(sName) & "を削除中..."
						Kill(sDir & Path.GetFileName(sName))
					End If
				Case "RMDIR"
					DialogWait.Message2 = sDir & "を削除中..."
					MultiRmDir(sDir)
				Case "REPAIRSHORTCUT"
					'------------------------------------------------------------------
					' ショートカットを修復する
					'------------------------------------------------------------------
					ClassHandleNativeMethodsFile.RepairShortCut(sDir & Path.GetFileName(sName))
				' The original-case option is split on ";" into keyword, section, key and value.
				' Parts after the value are joined back with ";", so "PUTXMLSETTING;Other;K;a;b"
				' writes "a;b". PUTXMLSETTING writes to LandSetting.xml in gsTargetPath.
				Case "PUTXMLSETTING"
					If InStr(sOption2, ";") > 0 Then
						Dim asSubOption2() As String
						asSubOption2 = Split(sOption2, ";")
						If asSubOption2.GetUpperBound(0) > 3 Then
							Dim sValue As String
							sValue = asSubOption2(3)
							For N = 4 To asSubOption2.GetUpperBound(0)
								sValue = sValue & ";" & asSubOption2(N)
							Next
							asSubOption2(3) = sValue
						End If
						ReDim Preserve asSubOption2(3)
						PutXmlSetting(gsTargetPath & "LandSetting.xml", asSubOption2(1), asSubOption2(2), asSubOption2(3))
					End If
				' Same parsing as PUTXMLSETTING, but it writes to the XML file named by the entry,
				' inside sDir.
				Case "PUTXMLSETTING2"
					If InStr(sOption2, ";") > 0 Then
						Dim asSubOption2() As String
						asSubOption2 = Split(sOption2, ";")
						If asSubOption2.GetUpperBound(0) > 3 Then
							Dim sValue As String
							sValue = asSubOption2(3)
							For N = 4 To asSubOption2.GetUpperBound(0)
								sValue = sValue & ";" & asSubOption2(N)
							Next
							asSubOption2(3) = sValue
						End If
						ReDim Preserve asSubOption2(3)
						PutXmlSetting(sDir & Path.GetFileName(sName), asSubOption2(1), asSubOption2(2), asSubOption2(3))
					End If
				' Same parsing again, writing the value into the ini file named by the entry,
				' inside sDir.
				Case "PUTINISETTING"
					If InStr(sOption2, ";") > 0 Then
						Dim asSubOption2() As String
						asSubOption2 = Split(sOption2, ";")
						If asSubOption2.GetUpperBound(0) > 3 Then
							For N = 4 To asSubOption2.GetUpperBound(0)
								asSubOption2(3) = asSubOption2(3) & ";" & asSubOption2(N)
							Next
						End If
						ReDim Preserve asSubOption2(3)
						PutIniSetting(sDir & Path.GetFileName(sName), asSubOption2(1), asSubOption2(2), asSubOption2(3))
					End If
				Case "RESUMEOLDFILE"
					'------------------------------------------------------------------
					ResumeOldFile(sDir, sName)
					'------------------------------------------------------------------
				Case Else
					' ファイルコピー（サイレント）
					' WAKULANDH.ico|LandGaiden1\File\|SAVEOLD
					' "*.mdb"|LandGaiden1\File\|FILECOPY(SUBDIR)
					' WakuLandH.exe|C:\LandGaiden1\|SAVEOLD
					'	File\LpSet.mdb|Landgaiden1\File\|NOTOVERWRITE
					'	File\Lp*.mdb|Landgaiden1\File\|ISEXISTOVERWRITE
					'	RADAttach.ocx|Landgaiden1\|EXECHECKVERSION|1,64,0,0
					'------------------------------------------------------------------
					If InStr(sName, "*") > 0 Then
						MultiFileCopy(gsAppPath & sName, sDir, UCase(sOption) = "FILECOPYSUBDIR", True, "")
					Else
						DialogWait.Message2 = Path.GetFileName(sName) & "をインストール中..."
						Dim sFileName As String
						sFileName = Path.GetFileName(sName)
						' エラーチェック
						Dim bExec As Boolean
						bExec = True
						Select Case UCase(sOption)
							' Unlike BACKUPOLD, SAVEOLD renames the installed file, so it is moved
							' rather than copied to the .old name before the new copy is made.
							Case "SAVEOLD"
								'------------------------------------------------------------------
								' 旧ファイルをバックアップ
								' [名称].Xxx「[年月日].old」
								'------------------------------------------------------------------
								Select Case InStr(sFileName, ".")
									Case Is > 0
										sOldName = Left(sFileName, InStr(sFileName, ".") - 1) & gsToday & ".old"
									Case Else
										sOldName = sFileName & gsToday & ".old"
								End Select
								If File.Exists(sDir & sOldName) Then
									Kill(sDir & sOldName)
								End If
								If File.Exists(sDir & sFileName) Then
									Rename(sDir & sFileName, sDir & sOldName)
								End If
							Case "FILECOPY", ""
							Case "NOTOVERWRITE"
								' 上書きしない
								'------------------------------------------------------------------
								If File.Exists(sDir & sFileName) Then
									bExec = False
								End If
							Case "ISEXISTOVERWRITE"
								' The copy happens only when the file already exists in the
								' target.
								bExec = File.Exists(sDir & sFileName)
							Case "EXECHECKVERSION"
								'------------------------------------------------------------------
								' exe|dll|ocx=バージョンチェックをしてコピーを行う
								'------------------------------------------------------------------
								If File.Exists(sDir & sFileName) Then
									Dim sFileVersion As String

									sFileVersion = GetFileVersion(sDir & sFileName)
									' The new file is skipped when the installed file's version is
									' at least the version given in the option's second part. The
									' payload file's own version is not read.
									If GetVersionNumeric(sFileVersion) >= GetVersionNumeric(asSubOption(1)) Then
										bExec = False
									End If
								End If
							Case Else
						End Select

						' A file that passes the checks is deleted first and then copied from the
						' payload folder. Options not recognised here copy the file
						' unconditionally.
						If bExec = True Then
							If File.Exists(sDir & sFileName) Then
								Kill(sDir & sFileName)
							End If
							FileCopy(gsAppPath & sName, sDir & sFileName)
						End If
					End If
			End Select
		End If

		' Errors skipped by Resume Next, including those rethrown by the helpers, are turned into
		' a block of text: path, number and description.
		If Err.Number <> 0 Then
			sErr = sErr & sDir & Path.GetFileName(sName) & vbCrLf
			sErr = sErr & "エラー番号=" & Err.Number & vbCrLf
			sErr = sErr & "エラー内容=" & Err.Description & vbCrLf & vbCrLf
			Err.Clear()
		End If
		' ----------------------------------------------------------------
		' 戻り値（エラーステータス）
		ProcInstall = sErr
		' ----------------------------------------------------------------
	End Function
	'------------------------------------------------------------------
	Private Sub CopyTableBeforeCheckVersion(ByVal sTargetPath As String, ByRef sOptions() As String)
		Dim sSourcePath As String
		Dim MenCode As Integer
		Dim NewVerMajor As Integer
		Dim NewVerMinor As Integer
		' ----------------------------------------------------------------
		On Error Resume Next
		' ----------------------------------------------------------------
		' sOptions(3)の形式
		'   テーブル名|ファイル名|メンテナンス番号|メジャー番号|マイナー番号|適用

		Dim clsSource As New ClassHandleDatabase
		Dim clsTarget As New ClassHandleDatabase
		Dim asSubOption() As String
		' The fourth option part holds "|"-separated fields. The first field replaces sOptions(3)
		' and becomes CopyTable2's last argument.
		asSubOption = Split(sOptions(3), "|")
		ReDim Preserve asSubOption(5)
		sOptions(3) = asSubOption(0)

		' ----------------------------------------------------------------
		sSourcePath = gsAppPath & asSubOption(1)
		MenCode = ThatsNullInt(asSubOption(2))
		NewVerMajor = ThatsNullInt(asSubOption(3))
		NewVerMinor = ThatsNullInt(asSubOption(4))
		' Only the text TRUE, in any letter case, in the sixth field turns on stamping the
		' database version after the copy.
		Dim bTargetVersionUpdate As Boolean = UCase(asSubOption(5)) = "TRUE"

		' A maintenance number of 0, including a missing or non-numeric field, shows a message and
		' copies nothing. A missing source file returns silently.
		If Len(sSourcePath) = 0 Or MenCode = 0 Then
			MsgBox("引数を確認してください")
		Else
			If File.Exists(sSourcePath) = False Then Exit Sub
			' テンプレート
			clsSource.ConnectionPath = sSourcePath
			clsSource.ConnectionOpen("")
			' Target
			If File.Exists(sTargetPath) Then
				clsTarget.ConnectionPath = sTargetPath
				clsTarget.ConnectionOpen("")
				' The table is copied only when CheckDBVersion returns False for the maintenance,
				' major and minor numbers. The connection is closed around MakeBackupFile and then
				' reopened.
				If Not CheckDBVersion(clsTarget, MenCode, NewVerMajor, NewVerMinor) Then
					clsTarget.ConnectionClose("")
					clsTarget.ConnectionDispose()
					MakeBackupFile(sTargetPath, False)
					clsTarget.ConnectionPath = sTargetPath
					clsTarget.ConnectionOpen("")
					CopyTable2(clsSource, clsTarget, sOptions(1), sOptions(2), sOptions(3))
					' テーブルを更新したことによりVersionStringを更新する
					If bTargetVersionUpdate And Err.Number = 0 Then
						' The stamp is "maintenance,major,minor"; for example 5, 2 and 1 give
						' "5,2,1". It is written only if nothing has failed so far.
						LetDBVersionString(clsTarget, MenCode & "," & NewVerMajor & "," & NewVerMinor, "")
					End If
				End If
				clsTarget.ConnectionClose("")
				clsTarget.ConnectionDispose()
			End If
			clsSource.ConnectionClose("")
			clsSource.ConnectionDispose()

			' A failure is handed on to ProcInstall, which lists it with the entry.
			If Err.Number <> 0 Then
				Dim exErr As Exception = Err.GetException()
				On Error GoTo 0
				Throw exErr
			End If
		End If
	End Sub

	'------------------------------------------------------------------
	' ファイルを戻す
	Private Sub ResumeOldFile(ByVal sDir As String, ByVal sFileName As String)
		Dim sBaseName As String
		Dim asOldFiles() As String
		Dim P1 As Integer, P2 As Integer
		Dim sOldFilePath As String, sBackupFileName As String
		Dim nTmpDate As Decimal
		Dim sDatePart As String
		On Error Resume Next
		' ----------------------------------------------------------------
		sBaseName = Path.GetFileNameWithoutExtension(sFileName)
		' Picks the greatest matching path by string comparison. Because gsToday stamps have a
		' fixed width, the latest .old made for this base name sorts last. Any file whose name
		' starts with the base name and ends in .old is a candidate.
		asOldFiles = Directory.GetFiles(sDir, sBaseName & "*.old")
		sOldFilePath = ""
		For P1 = 0 To asOldFiles.Length - 1
			If sOldFilePath < asOldFiles(P1) Then
				sOldFilePath = asOldFiles(P1)
			End If
		Next
		If sOldFilePath <> "" Then
			' 同じフォルダー内に[日付].oldが存在した場合
			sDatePart = Path.GetFileName(sOldFilePath).Substring(sBaseName.Length)
			sDatePart = sDatePart.Substring(0, sDatePart.Length - 4)
			nTmpDate = ThatsNullNum(sDatePart)
			sBackupFileName = ""
			' If all 1000 candidate names are taken, the last one tried is deleted and reused.
			For P2 = 1 To 1000
				nTmpDate = nTmpDate - 1
				sBackupFileName = sBaseName & nTmpDate.ToString & ".old"
				If File.Exists(sDir & sBackupFileName) = False Then Exit For
			Next
			If File.Exists(sDir & sBackupFileName) Then Kill(sDir & sBackupFileName)
			If File.Exists(sDir & sFileName) Then
				FileCopy(sDir & sFileName, sDir & sBackupFileName)
			End If
			' The newest .old file is copied over the current file; the .old file itself is kept.
			FileCopy(sOldFilePath, sDir & sFileName)
		End If
		' ----------------------------------------------------------------
		' A failure is handed on to ProcInstall, which lists it with the entry.
		If Err.Number <> 0 Then
			Dim exErr As Exception = Err.GetException()
			On Error GoTo 0
			Throw exErr
		End If
		' ----------------------------------------------------------------

	End Sub
	'------------------------------------------------------------------
	Private Function CheckNetwork(ByVal sAppPath As String) As String
		Dim sLine As String
		Dim N As Integer
		On Error Resume Next
		' ----------------------------------------------------------------
		CheckNetwork = ""
		sLine = ""
		' A server is looked for only when LpNecil.ini exists in the target and its count is from
		' 2 to 5. A count of 1, which is also every fallback value, means a stand-alone install.
		If File.Exists(sAppPath & "LpNecil.ini") = True Then
			N = GetNetCnt(sAppPath)
			If 1 < N And N <= 5 Then
				Dim sIniPath As String
				sIniPath = sAppPath & "Checker\LpNet.ini"
				If File.Exists(sIniPath) = True Then
					Dim s_Reader As System.IO.StreamReader
					s_Reader = New System.IO.StreamReader(sIniPath, System.Text.Encoding.GetEncoding("shift_jis"))
					' Only the first line of Checker\LpNet.ini is read, as Shift_JIS, with one
					' surrounding double quote removed from each end.
					sLine = s_Reader.ReadLine()
					s_Reader.Close()
					If sLine.StartsWith("""") Then
						sLine = sLine.Substring(1)
					End If
					If sLine.EndsWith("""") Then
						sLine = sLine.Substring(0, sLine.Length - 1)
					End If
					Err.Clear()
					' The folder is returned only if LpSet.mdb exists directly in it. The error is
					' cleared before and after, so a failing existence check yields an empty
					' result.
					If File.Exists(sLine & "LpSet.mdb") = True Then
						If Err.Number = 0 Then CheckNetwork = sLine
					End If
					Err.Clear()
				End If
			End If
		End If
		' ----------------------------------------------------------------
		If Err.Number <> 0 Then Err.Clear()


	End Function
	' ----------------------------------------------------------------
	' ネットカウントを取得する
	Friend Function GetNetCnt(ByVal sAppPath As String) As Integer
		Dim sFilePathName As String
		Dim sLine As String
		On Error Resume Next
		' ----------------------------------------------------------------
		GetNetCnt = 1
		sFilePathName = sAppPath & "LpNecil.ini"
		If File.Exists(sFilePathName) = True Then
			Dim sr As StreamReader
			sr = New StreamReader(sFilePathName)
			sLine = sr.ReadLine()
			sr.Close()
			If sLine = "658919336873230154669311053578" Then
				GetNetCnt = 1			' 0ユーザーでも印刷が可能
			Else
				GetNetCnt = GetNecilCount(sLine)
			End If
		End If

		If Err.Number <> 0 Then Err.Clear()

	End Function

	Private Function GetNecilCount(ByVal s As String) As Integer
		Dim MAX As Integer(), A As Integer(), i As Integer, j As Integer, B As Boolean
		On Error Resume Next
		' Expects exactly 30 characters, read as six groups of five digits. The count is the fifth
		' digits combined as d0 + d1 + d2 − d3 − d4 + d5.
		If Len(s) <> 30 Then
			GetNecilCount = 1
			Exit Function
		End If
		' ----------------------------------------------------------------
		ReDim MAX(5), A(3)
		For i = 0 To 5
			MAX(i) = ThatsNullInt(s.Substring(5 * i + 4, 1))
		Next

		GetNecilCount = MAX(0) + MAX(1) + MAX(2) - MAX(3) - MAX(4) + MAX(5)

		' Each group's fifth digit must equal a weighted combination of its first four digits,
		' with weights that depend on the group. One failing group makes the result 1, and later
		' groups do not undo that.
		For i = 0 To 5
			For j = 0 To 3
				A(j) = ThatsNullInt(s.Substring(5 * i + j, 1))
			Next

			Select Case i
				Case 0, 2, 3
					B = (A(0) * 7 + A(1) * 3 - A(2) * 5 - A(3)) = MAX(i)
				Case 1
					B = (A(0) * 3 + A(1) * 3 - A(2) * 7 - A(3)) = MAX(1)
				Case Else
					B = (A(0) * 2 + A(1) * 1 - A(2) * 3 - A(3)) = MAX(i)
			End Select
			If B = False Then
				GetNecilCount = 1
			End If
		Next
		' ----------------------------------------------------------------
		If Err.Number <> 0 Then
			GetNecilCount = 1
			Err.Clear()
		End If
	End Function


	''' <summary>
	''' Defaults an empty target to ExeInitDir on the drive whose letter is the first character of
	''' GetWindowsDir. If that folder does not exist, it falls back to C:\. The result is whatever
	''' CheckMenteNumber returns for the chosen folder.
	''' </summary>
	Private Function CheckFirst() As Boolean
		' ------------------------------------------------------------------
		On Error Resume Next
		' ------------------------------------------------------------------
		If ThatsNull(gsTargetPath).Length = 0 Then
			gsTargetPath = Left(GetWindowsDir(), 1) & ":\" & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeInitDir")
		End If
		If Directory.Exists(gsTargetPath) = False Then gsTargetPath = "C:\" & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeInitDir")

		' メンテナンス
		CheckFirst = CheckMenteNumber(gsTargetPath)
		' ------------------------------------------------------------------
		If Err.Number <> 0 Then Err.Clear()
		' ------------------------------------------------------------------
	End Function
#End Region


End Module
End Namespace
