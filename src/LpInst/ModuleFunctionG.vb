' Version-gated upgrades for the installed Access databases under gsTargetPath. The master and
' settings upgrades skip all work when CheckDBVersion returns True for 2015,1,1. Otherwise they
' close, back up, reopen, apply their changes and stamp the version with LetDBVersionString, so a
' second run does nothing. The settings upgrade copies tables from a bundled LpSetH2912.mdb in
' gsAppPath, then adds kind-206 user rows derived from kind 205. The third routine has no version
' gate: it first checks LpUke.mdb for matching records, and only if some exist does it back up and
' edit LpUke.mdb and LpFile.mdb together.
Option Strict Off
Option Explicit On


'2014～2015
Namespace LpInst
Module ModuleFunctionG
	'-------------------------------------------------------------------------------
	' 市区町村マスタ.
	' 3.5版 H29年12月作成版用.
	'-------------------------------------------------------------------------------
	Friend Sub UpdateGarden3MastaH2912()

		On Error Resume Next

		' DB処理用クラス.
		Dim dbTarget As New ClassHandleDatabase

		' ログオン対象ファイルが無ければ抜ける.
		Dim sTarget As String = gsTargetPath & "File\LpMasta.mdb"
		If Not System.IO.File.Exists(sTarget) Then Exit Sub

		dbTarget.ConnectionPath = sTarget
		dbTarget.ConnectionOpen()

		' DBバージョンにより実行されたか確認する.
		If Not CheckDBVersion(dbTarget, 2015, 1, 1) Then

			' The connection is closed before MakeBackupFile and reopened afterwards, so the file
			' is copied while this code does not hold it open.
			dbTarget.ConnectionClose()

			' バックアップを作成する.
			MakeBackupFile(sTarget, False)

			dbTarget.ConnectionPath = sTarget
			dbTarget.ConnectionOpen()

			' 休日に山の日追加("08/11").
			Dim sHoliday As String

			sHoliday = "山の日;08/11;;No;Yes;Yes"
			' The COUNT check means the entry is inserted only when no row already has exactly
			' this string.
			If dbTarget.ExecuteScalarInteger("SELECT COUNT(HolidayString) FROM Holidays WHERE HolidayString='" & sHoliday & "'") = 0 Then
				dbTarget.Execute("INSERT INTO Holidays (HolidayString) VALUES ('" & sHoliday & "')")
			End If

			' 他の追加単語(GoogleMap[ADRS]のマップ).
			Dim sCommentOld As String
			sCommentOld = "https://www.google.co.jp/maps/place/[ADRS]/"
			' Only rows with ID 231 to 239 whose Comment still equals the old map link are
			' switched to the other link form, and other comments are left alone.
			dbTarget.Execute("UPDATE SetWord SET Comment='http://maps.google.co.jp/maps/search/[ADRS]' WHERE Comment='" & sCommentOld & "' AND [ID]>=231 AND [ID]<=239")

			' 最後にDBバージョンを記録表示する.
			LetDBVersionString(dbTarget, "2015,1,1")

		End If

		dbTarget.ConnectionClose()
		dbTarget.ConnectionDispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	'-------------------------------------------------------------------------------
	' 設定DB v2.16 H29年12月作成版用.
	'-------------------------------------------------------------------------------
	Friend Sub UpdateGarden3SetH2912()

		On Error Resume Next
		Dim sTarget As String

		' 変換元DB処理用クラス.
		Dim dbSource As New ClassHandleDatabase

		' 変換先DB処理用クラス.
		Dim dbTarget As New ClassHandleDatabase

		' 変換元ファイルの存在を確認する.
		sTarget = gsAppPath & "LpSetH2912.mdb"
		' Without the bundled source database nothing is done, not even the target version check.
		If Not System.IO.File.Exists(sTarget) Then Exit Sub
		dbSource.ConnectionPath = sTarget
		dbSource.ConnectionOpen()

		' 変換先ファイルの存在を確認する.
		sTarget = gsTargetPath & "File\LpSet.mdb"
		If System.IO.File.Exists(sTarget) Then

			dbTarget.ConnectionPath = sTarget
			dbTarget.ConnectionOpen()

			' DBバージョンにより実行されたか確認する.
			If Not CheckDBVersion(dbTarget, 2015, 1, 1) Then

				dbTarget.ConnectionClose()

				' バックアップを作成する.
				MakeBackupFile(sTarget, False)

				dbTarget.ConnectionPath = sTarget
				dbTarget.ConnectionOpen()

				' 差し替え.
				CopyTable(dbSource, dbTarget, "PrintIndex", "", "Target")
				CopyTable(dbSource, dbTarget, "UserListExplain", "", "UserKind")
				UpdateGarden3SetH2912UserList206(dbTarget)

				' DBバージョン記録表示文字を更新する.
				LetDBVersionString(dbTarget, "2015,1,1")

			End If
			dbTarget.ConnectionClose()
			dbTarget.ConnectionDispose()
		End If


		dbSource.ConnectionClose()
		dbSource.ConnectionDispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	'-------------------------------------------------------------------------------
	' ユーザーマスタ110⇒200「区画名ファイル枝番なし」のコード変更.
	'-------------------------------------------------------------------------------
	Private Sub UpdateGarden3SetH2912UserList206(ByRef dbTarget As ClassHandleDatabase)
		On Error Resume Next
		Dim i As Integer
		Dim iCheck As Integer
		Dim sqltext As String

		' Each kind-205 row with UserCode >= -1 is inserted again as kind 206 with the same code
		' and config values. Quotes in UserConfigWord are doubled for the SQL literal. There is no
		' check for existing 206 rows; the caller's version gate keeps this from running twice.
		Using dt As DataTable = dbTarget.DataTable("SELECT * FROM UserList WHERE UserCode>=-1 AND UserKind=205;")
			For i = 0 To dt.Rows.Count - 1
				sqltext = "INSERT INTO [UserList] (UserCode, UserKind, UserConfigWord, UserConfig1, UserConfig2, UserConfig3) VALUES ("
				sqltext = sqltext & CStr(ThatsNullNum(dt.Rows(i).Item("UserCode"))) & ","
				sqltext = sqltext & "206" & ","
				sqltext = sqltext & "'" & Replace(ThatsNull(dt.Rows(i).Item("UserConfigWord")), "'", "''") & "',"
				sqltext = sqltext & CStr(ThatsNullNum(dt.Rows(i).Item("UserConfig1"))) & ","
				sqltext = sqltext & CStr(ThatsNullNum(dt.Rows(i).Item("UserConfig2"))) & ","
				sqltext = sqltext & CStr(ThatsNullNum(dt.Rows(i).Item("UserConfig3"))) & ")"
				dbTarget.Execute(sqltext)
			Next
		End Using

		' UserListExplain 空間作り
		iCheck = dbTarget.ExecuteScalarInteger("SELECT UserConfigOrder FROM UserListExplain WHERE UserKind=206;")
		' If kind 206 sits at order n, every other kind with order n to 999 moves down one, which
		' frees slot n. For example, with n=12, rows at 12 and 13 become 13 and 14, while 1000 and
		' above stay put. A result of 0 or less shifts nothing.
		If iCheck > 0 Then
			dbTarget.Execute("UPDATE UserListExplain SET UserConfigOrder=UserConfigOrder+1 WHERE UserConfigOrder>=" & iCheck & " AND UserConfigOrder<1000 AND UserKind<>206")
		End If

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	'-------------------------------------------------------------------------------
	' LpUke.mdb三目DeleteRecode空文字.
	'-------------------------------------------------------------------------------
	Friend Sub UpdateGarden3MitDeleteRecodeH3004()
		On Error Resume Next

		' 変換元DB処理用クラス.
		Dim dbUke As New ClassHandleDatabase
		Dim dbFile As New ClassHandleDatabase

		Dim i As Integer

		Dim sqltext As String
		Dim sTarget As String

		' ログオン対象ファイルが無ければ抜ける.
		sTarget = gsTargetPath & "File\LpUke.mdb"
		If Not System.IO.File.Exists(sTarget) Then Exit Sub

		dbUke.ConnectionPath = sTarget
		dbUke.ConnectionOpen()

		' Picks Uke records with MitumoriLandFile False whose numeric UkeCode has at least one
		' Ukes row with both NowCode and Recode filled. The row count alone decides whether any
		' backup or edit happens.
		Dim dt As DataTable = dbUke.DataTable("SELECT UkeCode FROM Uke WHERE (((Val([UkeCode])) In (SELECT Ukes.UkeCode From Ukes WHERE (((Ukes.[NowCode])<>'') AND ((Ukes.[Recode])<>'')) GROUP BY Ukes.UkeCode)) AND ((Uke.MitumoriLandFile)=False));")
		Dim bProc As Boolean = dt.Rows.Count > 0
		dbUke.ConnectionClose()
		dbUke.ConnectionDispose()

		If bProc Then

			' バックアップを作成する.
			MakeBackupFile(sTarget, False)
			dbUke.ConnectionPath = sTarget
			dbUke.ConnectionOpen()

			' 対象 .\LpFile.mdb
			sTarget = gsTargetPath & "File\LpFile.mdb"
			If System.IO.File.Exists(sTarget) Then

				' バックアップを作成する.
				MakeBackupFile(sTarget, False)
				dbFile.ConnectionPath = sTarget
				dbFile.ConnectionOpen()

				' For each picked UkeCode, Recode is blanked in Ukes and in the Nou_s rows of that
				' code's Nou records, but only where Recode is 1000 to 9999. For example, 1234
				' becomes '' while 12 stays.
				For i = 0 To dt.Rows.Count - 1
					' Ukes
					dbUke.Execute("UPDATE Ukes SET Recode='' WHERE NowCode<>'' AND Recode<>'' AND UkeCode=" & ThatsNullNum(dt.Rows(i).Item(0)) & " AND Recode>=1000 AND Recode<=9999;")
					' Nou_s
					dbFile.Execute("UPDATE Nou_s SET Recode='' WHERE NowCode<>'' AND Recode<>'' AND NouCode IN (SELECT NouCode From Nou WHERE UkeCode='" & Replace(ThatsNull(dt.Rows(i).Item(0)), "'", "''") & "') AND Recode>=1000 AND Recode<=9999;")
				Next i

				dbFile.ConnectionClose()
				dbFile.ConnectionDispose()
			End If

			dbUke.ConnectionClose()
			dbUke.ConnectionDispose()
		End If
		' The rows are disposed whether or not any update ran.
		dt.Dispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub
	'---------------------------------------------------------------------------

End Module
End Namespace
