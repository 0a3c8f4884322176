' Shows a dialog where the user picks the folder to install or update into, then checks that the
' folder is a valid target. Captions and the default folder come from LpInst.xml under gsAppPath.
' The chosen path is kept in the shared gsTargetPath, which the TargetPath property also reads and
' writes. Load fills the text box, ButtonDir browses for a folder, and ButtonOK normalizes the
' path and runs CheckInputErr before closing with OK. Cancel clears gsTargetPath so callers see an
' empty path.
Imports System.IO
Imports EldeBex.LpHandleDao

Namespace LpInst
Partial Friend Class FormTargetPath
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Wraps the shared gsTargetPath, so reads see whatever Load, OK or Cancel last stored. The
    ''' setter passes the value through AddYenMark so the path can be joined directly to file names.
    ''' </summary>
    Friend Property TargetPath As String
        Get
            TargetPath = gsTargetPath
        End Get
        Set
            gsTargetPath = AddYenMark(Value)
        End Set
    End Property

    ''' <summary>
    ''' The path is normalized and stored in gsTargetPath before validation, so gsTargetPath holds
    ''' the typed path even when validation fails and the dialog stays open.
    ''' </summary>
    Private Sub ButtonOK_Click(eventSender As Object, eventArgs As EventArgs) Handles ButtonOK.Click

        On Error Resume Next

        TextDir.Text = AddYenMark(TextDir.Text)
        gsTargetPath = TextDir.Text

        ' When any check fails, DialogResult is not set, so the form stays open for another
        ' attempt.
        If CheckInputErr() Then
            Exit Sub
        End If

        DialogResult = DialogResult.OK

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub ButtonCancel_Click(eventSender As Object, eventArgs As EventArgs) Handles ButtonCancel.Click

        On Error Resume Next

        ' An empty path tells the caller that no target was chosen.
        gsTargetPath = ""

        DialogResult = DialogResult.Cancel

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    Private Sub FormTargetPath_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load

        On Error Resume Next
        Dim sInstIniFile As String

        ' Every setting is read from this XML file next to the application, under the "Bootstrap"
        ' section.
        sInstIniFile = gsAppPath & "LpInst.xml"

        Me.Text = gsAppTitle

        With Me
            fraPath.Text = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispPathCaption")
            lblComment.Text = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispCommentCaption")
            lblComment2.Text = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispCommentCaption2")
            ' A default is built only when no path was preset. The drive letter of the Windows
            ' folder is joined with ExeInitDir: with a Windows folder on C, the result is "C:\"
            ' plus ExeInitDir with a separator added.
            If ThatsNull(gsTargetPath) = "" Then
                gsTargetPath = AddYenMark(GetWindowsDir.Substring(0, 1) & ":\" & GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeInitDir"))
            End If
            TextDir.Text = gsTargetPath
        End With
        If Err.Number <> 0 Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True on the first failed check, after showing a message. The checks run in a fixed
    ''' order: existing exe, data year, exe version, number check, files in use, a second program's
    ''' version, and finally the bootstrap files. Each check is switched on by a flag in the XML.
    ''' </summary>
    Private Function CheckInputErr() As Boolean

        CheckInputErr = False

        Dim clsDb As New ClassHandleDatabase

        On Error Resume Next

        Dim sInstIniFile As String
        Dim sExeName As String
        Dim sExeTitle As String
        sInstIniFile = gsAppPath & "LpInst.xml"
        sExeName = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeName")
        sExeTitle = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeTitle")

        'アップデート対象は既にインストールされいてるソフトであることを確認する
        If GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkExeName") Then
            ' TextDir.Text already ends with a separator from ButtonOK_Click, so the exe name is
            ' appended directly.
            If Not File.Exists(TextDir.Text & sExeName) Then
                MsgBox("指定したフォルダには " & sExeTitle & " がインストールされていません。" & vbCrLf & _
                       "再度インストール先を設定してください。", vbCritical, gsAppTitle)
                ButtonDir.Focus()
                CheckInputErr = True
                Exit Function
            End If
        End If

        'バージョンチェック
        Dim sVer As String
        sVer = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeVersion")

        'アップデートする年度をチェック
        If GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkExeYear") Then
            ' The year check against LpSet.mdb runs only for install models in these ranges. For
            ' other models it is skipped even when ChkExeYear is on.
            Select Case glInstModel
                Case 10 To 99, 320 To 399, 415 To 499
                    If File.Exists(TextDir.Text & "File\LpSet.mdb") Then
                        clsDb.ConnectionPath = TextDir.Text & "File\LpSet.mdb"
                        clsDb.ConnectionOpen("")
                        'アップデートする年度をチェック
                        Dim sSetName As String = clsDb.ExecuteScalarString("SELECT SetName FROM Environ WHERE ID=61;")
                        ' The SetName stored for ID 61 must begin with the text of gnYear. An
                        ' empty value also counts as the wrong version.
                        If sSetName = "" OrElse _
                           sSetName.StartsWith(gnYear.ToString) = False Then
                            MsgBox("指定したフォルダの " & sExeTitle & " はバージョンが違います。" & vbCrLf & _
                                   "再度インストール先を設定して下さい。" & vbCrLf & vbCrLf & _
                                   sSetName, vbCritical, gsAppTitle)
                            CheckInputErr = True
                            clsDb.ConnectionClose("")
                            clsDb.ConnectionDispose()
                            Exit Function
                        End If
                        clsDb.ConnectionClose("")
                        clsDb.ConnectionDispose()
                    End If
            End Select
        End If

        'プログラムをチェックする
        If GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkExeVersion") Then
            'バージョンアップ対象の既存バージョンを取得する
            Dim slExeVersion As String
            ' gnYear is put in front of both version strings, so the comparison includes the year.
            ' When the installed version is equal or newer, the update is refused.
            slExeVersion = GetFileVersion(TextDir.Text & sExeName)
            'バージョン番号が一致ならインストール中と判断する　バージョン番号が大きいなら処理しない
            If GetVersionNumeric(gnYear & "." & slExeVersion) >= GetVersionNumeric(gnYear & "." & sVer) Then
                MsgBox("指定したフォルダには既に新しいプログラムがインストールされています。" & vbCrLf & _
                       "アップデートする必要がありません。" & vbCrLf & vbCrLf & _
                       "既存のバージョン： " & sExeName & "  Ver." & slExeVersion, vbCritical, gsAppTitle)
                CheckInputErr = True
                Exit Function
            End If
        End If

        If GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkNumber") Then
            'APもしくは事務所プログラムが使用されてないパソコンか確認
            If CheckNumber(GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkNumber")) = False Then
                MsgBox("アップデート対象ではありません。", vbCritical, gsAppTitle)
                CheckInputErr = True
                Exit Function
            End If
        End If

        '自己更新プログラムの使用状況をチェック(ヘルプファイルを含む)
        If GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ChkLoading") Then
            Dim sFileName2 As String
            ' The "File1" to "File100" keys are scanned, and empty keys are skipped rather than
            ' ending the loop.
            For i As Integer = 1 To 100 Step 1
                sFileName2 = GetXmlSettingStr(sInstIniFile, "BootstrapFiles", "File" & i.ToString)
                If sFileName2 <> "" Then
                    Dim sSP() As String
                    sSP = sFileName2.Split(","c)
                    ' An entry is "name,folder,action". Resizing the array to three elements lets
                    ' sSP(1) and sSP(2) be read even when the entry has fewer commas.
                    ReDim Preserve sSP(2)
                    sSP(1) = ToRealPath(sSP(1))
                    If Len(sSP(0)) > 0 Then
                        If InStr(sSP(0), "*") = 0 Then
                            If File.Exists(sSP(1) & Path.GetFileName(sSP(0))) Then
                                ' Opening an existing file for binary write with a read lock fails
                                ' while another process holds it. On Error Resume Next turns that
                                ' failure into a nonzero Err.Number, which is checked next. Names
                                ' containing "*" are skipped.
                                FileOpen(1, sSP(1) & Path.GetFileName(sSP(0)), OpenMode.Binary, OpenAccess.Write, OpenShare.LockRead)
                                FileClose(1)
                                If Err.Number <> 0 Then
                                    MsgBox(sSP(1) & Path.GetFileName(sSP(0)) & " は現在使用中です。終了してから再度実行して下さい。", vbCritical, gsAppTitle)
                                    CheckInputErr = True
                                    Err.Clear()
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        'プログラムをチェックする
        sExeName = GetXmlSettingStr(sInstIniFile, "FileChk", "ExeName")
        Dim sExeInitDir As String
        ' This check reads a separate "FileChk" section, and its folder is resolved by ToRealPath
        ' instead of the chosen target folder.
        sExeInitDir = ToRealPath(GetXmlSettingStr(sInstIniFile, "FileChk", "ExeInitDir"))
        sVer = GetXmlSettingStr(sInstIniFile, "FileChk", "ExeVersion")
        ' When the second program is absent, the version check is skipped rather than failing.
        If File.Exists(sExeInitDir & sExeName) Then
            If GetXmlSettingInteger(sInstIniFile, "FileChk", "ChkExeVersion") Then
                'バージョンアップ対象の既存バージョンを取得する
                Dim slExeVersion As String
                slExeVersion = GetFileVersion(sExeInitDir & sExeName)
                'バージョン番号が一致ならインストール中と判断する　バージョン番号が大きいなら処理しない
                If GetVersionNumeric(gnYear & "." & slExeVersion) >= GetVersionNumeric(gnYear & "." & sVer) Then
                    MsgBox("指定したフォルダには既に新しいプログラムがインストールされています。" & vbCrLf & _
                           "アップデートする必要がありません。" & vbCrLf & vbCrLf & _
                           "既存のバージョン： " & sExeName & "  Ver." & slExeVersion, vbCritical, gsAppTitle)
                    CheckInputErr = True
                    Exit Function
                End If
            End If
        End If

        Dim sFileEntry As String
        ' Each non-wildcard bootstrap file must exist in gsAppPath itself, not in the target
        ' folder.
        For i As Integer = 1 To 100 Step 1
            sFileEntry = GetXmlSettingStr(sInstIniFile, "BootstrapFiles", "File" & i.ToString)
            If sFileEntry <> "" Then
                Dim sSP() As String
                sSP = sFileEntry.Split(","c)
                ReDim Preserve sSP(2)
                sSP(1) = ToRealPath(sSP(1))
                If Len(sSP(0)) > 0 And InStr(sSP(0), "*") = 0 Then
                    If Not File.Exists(gsAppPath & Path.GetFileName(sSP(0))) Then
                        Dim sCopyKey As String()
                        ' The action field can hold ";"-separated parts. Only the first part
                        ' decides whether a missing source file is allowed.
                        If InStr(sSP(2), ";") > 0 Then
                            sCopyKey = Split(sSP(2), ";")
                            ReDim Preserve sCopyKey(3)
                        Else
                            ReDim sCopyKey(0)
                            sCopyKey(0) = sSP(2)
                        End If
                        ' UCase makes the match ignore case. For example, "a.dll,dir,TableCopy;x"
                        ' gives "TABLECOPY", so a missing a.dll is accepted.
                        Select Case UCase(sCopyKey(0))
                            Case "TABLECOPY", "TABLECOPYVERSION", _
                                 "DELETE", "RMDIR", "REPAIRSHORTCUT", _
                                 "PUTXMLSETTING", "BACKUPOLD"
                            Case Else
                                MsgBox(gsAppPath & Path.GetFileName(sSP(0)) & " が存在しません。", vbCritical, gsAppTitle)
                                CheckInputErr = True
                                Err.Clear()
                                Exit Function
                        End Select
                    End If
                End If
            End If
        Next

        If Err.Number <> 0 Then Err.Clear()
    End Function

    ''' <summary>
    ''' Opens a folder browser starting at the current path, or at gsAppPath if that folder does not
    ''' exist. A chosen path replaces the text box content without a trailing separator, which
    ''' ButtonOK_Click adds back later.
    ''' </summary>
    Private Sub ButtonDir_Click(eventSender As Object, eventArgs As EventArgs) Handles ButtonDir.Click

        On Error Resume Next

        Dim iResult As Integer
        Dim sDir As String

        Using objDirDialog As New System.Windows.Forms.FolderBrowserDialog
            With objDirDialog
                .Description = fraPath.Text
                .RootFolder = System.Environment.SpecialFolder.MyComputer

                '末尾の"\"を削除して渡す必要あり
                sDir = DeleteYenMark(TextDir.Text)
                If Directory.Exists(sDir) Then
                    .SelectedPath = sDir
                Else
                    .SelectedPath = gsAppPath
                End If
                .ShowNewFolderButton = False
                iResult = .ShowDialog(Me)
                If iResult = System.Windows.Forms.DialogResult.OK Then
                    ' The text changes only on OK, so cancelling the browser keeps the earlier
                    ' path.
                    TextDir.Text = .SelectedPath
                End If
            End With
        End Using

        If Err.Number <> 0 Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Selects the whole path when the box gets focus, so typing replaces it.
    ''' </summary>
    Private Sub TextDir_Enter(eventSender As Object, eventArgs As EventArgs) Handles TextDir.Enter

        On Error Resume Next

        With TextDir
            .SelectionStart = 0
            .SelectionLength = Len(.Text)
        End With

        If Err.Number <> 0 Then Err.Clear()
    End Sub
End Class
End Namespace
