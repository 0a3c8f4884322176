' Three maintenance routines each back up an Access database under gsTargetPath and then run fixed
' UPDATE statements on it. The first blanks SetName in the Environ row with ID 1. The other two
' rewrite company-name text in the cover print table. Each routine returns early when its file is
' absent, and runs under On Error Resume Next, so a failing statement does not stop later ones.
' The two cover routines share a target file, and calling both in either order leaves the same
' final values.
Option Strict Off
Option Explicit On

Namespace LpInst
Module ModuleFunctionEtc
	'---------------------------------------------------------------------------
	' 住宅地図名用のデータを初期化する.
	'---------------------------------------------------------------------------
	Friend Sub ResetSetEnvironStartDirectory()

		' From here a failing call just continues with the next statement, and the Err check at
		' the end only clears the error, so callers never learn of a failure.
		On Error Resume Next
		Dim dbTarget As New ClassHandleDatabase

		' ログオン対象ファイルが無ければ抜ける.
		Dim sTarget As String = gsTargetPath & "File\LpSet.mdb"
		If Not System.IO.File.Exists(sTarget) Then Exit Sub

		' バックアップを作成する.
		MakeBackupFile(sTarget, False)

		' The backup is made before the path is set and any UPDATE runs, so the copy holds the
		' unchanged data.
		dbTarget.ConnectionPath = sTarget

		' 住宅地図名データ初期化.
		dbTarget.Execute("UPDATE Environ SET SetName='' WHERE [ID]=1;")

		dbTarget.ConnectionClose()
		dbTarget.ConnectionDispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	'---------------------------------------------------------------------------
	' 表紙の社名データを一度戻す.
	'---------------------------------------------------------------------------
	Friend Sub UpdateCover_114Meltero()

		On Error Resume Next
		Dim dbTarget As New ClassHandleDatabase

		' 表紙DBがなければ抜ける.
		Dim sTarget As String = gsTargetPath & "Cover\LpCover.mdb"
		If Not System.IO.File.Exists(sTarget) Then Exit Sub

		' バックアップを作成する.
		MakeBackupFile(sTarget, False)

		dbTarget.ConnectionPath = sTarget

		'社名データ.

		dbTarget.Execute("UPDATE 印刷 SET [Data]='青　　葉' WHERE [種別]=99 AND [Protect]=1 AND [Data]='北町青葉'")
		' No kind filter here, so any row with Ptn3=0 holding the longer prefixed name is
		' shortened.
		dbTarget.Execute("UPDATE 印刷 SET [Data]='㈱青葉' WHERE [Ptn3]=0 AND [Data]='㈱北町青葉'")

		dbTarget.ConnectionClose()
		dbTarget.ConnectionDispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

	'---------------------------------------------------------------------------
	' 表紙の社名データを一度戻す.
	'---------------------------------------------------------------------------
	Friend Sub UpdateCover_114Meltero2()

		On Error Resume Next
		Dim dbTarget As New ClassHandleDatabase

		' 表紙DBがなければ抜ける.
		Dim sTarget As String = gsTargetPath & "Cover\LpCover.mdb"
		If Not System.IO.File.Exists(sTarget) Then Exit Sub

		' バックアップを作成する.
		MakeBackupFile(sTarget, False)

		dbTarget.ConnectionPath = sTarget

		'社名データ.

		dbTarget.Execute("UPDATE 印刷 SET [Data]='青 　葉' WHERE [種別]=99 AND [Protect]=1 AND [Data]='北町青葉'")
		' Rows already changed by UpdateCover_114Meltero are brought to the same value as rows
		' changed on the line above.
		dbTarget.Execute("UPDATE 印刷 SET [Data]='青 　葉' WHERE [種別]=99 AND [Protect]=1 AND [Data]='青　　葉'")
		' This is the same statement as in UpdateCover_114Meltero, so this routine alone also
		' covers that rewrite.
		dbTarget.Execute("UPDATE 印刷 SET [Data]='㈱青葉' WHERE [Ptn3]=0 AND [Data]='㈱北町青葉'")

		dbTarget.ConnectionClose()
		dbTarget.ConnectionDispose()

		If Err.Number <> 0 Then
			Err.Clear()
		End If
	End Sub

End Module
End Namespace
