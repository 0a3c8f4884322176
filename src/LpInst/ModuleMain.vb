' Installs or updates files and databases for one product, driven by the settings in LpInst.xml.
' Main finds the settings folder (the first command-line token, or the exe folder, or its TEST
' subfolder). It turns the model number into a product code, finds the install folder from the
' per-product XML or from legacy INI files, and picks interactive or silent mode. ProcUpdate then
' works through numbered BootstrapFiles entries, passing each to ProcInstall, runs the numbered
' Function entries marked AFTER, stamps the version, makes a shortcut and shows the result on
' DialogWait. The globals filled in by Main must be set before ProcUpdate runs.
Option Compare Binary
Option Explicit On
Option Strict On

Namespace LpInst
Module ModuleMain

#Region "メンバー定数"

#End Region

#Region "メンバー変数"
    Friend gsAppTitle As String
    ''' <summary>
    ''' Folder that holds LpInst.xml and the source files. Every relative source name in ProcInstall
    ''' is resolved against it.
    ''' </summary>
    Friend gsAppPath As String
    ''' <summary>
    ''' Install folder with a trailing separator, or empty when none was found. ProcUpdate does
    ''' nothing while it is empty.
    ''' </summary>
    Friend gsTargetPath As String
    ''' <summary>
    ''' Product code from glInstModel. It is combined with gnYear into XML and INI section names,
    ''' such as "CL" &amp; 2020.
    ''' </summary>
    Friend gsAppType As String
    Friend gnYear As Integer
    ''' <summary>
    ''' Model number from Bootstrap/InstModel. Its range picks gsAppType and which legacy INI file
    ''' and section hold the install path.
    ''' </summary>
    Friend glInstModel As Integer
    ''' <summary>
    ''' Timestamp set once per run. It is added to .old backup names, so two backups of one file in
    ''' the same minute share a name and the second replaces the first.
    ''' </summary>
    Friend gsToday As String
    ''' <summary>
    ''' Shared data folder, ending in "LandPlan\", where the per-product XML and the legacy INI
    ''' files are looked up.
    ''' </summary>
    Friend gsCommonAppDataPath As String

    ''' <summary>
    ''' True unless the installed exe exists and the recorded update day is today. In that case Main
    ''' runs the update without asking for a folder.
    ''' </summary>
    Friend gbExecStandalone As Boolean
    Friend gbUpdateServer As Boolean

    Friend DialogTargetPath As New FormTargetPath
    Friend gclsHandleDao As New LpHandleDao.ClassHandleDao
#End Region

#Region "Main処理"
    ''' <summary>
    ''' Created in Main before ProcUpdate runs. ProcUpdate and ProcInstall write its Message1 and
    ''' Message2, so it must exist first.
    ''' </summary>
    Friend DialogWait As FormWait

    ''' <summary>
    ''' アプリケーションエントリーポイント
    ''' </summary>
    Friend Sub Main()

        ' A failing step falls through to the next one, and any error left over is cleared at the
        ' end. A missing file or a bad setting does not stop startup.
        On Error Resume Next

        Dim sCommand() As String
        Dim sInstIniFile As String
        Dim sUpdateDay As String
        Dim sAppIniFile As String

        ' A command line overrides the exe folder. Only the first element from GetCommandArray is
        ' used, as the settings folder.
        If Len(Command) > 0 Then
            '初期起動フォルダのセット
            sCommand = GetCommandArray(Command)
            gsAppPath = sCommand(0)
            sCommand = Nothing
        Else
            '初期起動フォルダのセット
            gsAppPath = My.Application.Info.DirectoryPath
        End If
        ' Later joins such as gsAppPath & "_Test" and gsAppPath & "TEST\" assume the folder ends
        ' with a separator.
        gsAppPath = AddYenMark(gsAppPath)

        'テストフォルダか？
        If System.IO.File.Exists(gsAppPath & "_Test") Then
            gsAppPath &= "TEST\"
        End If


        sInstIniFile = gsAppPath & "LpInst.xml"

        gnYear = GetXmlSettingInteger(sInstIniFile, "Bootstrap", "ExeYear")
        glInstModel = GetXmlSettingInteger(sInstIniFile, "Bootstrap", "InstModel")
        gsAppTitle = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispDlgCaption")

        'アプリケーションタイプをセット
        Select Case glInstModel
            Case 0 To 99
                gsAppType = "ML"
            Case 100 To 199
                gsAppType = "KL"
            Case 300 To 399
                gsAppType = "CL"
            Case Else
                gsAppType = "GA"
        End Select

        gsCommonAppDataPath = AddYenMark(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)) & "LandPlan\"

        'アプリケーションフォルダから指定があるかどうか
        sUpdateDay = ""
        gsTargetPath = ""
        ' Model 320 with year 2020, for example, reads LpCL2000.xml and section CL2020.
        If System.IO.File.Exists(gsCommonAppDataPath & "Lp" & gsAppType & "2000.xml") Then
            sAppIniFile = gsCommonAppDataPath & "Lp" & gsAppType & "2000.xml"

            Dim sTargetPath As String = GetXmlSettingStr(sAppIniFile, gsAppType & CStr(gnYear), "InstPath")
            ' A stored InstPath counts only if the folder still exists. Otherwise gsTargetPath
            ' stays empty and the legacy lookup below runs.
            If System.IO.Directory.Exists(sTargetPath) Then
                gsTargetPath = AddYenMark(sTargetPath)
            End If

            ' UpdateDay is read even when InstPath was rejected, so it can still switch off
            ' standalone mode once a folder is found another way.
            sUpdateDay = GetXmlSettingStr(sAppIniFile, gsAppType & CStr(gnYear), "UpdateDay")

        End If

        'インストールパスを取得する
        If gsTargetPath = "" Then
            ' The fallback may return Nothing. VB string comparison treats Nothing as "", so the
            ' empty checks below still hold.
            gsTargetPath = GetInstDirIniFile()
        End If

        ' UpdateDate.ini under the install folder is used only when the per-product XML gave no
        ' UpdateDay.
        If sUpdateDay = "" Then
            If System.IO.File.Exists(gsTargetPath & "Update\UpdateDate.ini") Then
                Dim clsIniFile As New ClassHandleIniFile
                clsIniFile.FileName = gsTargetPath & "Update\UpdateDate.ini"
                clsIniFile.Section = gsAppType & CStr(gnYear)
                sUpdateDay = clsIniFile.GetString("UpdateDay")
                clsIniFile = Nothing
            End If
        End If

        gsToday = FormatDate(Now(), "yyyyMMddHHmm")

        'コマンドライン起動か？
        gbExecStandalone = True
        If gsTargetPath <> "" Then
            If sUpdateDay <> "" Then
                Dim sExeName As String = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeName")

                If System.IO.File.Exists(gsTargetPath & sExeName) Then
                    ' DateDiff by Day counts calendar-day boundaries and ignores the clock time.
                    ' An update day of 23:59 yesterday gives −1 and keeps standalone mode on.
                    If DateDiff(DateInterval.Day, Now(), CDate(sUpdateDay)) = 0 Then
                        gbExecStandalone = False
                    End If
                End If
            End If
        End If


        'アップデート待機ダイアログ表示
        DialogWait = New FormWait

        ' In standalone mode the user confirms the folder first, and Cancel skips the update. The
        ' wait dialog shows modeless while ProcUpdate works. It is then hidden and shown again
        ' modally so the final message stays up until the user closes it.
        If gbExecStandalone Then
            Using frmTargetPath As New FormTargetPath
                If frmTargetPath.ShowDialog = DialogResult.OK Then
                    DialogWait.Show()
                    '始動サブルーチン
                    ProcUpdate(False)
                    DialogWait.Hide()

                    DialogWait.ShowDialog()

                End If
            End Using

        Else

            ' In silent mode the dialog stays modeless and is closed straight after ProcUpdate
            ' returns, so the final message does not wait for the user.
            DialogWait.Show()

            '始動サブルーチン
            ProcUpdate(True)


        End If

        ' The wait dialog is closed and disposed on every path, including a cancelled folder
        ' dialog.
        DialogWait.Close()
        DialogWait.Dispose()

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub
#End Region

#Region "その他関数"

    ''' <summary>
    ''' インストールディレクトリの取得
    ''' </summary>
    Private Function GetInstDirIniFile() As String

        ' Lookup failures leave the path empty instead of raising, and Main treats an empty result
        ' as "no install folder".
        On Error Resume Next

        Dim clsIniFile As ClassHandleIniFile
        Dim sKey As String = ""
        Dim sValue As String = ""
        Dim sInstPath As String = ""

        Select Case glInstModel
            ' Only models 10–99 and 320–399 consult the shared LandPlan.Ini. All other models go
            ' straight to their per-product INI below.
            Case 10 To 99, 320 To 399

                '2018年以降はclWriteIniFileはテーブル管理に移行
                '旧バージョンのLandPlan.Iniと新バージョンのフォーマットが異なる為、読込方法を変更する

                If System.IO.File.Exists(gsCommonAppDataPath & "LandPlan.Ini") Then
                    ' File number 1 is fixed. Each pass reads two delimited fields as a key and a
                    ' value, so a line such as EXEPATH "C:\Dir\" yields the key and the unquoted
                    ' path.
                    FileOpen(1, gsCommonAppDataPath & "LandPlan.Ini", OpenMode.Input)
                    Do Until EOF(1)
                        Input(1, sKey)
                        Input(1, sValue)
                        ' A version that does not start with gnYear throws away any path found so
                        ' far and stops reading. With year 2020, a value of "2019,…" returns
                        ' nothing from this file. A key that starts with the year lets reading go
                        ' on.
                        If sKey.ToUpper().StartsWith("EXEVERSION") Then
                            If Not sValue.StartsWith(gnYear.ToString()) Then
                                '現在起動中のプログラムのバージョンが一致しかない場合、強制的に関連パスを無効化する
                                sInstPath = ""
                                Exit Do
                            End If
                        End If
                        ' Every EXEPATH whose folder exists replaces the previous one, so the last
                        ' valid entry before the end of the file, or before a mismatched version,
                        ' wins.
                        If sKey.ToUpper().StartsWith("EXEPATH") Then
                            If System.IO.Directory.Exists(DeleteYenMark(sValue)) Then
                                '下記の書式となっていることが前提
                                'EXEPATH      "C:\Program Files\EldeBex\ML2000\"
                                sInstPath = sValue
                            End If
                        End If
                    Loop
                    FileClose(1)
                End If

        End Select

        If ThatsNull(sInstPath) = "" Then
            Dim sIniName As String = ""
            Dim sSection As String = ""

            ' This table gives the INI file and section for each model. 100 reads KL99 from
            ' LpKL99.ini and 101–199 read KL2000. 405 gives GA2000, 412 gives GA2008 and 420 gives
            ' GA2015. Models 600, 700 and unlisted ones leave the name empty.
            Select Case glInstModel
                Case 0 To 99
                    sIniName = "LpML2000.ini"
                    sSection = "ML" & CStr(gnYear)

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
                    sSection = "CL" & CStr(gnYear)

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
            End Select

            ' With an empty INI name the path is just the folder, which File.Exists reports as
            ' false, so nothing is read.
            If System.IO.File.Exists(gsCommonAppDataPath & sIniName) Then
                clsIniFile = New ClassHandleIniFile
                clsIniFile.FileName = gsCommonAppDataPath & sIniName
                clsIniFile.Section = sSection
                sInstPath = clsIniFile.GetString("InstPath")
                clsIniFile = Nothing
            End If

        End If

        ' When no path is found the return value is never assigned and stays Nothing.
        If sInstPath <> "" Then
            GetInstDirIniFile = AddYenMark(sInstPath)
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function
#End Region

#Region "更新処理"
    ''' <summary>
    ''' Makes three passes. File entries go through ProcInstall, named update routines come from
    ''' Function entries, and then version and shortcut are written. Error text from ProcInstall is
    ''' gathered in sReturn, and whether it is empty decides the final message.
    ''' </summary>
    Friend Sub ProcUpdate(bExecStandalone As Boolean)

        On Error Resume Next

        Dim sReturn As String = ""
        Dim clsDb As New ClassHandleDatabase

        ' With no install folder, the dialog messages are not set and the OK button is not
        ' enabled.
        If Len(gsTargetPath) = 0 Then Exit Sub

        Dim sAryVal() As String
        Dim sSql As String
        Dim sMessage As String
        Dim sInstIniFile As String = gsAppPath & "LpInst.xml"

        DialogWait.Message2 = ""

        'インストール・アップデート処理
        For lLoop As Integer = 1 To 100
            Dim sList As String = GetXmlSettingStr(sInstIniFile, "BootstrapFiles", "File" & lLoop.ToString())
            If sList <> "" Then
                sAryVal = sList.Split(","c)
                sAryVal(1) = ToRealPath(sAryVal(1))

                ' Fields after the third are joined back on, because the option may contain
                ' commas. "a.mdb,X,TABLE;T1;A,B" splits into four parts, and the option becomes
                ' "TABLE;T1;A,B" again.
                If sAryVal.GetUpperBound(0) > 2 Then
                    For k As Integer = 3 To sAryVal.GetUpperBound(0)
                        sAryVal(2) &= "," & sAryVal(k)
                    Next
                End If

                ' The option is passed twice: upper-cased for matching, and with its original case
                ' for PUTXMLSETTING, which writes the values as given.
                sReturn &= ProcInstall(sAryVal(0), sAryVal(1), UCase(sAryVal(2)), sAryVal(2))

            End If
        Next lLoop

        'MATキック処理
        For lLoop As Integer = 1 To 100
            Dim sList As String = GetXmlSettingStr(sInstIniFile, "Function", "Function" & lLoop.ToString())
            If sList <> "" Then
                sAryVal = sList.Split(","c)
                ReDim Preserve sAryVal(3)
                If UCase(sAryVal(1)) = "AFTER" Then
                    DialogWait.Message2 = sAryVal(2)

                    ' Option Compare Binary makes these name matches case-sensitive. An unknown
                    ' name is silently ignored while its message stays on the dialog.
                    Select Case sAryVal(0)

                        'CL用前処理
                        Case "Update2018CriH3011"
                            Call Update2018CriH3011()
                        Case "Update2018ValH3011"
                            Call Update2018ValH3011()
                        Case "Update2018ExpH3011"
                            Call Update2018ExpH3011()
                        Case "Update2018SetH3011"
                            Call Update2018SetH3011()

                        Case "Update2018CriH3103"
                            Call Update2018CriH3103()

                        Case "Update2018CriInsertKB"
                            ' The fourth field of the entry is the numeric argument.
                            Call Update2018CriInsertKB(ThatsNullInt(sAryVal(3)))

                        Case "Update2018CriH3104"
                            Call Update2018CriH3104()

                        Case "Update2018ExpH3104A"
                            Call Update2018ExpH3104A()

                        Case "Update2018ExpH3104B"
                            Call Update2018ExpH3104B()

                        Case "Update2018LandSettingH3104"
                            Call Update2018LandSettingH3104()

                        Case "Update2019ValR0108"
                            Call Update2019ValR0108()
                        Case "Update2019ExpR0108"
                            Call Update2019ExpR0108()
                        Case "Update2019SetR0108"
                            Call Update2019SetR0108()
                        Case "Update2019SetR0109"
                            Call Update2019SetR0109()
                        Case "Update2019ValR0109"
                            Call Update2019ValR0109()

                        Case "Update2019CriR0111"
                            Call Update2019CriR0111()
                        Case "Update2019ExpR0111"
                            Call Update2019ExpR0111()
                        Case "Update2019ValR0111"
                            Call Update2019ValR0111()

                        Case "Update2019CopyCriValR0110"
                            Call Update2019CopyCriValR0110(ThatsNull(sAryVal(3)))

                        Case "Update2019CriR0203"
                            Call Update2019CriR0203()
                        Case "Update2019ValR0203"
                            Call Update2019ValR0203()

                        Case "Update2019CriR0204"
                            Call Update2019CriR0204()

                        Case "Update2020CriR0208"
                            Call Update2020CriR0208()

                        Case "Update2020SetR0210"
                            Call Update2020SetR0210()
                        Case "Update2020ExpR0210"
                            Call Update2020ExpR0210()
                        Case "Update2020CopyCriValR0210"
                            Call Update2020CopyCriValR0210(ThatsNull(sAryVal(3)))

                        Case "Update2020CriR0211"
                            Call Update2020CriR0211()

                        Case "Update2020ExpR0211"
                            Call Update2020ExpR0211()

                        Case "Update2020ValR0211"
                            Call Update2020ValR0211()

                        Case "Update2020ValR0301"
                            Call Update2020ValR0301()

                        Case "Update2020CriR0302"
                            Call Update2020CriR0302()

                        Case "Update2020CriR0303"
                            ' The same routine is reached with argument 0 here and with 1 through
                            ' the "_1" name below.
                            Call Update2020CriR0303(0)
                        Case "Update2020CriR0303B"
                            Call Update2020CriR0303B()
                        Case "Update2020CriR0303_1"
                            Call Update2020CriR0303(1)

                        Case "Update2020ExpR0304B"
                            Call Update2020ExpR0304B()

                        'G3以降固有
                        Case "UpdateGarden3MastaH2912"
                            Call ModuleFunctionG.UpdateGarden3MastaH2912()

                        Case "UpdateGarden3SetH2912"
                            Call ModuleFunctionG.UpdateGarden3SetH2912()

                        Case "UpdateGarden3MitDeleteRecodeH3004"
                            Call ModuleFunctionG.UpdateGarden3MitDeleteRecodeH3004()

                        Case "ResetSetEnvironStartDirectory"
                            Call ModuleFunctionEtc.ResetSetEnvironStartDirectory()

                        Case "UpdateCover_114Ryokuken"
                            Call ModuleFunctionEtc.UpdateCover_114Meltero()

                        Case "UpdateCover_114Ryokuken2"
                            Call ModuleFunctionEtc.UpdateCover_114Meltero2()

                    End Select
                End If
            End If
        Next lLoop

        DialogWait.Message2 = "バージョン情報を更新中..."

        ' The model ranges match those that read LandPlan.Ini. Row ID 61 of Environ gets
        ' "year,ExeVersion". Single quotes are doubled to keep the SQL literal whole, so version
        ' 1'2 with year 2020 stores 2020,1'2.
        Select Case glInstModel
            Case 10 To 99, 320 To 399
                If System.IO.File.Exists(gsTargetPath & "File\LpSet.mdb") Then
                    sSql = ""
                    sSql &= "UPDATE Environ "
                    sSql &= "SET SetName='" & CStr(gnYear) & "," & Replace(GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeVersion"), "'", "''") & "' "
                    sSql &= "WHERE ID=61;"

                    clsDb.ConnectionPath = gsTargetPath & "File\LpSet.mdb"
                    clsDb.ConnectionOpen("")
                    clsDb.Execute(sSql)
                    clsDb.ConnectionClose("")
                    clsDb.ConnectionDispose()
                End If
        End Select

        'ショートカットの作成
        If Len(GetXmlSettingStr(sInstIniFile, "Bootstrap", "ShortCut")) <> 0 Then
            Dim sTarget As String
            Dim sShortcut As String
            Dim sDesc As String

            DialogWait.Message2 = "ショートカットを作成中..."
            sTarget = gsTargetPath & GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeName")
            sShortcut = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ShortCut")
            sDesc = GetXmlSettingStr(sInstIniFile, "Bootstrap", "ExeTitle")
            ClassHandleNativeMethodsFile.MakeShortCut(sTarget, sShortcut, sDesc)

        End If

        ' The XML can override both final messages, and built-in texts are the fallback. On
        ' failure Message2 lists every failed entry that ProcInstall reported.
        If Len(sReturn) = 0 Then
            sMessage = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispEndMsg")
            If Len(sMessage) = 0 Then
                sMessage = "アップデートが完了しました。"
            End If
            DialogWait.Message1 = sMessage
            DialogWait.Message2 = ""
        Else
            sMessage = GetXmlSettingStr(sInstIniFile, "Bootstrap", "DispEndErrMsg")
            If Len(sMessage) = 0 Then
                sMessage = "アップデート時にエラーが発生しました。"
            End If
            DialogWait.Message1 = sMessage
            DialogWait.Message2 = sReturn

        End If

        ' The OK button is enabled only once the final messages are in place.
        DialogWait.ButtonOKEnabled = True
        DialogWait.Refresh()

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Sub


    ''' <summary>
    ''' Takes the text after the first "=" and splits it on commas, so "File1=a,b" gives {"a","b"}.
    ''' With no "=", InStr gives 0 and the whole line is split.
    ''' </summary>
    Private Sub GetIniLineToValue(ByRef sLine As String, ByRef sValue() As String)

        Dim nPos As Integer
        Dim sValueList As String

        nPos = InStr(sLine, "=")
        sValueList = Right(sLine, Len(sLine) - nPos)
        sValue = Split(sValueList, ",")

    End Sub

    ''' <summary>
    ''' Carries out one BootstrapFiles entry and returns empty text on success, or a block naming
    ''' the file, error number and description. An empty source name means the entry only ensures
    ''' that the folder exists.
    ''' </summary>
    Private Function ProcInstall(ByRef sName As String, ByRef sDir As String, ByRef sOption As String, ByRef sOption2 As String) As String

        On Error Resume Next

        ProcInstall = ""
        Dim clsDbD As New ClassHandleDatabase
        Dim clsDbS As New ClassHandleDatabase

        If Len(sName) = 0 Then
            If Not System.IO.Directory.Exists(sDir) Then
                MkDir(sDir)
            End If
        Else
            Dim sTable() As String
            ReDim sTable(0)
            ' An option such as "TABLE;T1;A;B" splits into kind, table and two more arguments. It
            ' is padded to four parts so that missing ones read as Nothing, and sOption keeps only
            ' the kind for the Select below.
            If InStr(sOption, ";") > 0 Then
                sTable = Split(sOption, ";")
                ReDim Preserve sTable(3)
                sOption = sTable(0)
            End If

            Select Case UCase(sOption)
                ' Copies the source next to the target as Temp.mdb, replacing any older Temp.mdb.
                ' It then moves the OpenChk table into the target database with the same file
                ' name, and deletes the temp copy.
                Case "TABLE(OPENCHK)"
                    DialogWait.Message2 = "OpenChkテーブルを更新中..."

                    If System.IO.File.Exists(sDir & "Temp.mdb") Then
                        System.IO.File.Delete(sDir & "Temp.mdb")
                    End If
                    FileCopy(gsAppPath & sName, sDir & "Temp.mdb")

                    clsDbD.ConnectionPath = sDir & System.IO.Path.GetFileName(sName)
                    clsDbD.ConnectionOpen("")

                    clsDbS.ConnectionPath = sDir & "Temp.mdb"
                    clsDbS.ConnectionOpen("")

                    CopyTable2(clsDbS, clsDbD, "OpenChk", "", "")

                    clsDbD.ConnectionClose("")
                    clsDbD.ConnectionDispose()

                    clsDbS.ConnectionClose("")
                    clsDbS.ConnectionDispose()

                    Kill(sDir & "Temp.mdb")

                ' Same steps as above, but the table and the two extra CopyTable2 arguments come
                ' from the option's parts.
                Case "TABLE"
                    DialogWait.Message2 = sTable(1) & "テーブルを更新中..."

                    If System.IO.File.Exists(sDir & "Temp.mdb") Then
                        System.IO.File.Delete(sDir & "Temp.mdb")
                    End If
                    FileCopy(gsAppPath & sName, sDir & "Temp.mdb")

                    clsDbD.ConnectionPath = sDir & System.IO.Path.GetFileName(sName)
                    clsDbD.ConnectionOpen("")

                    clsDbS.ConnectionPath = sDir & "Temp.mdb"
                    clsDbS.ConnectionOpen("")

                    CopyTable2(clsDbS, clsDbD, sTable(1), sTable(2), sTable(3))

                    clsDbD.ConnectionClose("")
                    clsDbD.ConnectionDispose()

                    clsDbS.ConnectionClose("")
                    clsDbS.ConnectionDispose()

                    Kill(sDir & "Temp.mdb")

                ' The source is always LpSource.mdb in the settings folder. The destination is
                ' sDir & sName, so here the name is taken relative to the target folder, not
                ' reduced to its file name.
                Case "TABLECOPY"
                    DialogWait.Message2 = sTable(1) & "テーブルを更新中..."
                    clsDbD.ConnectionPath = sDir & sName
                    clsDbD.ConnectionOpen("")

                    clsDbS.ConnectionPath = gsAppPath & "LpSource.mdb"
                    clsDbS.ConnectionOpen("")

                    CopyTable2(clsDbS, clsDbD, sTable(1), sTable(2), sTable(3))

                    clsDbD.ConnectionClose("")
                    clsDbD.ConnectionDispose()

                    clsDbS.ConnectionClose("")
                    clsDbS.ConnectionDispose()

                ' The fourth option part carries pipe-separated sub-options that
                ' CopyTableBeforeCheckVersion unpacks.
                Case "TABLECOPYVERSION"
                    DialogWait.Message2 = sTable(1) & "テーブルを更新中..."
                    CopyTableBeforeCheckVersion(sDir & sName, sTable)

                ' Copies the file without moving it. The stem ends at the first dot, so
                ' "Lp.Set.mdb" is backed up as "Lp" & gsToday & ".old", and an existing backup of
                ' that name is deleted first.
                Case "BACKUPOLD"

                    Dim sFileName As String
                    Dim sOldName As String
                    Dim nDotPos As Integer

                    DialogWait.Message2 = "ファイルコピー中..."

                    sFileName = System.IO.Path.GetFileName(sName)

                    nDotPos = InStr(sFileName, ".")
                    If nDotPos <= 0 Then
                        sOldName = sFileName & gsToday & ".old"
                    Else
                        sOldName = Left(sFileName, nDotPos - 1) & gsToday & ".old"
                    End If

                    If System.IO.File.Exists(sDir & sOldName) Then
                        Kill(sDir & sOldName)
                    End If

                    If System.IO.File.Exists(sDir & sFileName) Then
                        FileCopy(sDir & sFileName, sDir & sOldName)
                    End If

                Case "DELETE"
                    If System.IO.File.Exists(sDir & System.IO.Path.GetFileName(sName)) Then
                        DialogWait.Message2 = System.IO.Path.GetFileName(sName) & "を削除中..."
                        Kill(sDir & System.IO.Path.GetFileName(sName))
                    End If

                ' Removes the whole target folder through MultiRmDir, and the source name is not
                ' used.
                Case "RMDIR"
                    DialogWait.Message2 = sDir & "を削除中..."
                    MultiRmDir(sDir)

                Case "REPAIRSHORTCUT"
                    ClassHandleNativeMethodsFile.RepairShortCut(sDir & System.IO.Path.GetFileName(sName))

                ' The option is split again from its original-case form, so the section, key and
                ' value reach LandSetting.xml in the install folder without being upper-cased.
                Case "PUTXMLSETTING"

                    If InStr(sOption2, ";") > 0 Then
                        sTable = Split(sOption2, ";")
                        ReDim Preserve sTable(3)
                    End If

                    PutXmlSetting(gsTargetPath & "LandSetting.xml", sTable(1), sTable(2), sTable(3))


                Case Else

                    ' A "*" in the source name sends the entry to MultiFileCopy. Subfolders are
                    ' included only when the option is FILECOPYSUBDIR.
                    If InStr(sName, "*") > 0 Then
                        MultiFileCopy(gsAppPath & sName, sDir, UCase(sOption) = "FILECOPYSUBDIR", True, "")

                    Else
                        DialogWait.Message2 = System.IO.Path.GetFileName(sName) & "をインストール中..."
                        Dim sFileName As String
                        Dim sOldName As String
                        Dim nDotPos As Integer
                        Dim bCopy As Boolean
                        Dim sFileVersion As String

                        sFileName = System.IO.Path.GetFileName(sName)

                        ' The copy runs by default, and the options change it. SAVEOLD renames the
                        ' current file to .old, NOTOVERWRITE copies only when the file is absent,
                        ' ISEXISTOVERWRITE only when it is present, and EXECHECKVERSION skips the
                        ' copy when the installed version is at least the one after ";".
                        bCopy = True
                        Select Case UCase(sOption)
                            Case "SAVEOLD"

                                nDotPos = InStr(sFileName, ".")
                                If nDotPos <= 0 Then
                                    sOldName = sFileName & gsToday & ".old"
                                Else
                                    sOldName = Left(sFileName, nDotPos - 1) & gsToday & ".old"
                                End If

                                If System.IO.File.Exists(sDir & sOldName) Then
                                    Kill(sDir & sOldName)
                                End If

                                If System.IO.File.Exists(sDir & sFileName) Then
                                    Rename(sDir & sFileName, sDir & sOldName)
                                End If

                            Case "NOTOVERWRITE"

                                If System.IO.File.Exists(sDir & sFileName) Then
                                    bCopy = False
                                End If

                            Case "ISEXISTOVERWRITE"

                                bCopy = System.IO.File.Exists(sDir & sFileName)

                            Case "EXECHECKVERSION"

                                If System.IO.File.Exists(sDir & sFileName) Then

                                    sFileVersion = GetFileVersion(sDir & sFileName)
                                    If GetVersionNumeric(sFileVersion) >= GetVersionNumeric(sTable(1)) Then
                                        bCopy = False
                                    End If

                                End If
                        End Select

                        ' Any existing target is deleted before the copy. After SAVEOLD it has
                        ' already been renamed away.
                        If bCopy Then
                            If System.IO.File.Exists(sDir & sFileName) Then
                                Kill(sDir & sFileName)
                            End If

                            FileCopy(gsAppPath & sName, sDir & sFileName)
                        End If

                    End If
            End Select

        End If

        ' Err holds the most recent failure in this call, so each entry adds at most one block.
        ' Clearing it keeps the failure from being reported again for later entries.
        If Err.Number <> 0 Then
            ProcInstall &= sDir & System.IO.Path.GetFileName(sName) & vbCrLf & "エラー番号=" & CStr(Err.Number) & vbCrLf & "エラー内容=" & Err.Description & vbCrLf & vbCrLf
            Err.Clear()
        End If

    End Function

    ''' <summary>
    ''' バージョンを確認してからテーブルをコピー
    ''' </summary>
    Private Sub CopyTableBeforeCheckVersion(sTargetPath As String, ByRef sOptions() As String)

        On Error Resume Next

        Dim sSourcePath As String
        Dim clsDbS As New ClassHandleDatabase
        Dim clsDbD As New ClassHandleDatabase

        Dim asSubOption() As String
        ' The fourth option part reads "table-arg|source|major|minor|build|flag", such as
        ' "X|Src.mdb|5|2|0|TRUE". It is padded to six parts so that missing ones read as Nothing.
        asSubOption = Split(sOptions(3), "|")
        ReDim Preserve asSubOption(5)

        ' Writing the first sub-part back into sOptions(3) is what CopyTable2 receives as its last
        ' argument.
        sOptions(3) = asSubOption(0)
        sSourcePath = gsAppPath & asSubOption(1)

        Dim nMajorVer As Integer = ThatsNullInt(asSubOption(2))
        Dim nMinorVer As Integer = ThatsNullInt(asSubOption(3))
        Dim nBuildVer As Integer = ThatsNullInt(asSubOption(4))
        Dim bTargetVersionUpdate As Boolean = (UCase(asSubOption(5)) = "TRUE")

        ' A missing or zero major version stops the call with a message box, and no error is
        ' raised to the caller.
        If Len(sSourcePath) = 0 Or nMajorVer = 0 Then
            MsgBox("引数を確認してください")
            Exit Sub
        End If

        ' A missing source file or a missing target database skips the entry quietly.
        If Not System.IO.File.Exists(sSourcePath) Then
            Exit Sub
        End If

        clsDbS.ConnectionPath = sSourcePath
        clsDbS.ConnectionOpen("")

        If System.IO.File.Exists(sTargetPath) Then

            clsDbD.ConnectionPath = sTargetPath
            clsDbD.ConnectionOpen("")

            If Not CheckDBVersion(clsDbD, nMajorVer, nMinorVer, nBuildVer) Then

                ' The connection is closed before MakeBackupFile runs so the file is not held open
                ' during the backup. It is then reopened for the copy.
                clsDbD.ConnectionClose("")
                clsDbD.ConnectionDispose()

                MakeBackupFile(sTargetPath, False)
                clsDbD.ConnectionPath = sTargetPath
                clsDbD.ConnectionOpen("")

                CopyTable2(clsDbS, clsDbD, sOptions(1), sOptions(2), sOptions(3))

                ' The version is written only when the flag part is TRUE and the copy went through,
                ' as "major,minor,build", e.g. "5,2,0".
                If bTargetVersionUpdate And Err.Number = 0 Then
                    LetDBVersionString(clsDbD, nMajorVer & "," & nMinorVer & "," & nBuildVer, "")
                End If

            End If

            clsDbD.ConnectionClose("")
            clsDbD.ConnectionDispose()

        End If

        clsDbS.ConnectionClose("")
        clsDbS.ConnectionDispose()


        ' A failure is handed on to ProcInstall, which lists it with the entry.
        If Err.Number <> 0 Then
            Dim exErr As Exception = Err.GetException()
            ' Turning off Resume Next first makes Throw leave this method instead of falling
            ' through to the next line.
            On Error GoTo 0
            Throw exErr
        End If

    End Sub

#End Region

End Module
End Namespace
