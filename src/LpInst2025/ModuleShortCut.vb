' Rebuilds Start menu program shortcuts from a comma-separated settings file, and can copy them to
' the desktop. RepairShortCut loads the records through GetFileInstList. Type 1 records create
' folders under the Programs folder. Type 2 records have their placeholders expanded by
' RepairShortCutReplaceFolder, then MakeShortCut writes the .lnk through the WScript.Shell COM
' object. MakeShortCutDesktop is a separate entry point that makes a desktop link only when none
' exists yet. Errors are swallowed throughout, so callers never learn that something failed.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace LpInst2025
    Module ModuleShortCut

        '// FileAbstract : Shell Link関連

        Private Structure ShellLinkStructure
            ''' <summary>
            ''' One parsed "ShellLink" line; fields are filled from columns 1 to 10 of the record,
            ''' in declaration order.
            ''' </summary>
            Public Shubetu As Integer                   '// 種別
            Public InstMode As Double                   '// インストールモード
            Public ServerInst As Byte                   '// [1]:Privateもインストールする。
            Public sFolderName As String                '// フォルダ名称
            Public sLinkName As String                  '// リンク名
            Public sLinkPath As String                  '// ファイル名
            Public sLinkArguments As String             '// パラメータ
            ''' <summary>
            ''' The parser always sets this to True rather than reading it from column 8.
            ''' </summary>
            Public bPrivate As Boolean                  '// True=Shortcutから実行生成
            Public sParent As String                    '// ShellExecute時の親ウィンドウタイトル（生成は、FindWindowを使用）
            ''' <summary>
            ''' Tested as bit flags by RepairShortCut: bit 1 creates the link, bit 2 copies it to
            ''' the desktop, so 3 does both.
            ''' </summary>
            Public Saki As Byte                         '// [1]用（0=対象外、1=生成、2=コピー、3=コピー＆生成）
        End Structure

        ''' <summary>
        ''' sInitPath is the settings file; its directory is also what replaces #InstPath# in link
        ''' targets and arguments.
        ''' </summary>
        Friend Sub RepairShortCut(ByVal sInitPath As String)
            ' The handler does nothing, so the first exception, such as a failed copy, silently
            ' abandons every remaining record.
            On Error GoTo ErrorHandler

            Dim FileInst() As ShellLinkStructure
            Dim sMakePath As String
            Dim sLinkName As String
            Dim sLinkPath As String
            Dim sCreatePath As String
            Dim sLinkArguments As String
            Dim ii As Integer

            If Not GetFileInstList(sInitPath, FileInst) Then
                Exit Sub
            End If

            ' Base for all folder names; passed through AddYenMark so record folder names can be
            ' concatenated directly.
            sMakePath = ModuleProc.AddYenMark(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Programs))

            ' Element 0 is the placeholder left by ReDim ShellLink(0), so records start at 1; an
            ' empty list gives UBound 0 and no iterations.
            For ii = 1 To UBound(FileInst)
                Select Case FileInst(ii).Shubetu
                    Case 1
                        ' RTrim drops trailing spaces in the folder column before the directory is
                        ' created.
                        sCreatePath = sMakePath & FileInst(ii).sFolderName
                        sCreatePath = ModuleProc.AddYenMark(RTrim(sCreatePath))

                        If Directory.Exists(sCreatePath) = False Then
                            Directory.CreateDirectory(sCreatePath)
                        End If
                    Case 2
                        ' Saki 1 or 3. The link is made only when the expanded target file
                        ' actually exists; otherwise the record is skipped without notice.
                        If (FileInst(ii).Saki And 1) = 1 Then
                            sLinkPath = RepairShortCutReplaceFolder(sInitPath, FileInst(ii).sLinkPath)
                            If File.Exists(sLinkPath) = True Then
                                sCreatePath = sMakePath & FileInst(ii).sFolderName
                                sLinkName = FileInst(ii).sLinkName
                                sLinkArguments = RepairShortCutReplaceFolder(sInitPath, FileInst(ii).sLinkArguments)

                                MakeShortCut(sCreatePath, sLinkName, sLinkPath, sLinkArguments)
                            End If
                        End If

                        ' Saki 2 or 3. The source path is built the same way MakeShortCut builds
                        ' its path, so with Saki 3 the link just written is the one copied. For
                        ' example, folder "App" and link "Tool" copy Programs\App\Tool.lnk to
                        ' Desktop\Tool.lnk.
                        If (FileInst(ii).Saki And 2) = 2 Then 'COPY
                            Dim currfile As String = sMakePath
                            currfile &= FileInst(ii).sFolderName
                            currfile = ModuleProc.AddYenMark(RTrim(currfile))
                            currfile = currfile & FileInst(ii).sLinkName & ".lnk"
                            Dim desktopfile As String = ModuleProc.AddYenMark(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))

                            '設定ファイルに記述されている場所に存在していれば
                            If File.Exists(currfile) Then
                                'デスクトップにも存在していれば一旦削除(上書き対応)
                                If File.Exists(desktopfile & FileInst(ii).sLinkName & ".lnk") Then
                                    ' File.Copy is called without overwrite and would throw on an
                                    ' existing file, sending control to ErrorHandler; deleting
                                    ' first avoids that.
                                    File.Delete(desktopfile & FileInst(ii).sLinkName & ".lnk")
                                End If
                                'デスクトップにコピー
                                File.Copy(currfile, desktopfile & FileInst(ii).sLinkName & ".lnk")
                            End If

                        End If

                    Case Else
                End Select
            Next

            Exit Sub

ErrorHandler:

        End Sub

        '*********************************************************************************
        '//  機能        : デスクトップにショートカットを作る
        '//  返り値      : なし

        ' INSTALLATION MODULE
        '*********************************************************************************
        Friend Sub MakeShortCutDesktop(ByVal sTargetPath As String, ByVal sLinkName As String)
            ' Any failure is ignored and cleared below; the caller gets no result.
            On Error Resume Next

            Dim sMakePath As String
            Dim sCreatePath As String

            sCreatePath = ModuleProc.AddYenMark(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))

            ' An existing desktop link is left untouched, unlike MakeShortCut, which replaces
            ' links at its own path.
            If File.Exists(sCreatePath & sLinkName & ".lnk") = False Then
                If File.Exists(sTargetPath) = True Then
                    MakeShortCut(sCreatePath, sLinkName, sTargetPath)
                End If
            End If

            If Err.Number <> 0 Then
                Err.Clear()
            End If
        End Sub

        '*********************************************************************************
        '//  機能        : ショートカットを作る
        '//  返り値      : なし
        '*********************************************************************************
        Private Sub MakeShortCut(ByVal sMakePath As String, ByVal sLinkName As String, ByVal sLinkPath As String, Optional ByVal sLinkArguments As String = "")
            ' Under Resume Next a failing step does not stop later steps; for example, if
            ' CreateObject fails, the property sets and Save also fail quietly.
            On Error Resume Next

            Dim objShell As Object
            Dim objLink As Object
            Dim sCreatePath As String


            ' The link file is always named after sLinkName with ".lnk" inside sMakePath.
            sCreatePath = ModuleProc.AddYenMark(sMakePath) & sLinkName & ".lnk"
            ' The old link is removed so each call produces a replacement rather than keeping a
            ' stale file.
            If File.Exists(sCreatePath) = True Then
                File.Delete(sCreatePath)
            End If

            ' This creates the Windows Script Host shell object by its ProgId and uses late binding.
            objShell = CreateObject("WScript.Shell")
            objLink = objShell.CreateShortcut(sCreatePath)
            With objLink
                .TargetPath = sLinkPath
                .Arguments = sLinkArguments
                ' Uses the first icon (index 0) of the target file itself.
                .IconLocation = sLinkPath & ",0"
                .Description = sLinkName
                ' The working directory is the folder that contains the target.
                .WorkingDirectory = Path.GetDirectoryName(sLinkPath)

                .Save()
            End With
            ' Releases both COM objects as soon as the link is saved.
            Marshal.FinalReleaseComObject(objLink)
            Marshal.FinalReleaseComObject(objShell)

            If Err.Number <> 0 Then
                Err.Clear()
                Exit Sub
            End If

        End Sub

        '*********************************************************************************
        '//☆   機能        : インストールファイル一覧取得
        '//  返り値      : True=存在する、False=存在しない
        '//  機能説明    : インストールファイル一覧を取得する

        ' INSTALLATION MODULE
        '*********************************************************************************
        Private Function GetFileInstList(ByVal sInitPath As String, ByRef ShellLink() As ShellLinkStructure) As Boolean

            ' Conversion or I/O errors do not abort parsing; the failing statement is skipped and
            ' the loop goes on.
            On Error Resume Next

            Dim sRecord As String
            Dim sSplit() As String
            Dim Fno As Integer
            Dim ShellLinkIdx As Integer

            '// スタート　
            ReDim ShellLink(0)
            If File.Exists(sInitPath) = True Then
                ' FreeFile supplies an unused VB file number for FileOpen/LineInput/FileClose.
                Fno = FreeFile()
                FileOpen(Fno, sInitPath, OpenMode.Input)

                Do While Not EOF(Fno)
                    sRecord = LineInput(Fno)
                    ' Everything from the first apostrophe is treated as a comment, so no field
                    ' value can contain an apostrophe.
                    If sRecord.IndexOf("'") > -1 Then
                        sRecord = sRecord.Substring(0, sRecord.IndexOf("'"))
                        sRecord = sRecord.TrimEnd()
                    End If
                    If sRecord.Length <= 0 Then Continue Do

                    ' Plain comma split with no quoting, so values cannot contain commas either.
                    sSplit = sRecord.Split(","c)

                    ' Only records whose first field is exactly "ShellLink" (case-sensitive) are
                    ' used; all other lines are ignored.
                    Select Case sSplit(0)
                        Case "ShellLink"
                            ' The slot is added even when the field count is wrong, leaving a
                            ' default entry with Shubetu 0, which RepairShortCut's Case Else
                            ' ignores.
                            ShellLinkIdx += 1
                            ReDim Preserve ShellLink(ShellLinkIdx)
                            ' Exactly 11 fields are required, e.g.
                            ' "ShellLink,2,0,0,App,Tool,#InstPath#tool.exe,,0,,3"; column 8 is
                            ' never read.
                            If sSplit.Length = 11 Then
                                ' A non-numeric value leaves the field at its default, because
                                ' Resume Next skips the failed assignment.
                                ShellLink(ShellLinkIdx).Shubetu = CInt(sSplit(1))
                                ShellLink(ShellLinkIdx).InstMode = CDbl(sSplit(2))
                                ShellLink(ShellLinkIdx).ServerInst = CByte(sSplit(3))
                                ShellLink(ShellLinkIdx).sFolderName = sSplit(4)
                                ShellLink(ShellLinkIdx).sLinkName = sSplit(5)
                                ShellLink(ShellLinkIdx).sLinkPath = sSplit(6)
                                ShellLink(ShellLinkIdx).sLinkArguments = sSplit(7)
                                ShellLink(ShellLinkIdx).bPrivate = True
                                ShellLink(ShellLinkIdx).sParent = sSplit(9)
                                ShellLink(ShellLinkIdx).Saki = CByte(sSplit(10))
                            End If
                        Case Else
                    End Select
                Loop

                FileClose(Fno)
                ' True means only that the file was found and read; the list may still be empty.
                GetFileInstList = True
            Else
                GetFileInstList = False
            End If

            If Err.Number <> 0 Then
                Err.Clear()
            End If

        End Function

        '*********************************************************************************
        '//☆   機能        : パス置き換え
        ' INSTALLATION MODULE
        '*********************************************************************************
        Private Function RepairShortCutReplaceFolder(ByVal sInitPath As String, ByVal sPath As String) As String
            On Error Resume Next

            ' Replaced with the settings file's directory after AddYenMark. For example, with
            ' sInitPath C:\Inst\setup.ini, "#InstPath#tool.exe" starts with the directory C:\Inst.
            ' The match is case-sensitive because InStr and Replace use binary comparison by
            ' default.
            If InStr(sPath, "#InstPath#") <> 0 Then
                sPath = Replace(sPath, "#InstPath#", ModuleProc.AddYenMark(Path.GetDirectoryName(sInitPath)))
            End If

            If InStr(sPath, "#WinPath#") <> 0 Then
                ' #WinPath# takes whatever ModuleProc.GetPathWindows returns; both placeholders
                ' may appear in one value.
                sPath = Replace(sPath, "#WinPath#", ModuleProc.GetPathWindows())
            End If

            ' Text without placeholders is returned unchanged.
            Return sPath
        End Function


    End Module
End Namespace
