' Dialog that lets the user pick an installation folder, with defaults and captions read from
' LpInst.xml in gsAppPath, and checks the folder before accepting it. The chosen path lives in the
' shared module field gsTargetPath, which the TargetPath property, the Load, OK and Cancel
' handlers all read or write. Load fills the captions and the starting path, ButtonDir browses for
' a folder, and OK stores the typed path and runs CheckInputErr, closing with OK only when every
' enabled check passes. Cancel empties gsTargetPath before closing. Every handler uses On Error
' Resume Next, so a failing statement is skipped instead of raised.
Option Strict Off
Option Explicit On
Namespace LpInst2024
Friend Class FormTargetPath
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Exposes the shared gsTargetPath, so a value set before the form loads becomes the path shown
    ''' by the Load handler.
    ''' </summary>
    Friend Property TargetPath() As String
        Get
            TargetPath = gsTargetPath
        End Get
        Set(ByVal Value As String)
            ' Values are stored only after going through AddYenMark, the same treatment the OK
            ' button applies to typed text.
            gsTargetPath = AddYenMark(Value)
        End Set
    End Property

    Private Sub ButtonOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonOK.Click
        On Error Resume Next
        TextDir.Text = AddYenMark(TextDir.Text)
        ' gsTargetPath is updated before validation, so it keeps the typed path even when
        ' CheckInputErr rejects it.
        gsTargetPath = TextDir.Text
        ' When a check fails, DialogResult is left unset and the dialog stays open for another
        ' try.
        If CheckInputErr() Then Exit Sub
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        If Err.Number Then Err.Clear()
    End Sub

    Private Sub ButtonCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonCancel.Click
        On Error Resume Next
        ' Clearing the shared path lets callers tell a cancel from an accepted folder.
        gsTargetPath = ""
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        If Err.Number Then Err.Clear()
    End Sub

    Private Sub FormTargetPath_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Dim sInstXmlPath As String
        sInstXmlPath = gsAppPath & "LpInst.xml"
        Me.Text = gsAppTitle
        fraPath.Text = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "DispPathCaption")
        lblComment.Text = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "DispCommentCaption")
        lblComment2.Text = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "DispCommentCaption2")
        ' With no preset path, the default is the Windows drive plus ExeInitDir. For example,
        ' "C:\Windows" and "App" give "C:\App" before AddYenMark.
        If ThatsNull(gsTargetPath) = "" Then
            gsTargetPath = AddYenMark(GetWindowsDir.Substring(0, 1) & ":\" & GetXmlSettingStr(sInstXmlPath, "Bootstrap", "ExeInitDir"))
        End If
        TextDir.Text = gsTargetPath
        ' In server-update mode the title and frame caption get a server suffix, and two extra
        ' labels are shown.
        If gbUpdateServer Then
            Me.Text = Me.Text & "（サーバーの更新）"
            fraPath.Text &= "（サーバー）"
            LabelUpdateServer.Visible = True
            LabelUpdateServerB.Visible = True
        End If
        ' Grows the form when the OK button's bottom edge is below the form's height. The
        ' non-client border (Height minus ClientSize.Height) and 15 pixels are added. For example,
        ' Top 200, Height 30 and a 40 border give 285.
        If Me.Height < (ButtonOK.Top + ButtonOK.Height) Then
            Me.Height = (ButtonOK.Top + ButtonOK.Height) + (Me.Height - Me.ClientSize.Height) + 15
        End If
        If Err.Number Then Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns True after showing a message when the folder is rejected, and False otherwise. Each
    ''' check runs only when its integer flag in the Bootstrap section is nonzero, and the first
    ''' failure ends the function. On Error Resume Next means a statement that throws is skipped and
    ''' checking goes on.
    ''' </summary>
    Private Function CheckInputErr() As Boolean

        Dim sCurVersion As String
        Dim sNewVersion As String
        Dim sSetName As String
        Dim sExeInitDir As String
        Dim sFileList() As String
        Dim aExtParamsList() As String
        Dim sExeName As String
        Dim sExeTitle As String
        Dim nCount As Integer
        Dim clsDb As New ClassHandleDatabase
        Dim sInstXmlPath As String
        On Error Resume Next
        sInstXmlPath = gsAppPath & "LpInst.xml"
        sExeName = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "ExeName")
        sExeTitle = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "ExeTitle")
        ' Requires the main executable to already exist in the chosen folder.
        If GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkExeName") Then
            If System.IO.File.Exists(TextDir.Text & sExeName) = False Then
                MsgBox("指定したフォルダには " & sExeTitle & " がインストールされていません。" & vbCrLf & _
                    "再度インストール先を設定してください。", MsgBoxStyle.Critical, gsAppTitle)
                ButtonDir.Focus()
                CheckInputErr = True
                Exit Function
            End If
        End If
        sNewVersion = GetXmlSettingStr(sInstXmlPath, "Bootstrap", "ExeVersion")
        If GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkExeYear") Then
            Select Case glInstModel
                ' The year check applies only to these glInstModel ranges. If File\LpSet.mdb is
                ' absent, the check is skipped.
                Case 10 To 99, 320 To 399, 415 To 499
                    If System.IO.File.Exists(TextDir.Text & "File\LpSet.mdb") Then
                        clsDb.ConnectionPath = TextDir.Text & "File\LpSet.mdb"
                        clsDb.ConnectionOpen("")
                        sSetName = clsDb.ExecuteScalarString("SELECT SetName FROM Environ WHERE ID=61;")
                        ' SetName for Environ ID 61 must begin with the year. With gnYear 2024,
                        ' "2024..." passes, while an empty value or "2023..." fails.
                        If sSetName = "" OrElse sSetName.StartsWith(gnYear.ToString) = False Then
                            MsgBox("指定したフォルダの " & sExeTitle & " はバージョンが違います。" & vbCrLf & _
                                "再度インストール先を設定して下さい。" & vbCrLf & vbCrLf & sSetName, MsgBoxStyle.Critical, gsAppTitle)
                            CheckInputErr = True
                            ' The connection is closed and disposed on both the failure path and
                            ' the success path.
                            clsDb.ConnectionClose("")
                            clsDb.ConnectionDispose()
                            Exit Function
                        End If
                        clsDb.ConnectionClose("")
                        clsDb.ConnectionDispose()
                    End If
            End Select
        End If
        If GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkExeVersion") Then
            sCurVersion = GetFileVersion(TextDir.Text & sExeName)
            ' Both versions get the same year prefix before comparison. For example, gnYear 2024
            ' and an installed version "1.2.3" compare as "2024.1.2.3". An equal or newer
            ' installed version means there is nothing to update.
            If GetVersionNumeric(CStr(ModuleMain.gnYear) & "." & sCurVersion) >= GetVersionNumeric(CStr(ModuleMain.gnYear) & "." & sNewVersion) Then
                MsgBox("指定したフォルダには既に新しいプログラムがインストールされています。" & vbCrLf & _
                        "アップデートする必要がありません。" & vbCrLf & vbCrLf & "既存のバージョン： " & sExeName & "  Ver." & sCurVersion, MsgBoxStyle.Critical, gsAppTitle)
                CheckInputErr = True
                Exit Function
            End If
        End If
        If GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkNumber") Then
            ' The flag's own value is what gets passed to CheckNumber.
            If CheckNumber(GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkNumber")) = False Then
                MsgBox("アップデート対象ではありません。", MsgBoxStyle.Critical, gsAppTitle)
                CheckInputErr = True
                Exit Function
            End If
        End If
        If GetXmlSettingInteger(sInstXmlPath, "Bootstrap", "ChkLoading") Then
            ' Scans File1 to File100 without stopping at an empty key, so gaps in the numbering
            ' are allowed.
            For nCount = 1 To 100
                Dim sFileEntry As String
                Dim sFilePath As String
                sFileEntry = GetXmlSettingStr(sInstXmlPath, "BootstrapFiles", "File" & nCount.ToString)
                If sFileEntry <> "" Then
                    sFileList = sFileEntry.Split(","c)
                    ' Padding to three elements lets fields 1 and 2 be read even when the entry
                    ' has fewer commas. Any fields past the third are dropped.
                    ReDim Preserve sFileList(2)
                    sFileList(1) = ToRealPath(sFileList(1))
                    If Len(sFileList(0)) > 0 Then
                        ' Entries with wildcards are skipped, since they name no single file to
                        ' test.
                        If InStr(sFileList(0), "*") = 0 Then
                            sFilePath = sFileList(1) & System.IO.Path.GetFileName(sFileList(0))
                            If System.IO.File.Exists(sFilePath) Then
                                If IsFilesUsing(sFilePath) Then
                                    MsgBox(sFilePath & " を現在使用中です。終了してから再度実行して下さい。", MsgBoxStyle.Critical, gsAppTitle)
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
        ' This second executable check uses the FileChk section's own directory, not the chosen
        ' folder. It runs only when that executable exists.
        sExeName = GetXmlSettingStr(sInstXmlPath, "FileChk", "ExeName")
        sExeInitDir = ToRealPath(GetXmlSettingStr(sInstXmlPath, "FileChk", "ExeInitDir"))
        sNewVersion = GetXmlSettingStr(sInstXmlPath, "FileChk", "ExeVersion")
        If System.IO.File.Exists(sExeInitDir & sExeName) Then
            If GetXmlSettingInteger(sInstXmlPath, "FileChk", "ChkExeVersion") Then
                sCurVersion = GetFileVersion(sExeInitDir & sExeName)
                If GetVersionNumeric(CStr(ModuleMain.gnYear) & "." & sCurVersion) >= GetVersionNumeric(CStr(ModuleMain.gnYear) & "." & sNewVersion) Then
                    MsgBox("指定したフォルダには既に新しいプログラムがインストールされています。" & vbCrLf & _
                            "アップデートする必要がありません。" & vbCrLf & vbCrLf & "既存のバージョン： " & sExeName & "  Ver." & sCurVersion, MsgBoxStyle.Critical, gsAppTitle)
                    CheckInputErr = True
                    Exit Function
                End If
            End If
        End If
        ' ファイルのダブルチェック
        For nCount = 1 To 100
            Dim sFileEntry As String
            sFileEntry = GetXmlSettingStr(sInstXmlPath, "BootstrapFiles", "File" & nCount.ToString)
            If sFileEntry <> "" Then
                sFileList = sFileEntry.Split(","c)
                ReDim Preserve sFileList(2)
                sFileList(1) = ToRealPath(sFileList(1))
                ' Every non-wildcard entry must have its source file beside the installer in
                ' gsAppPath, unless its action needs no source file.
                If Len(sFileList(0)) > 0 And InStr(sFileList(0), "*") = 0 Then
                    If System.IO.File.Exists(gsAppPath & System.IO.Path.GetFileName(sFileList(0))) = False Then
                        ' The third field may hold the action followed by ';'-separated
                        ' parameters, padded to four elements. Without a ';', the whole field is
                        ' the action.
                        If InStr(sFileList(2), ";") > 0 Then
                            aExtParamsList = Split(sFileList(2), ";")
                            ReDim Preserve aExtParamsList(3)
                        Else
                            ReDim aExtParamsList(0)
                            aExtParamsList(0) = sFileList(2)
                        End If
                        ' The comparison ignores case. Listed actions are accepted even when the
                        ' source file is missing, and any other value, including an empty one, is
                        ' an error.
                        Select Case UCase(aExtParamsList(0))
                            Case "TABLECOPY", "TABLECOPYVERSION"
                            Case "DELETE"
                            Case "RMDIR"
                            Case "REPAIRSHORTCUT"
                            Case "PUTXMLSETTING", "PUTXMLSETTING2"
                            Case "PUTINISETTING"
                            Case "BACKUPOLD"
                            Case "RESUMEOLDFILE"
                            Case Else
                                MsgBox(gsAppPath & System.IO.Path.GetFileName(sFileList(0)) & " が存在しません。", MsgBoxStyle.Critical, gsAppTitle)
                                CheckInputErr = True
                                Err.Clear()
                                Exit Function
                        End Select
                    End If
                End If
            End If
        Next
        If Err.Number Then Err.Clear()
    End Function

    Private Sub ButtonDir_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ButtonDir.Click
        On Error Resume Next
        Using FolderBrowse As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
            FolderBrowse.Description = fraPath.Text
            FolderBrowse.RootFolder = System.Environment.SpecialFolder.MyComputer
            Dim sDir As String
            ' DeleteYenMark is applied before Directory.Exists tests the path. A missing folder
            ' starts the browser at gsAppPath instead.
            sDir = DeleteYenMark(TextDir.Text)
            If System.IO.Directory.Exists(sDir) Then
                FolderBrowse.SelectedPath = sDir
            Else
                FolderBrowse.SelectedPath = gsAppPath
            End If
            FolderBrowse.ShowNewFolderButton = False
            If FolderBrowse.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                ' The picked path is stored as returned by the dialog. AddYenMark is applied
                ' later, when OK is clicked.
                TextDir.Text = FolderBrowse.SelectedPath
            End If
        End Using
        If Err.Number Then Err.Clear()
    End Sub

    Private Sub TextDir_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TextDir.Enter
        On Error Resume Next
        ' Selects the whole path on focus so typing replaces it.
        TextDir.SelectionStart = 0
        TextDir.SelectionLength = Len(TextDir.Text)
        If Err.Number Then Err.Clear()
    End Sub
End Class
End Namespace
