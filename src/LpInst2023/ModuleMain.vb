' Runs a file-based updater for an installed application. Main reads its own settings from
' LpInst.xml in the source folder and finds the installed application's folder from machine-wide
' XML or INI files. It then runs either unattended, when the recorded update day is today, or
' after a target-folder dialog. ProcUpdate passes the numbered BootstrapFiles entries one by one
' to ProcInstall, runs the AFTER Function entries through ProcUpdateFunctionAfter (optionally a
' second time against a server folder), stamps the version into a settings database, creates a
' shortcut and reports through the shared FormWait dialog. The module fields are set in Main and
' read by the later steps, so Main must run first. Errors are mostly swallowed with On Error
' Resume Next, and install failures are collected as text and shown at the end instead of stopping
' the run.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Namespace LpInst2023
Module ModuleMain
    '**********************************************************************
    '*                     Lp2015 共通モジュール
    '*
    '*                                           Create: 2021/06/05(Sat)
    '**********************************************************************

    '-------------------------------------------
    ' 定数を定義
    '-------------------------------------------

    '------------------------------
    ' DB接続用
    '
    Friend gclsHandleDao As New EldeBex.LpHandleDao.ClassHandleDao

    '-------------------------------------------
    ' 変数を定義
    '-------------------------------------------

    ''--------------------------------------------------------------
    '' アプリケーションディレクトリ取得
    ''--------------------------------------------------------------
    Friend gsAppPath As String                  'アプリケーションディレクトリ

    '--------------------------------------------------------------
    ' セットアップ情報
    '--------------------------------------------------------------
    Friend gsAppTitle As String                 'プログラムタイトル
    ''' <summary>
    ''' Installed application folder that every install path is built on by plain concatenation, so
    ''' it is expected to end in a separator. An empty value makes ProcUpdate do nothing, and
    ''' ProcUpdate swaps it for a server folder during the server pass.
    ''' </summary>
    Friend gsTargetPath As String
    ''' <summary>
    ''' Set in Main from glInstModel: 0–99 gives ML, 100–199 KL, 300–399 CL, and every other value,
    ''' including 200–299, gives GA. It picks the per-type XML file and the section names.
    ''' </summary>
    Friend gsAppType As String                  'タイプ(ML、KL、CL、GA）
    ''' <summary>
    ''' Read from Bootstrap/ExeYear and appended to gsAppType to form section names; for example,
    ''' type ML with year 2023 gives section "ML2023".
    ''' </summary>
    Friend gnYear As Integer                    'バージョン
    ''' <summary>
    ''' Read from Bootstrap/InstModel. Its ranges choose the application type and the fallback INI
    ''' file and section. They also decide whether the settings database is version-stamped and the
    ''' shared INI scanned, which happens only for 10–99 and 320–399.
    ''' </summary>
    Friend glInstModel As Integer               'インストールモデル
    ''' <summary>
    ''' Set once per run in "yyyyMMddHHmm" form and inserted into backup names. Two runs in the same
    ''' minute therefore produce the same backup name, and the later backup replaces the earlier
    ''' one.
    ''' </summary>
    Friend gsToday As String
    ''' <summary>
    ''' Machine-wide application-data folder plus a fixed subfolder, ending in a separator. It holds
    ''' the per-type XML and INI files that record where the product is installed.
    ''' </summary>
    Friend gsCommonAppDataPath As String

    '--------------------------------------------------------------
    ' XMLファイルパス
    '--------------------------------------------------------------
    Friend gsXmlPath As String

    ''' <summary>
    ''' True only when Main found a target folder, the recorded update day is today and the
    ''' configured executable exists in the target. In that case no dialog asks for confirmation.
    ''' </summary>
    Friend gbExecAuto As Boolean

    ''' <summary>
    ''' Progress and result dialog shared by ProcUpdate, ProcInstall and ProcUpdateFunctionAfter
    ''' through Message1 and Message2. It must be created in Main before any update step writes to
    ''' it.
    ''' </summary>
    Friend DialogWait As FormWait
    ''' <summary>
    ''' Main declares a local of the same name in its Using block, which shadows this field there.
    ''' </summary>
    Friend DialogTargetPath As New FormTargetPath

    ''' <summary>
    ''' Set True only for the length of the server pass in ProcUpdate and reset to False right after
    ''' it.
    ''' </summary>
    Friend gbUpdateServer As Boolean

    '-------------------------------------------
    ' 関数を定義（Main関数）
    '-------------------------------------------
    ' 処理：主処理
    '  引数：なし
    '  戻値：なし
    '-------------------------------------------
    Friend Sub Main()
        ' With Resume Next, a failing step (a missing XML value, an unparsable date) is skipped
        ' and the following lines still run. The Err check at the end only clears the error.
        On Error Resume Next

        'コマンドライン引数取得
        If VB.Len(VB.Command()) > 0 Then
            ' When any command-line text is given, its first element from GetCommandArray replaces
            ' the executable's folder as the folder that holds LpInst.xml and the files to
            ' install.
            Dim asArray() As String = GetCommandArray(VB.Command())
            gsAppPath = asArray(0)
            asArray = Nothing
        Else
            gsAppPath = My.Application.Info.DirectoryPath
        End If

        gsAppPath = AddYenMark(gsAppPath)
        ' A file named "_Test" in the source folder redirects everything to its TEST subfolder.
        ' This happens before gsXmlPath is built, so LpInst.xml is also read from there.
        If File.Exists(gsAppPath & "_Test") Then gsAppPath = gsAppPath & "TEST\"

        ' Every later Bootstrap, BootstrapFiles and Function setting is read from this file.
        gsXmlPath = gsAppPath & "LpInst.xml"        'XML情報ファイル

        gnYear = GetXmlSettingInteger(gsXmlPath, "Bootstrap", "ExeYear")
        glInstModel = GetXmlSettingInteger(gsXmlPath, "Bootstrap", "InstModel")
        gsAppTitle = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispDlgCaption")
        ' For example, InstModel 320 gives "CL" and 250 gives "GA", because 200–299 has no case of
        ' its own here.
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
        gsCommonAppDataPath = AddYenMark(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)) & "LandPlan\"

        Dim sUpdateDay As String = ""
        gsTargetPath = ""
        ' For type CL this reads "LpCL2000.xml", section "CL" & year. InstPath is used only if
        ' that folder exists, but UpdateDay is read either way.
        If File.Exists(gsCommonAppDataPath & "Lp" & gsAppType & "2000.xml") Then
            Dim sAppTypeXmlPath As String = gsCommonAppDataPath & "Lp" & gsAppType & "2000.xml"
            Dim sInstPath As String = GetXmlSettingStr(sAppTypeXmlPath, gsAppType & gnYear, "InstPath")
            If Directory.Exists(sInstPath) Then
                gsTargetPath = AddYenMark(sInstPath)
            End If
            sUpdateDay = GetXmlSettingStr(sAppTypeXmlPath, gsAppType & gnYear, "UpdateDay")
        End If

        ' GetInstDirIniFile returns nothing when it finds no path, which still compares equal to
        ' "", so ProcUpdate later exits early.
        If gsTargetPath = "" Then gsTargetPath = GetInstDirIniFile()

        'GA2000の場合、アップデート日付の取得方法が異なる
        If sUpdateDay = "" Or gsAppType = "GA" Then
            If File.Exists(gsTargetPath & "Update\UpdateDate.ini") Then
                Dim clsHandleIni As New ClassHandleIniFile
                clsHandleIni.FileName = gsTargetPath & "Update\UpdateDate.ini"
                clsHandleIni.Section = gsAppType & gnYear
                sUpdateDay = clsHandleIni.GetString("UpdateDay")
                clsHandleIni = Nothing
            End If
        End If

        'バッチ処理用
        gsToday = FormatDate(Now(), "yyyyMMddHHmm")
        gbExecAuto = False
        If gsTargetPath <> "" AndAlso sUpdateDay <> "" Then
            Dim sExeName As String = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeName")
            If File.Exists(gsTargetPath & sExeName) Then
                ' DateDiff by day is 0 only when the update day falls on today's calendar date. A
                ' date of yesterday gives -1, so the interactive path is taken.
                If DateDiff(DateInterval.Day, Now(), CDate(sUpdateDay)) = 0 Then
                    gbExecAuto = True
                End If
            End If
        End If
        ' Created before both branches so that ProcUpdate can post messages in either mode.
        DialogWait = New FormWait

        If gbExecAuto = False Then
            ' Interactive path: after OK, the update runs while the wait dialog is shown modeless.
            ' It is then re-shown modally so the user can read the result and press the OK button
            ' that ProcUpdate enables at its end. In the automatic path the dialog is closed right
            ' after the update.
            Using DialogTargetPath As New FormTargetPath
                If DialogTargetPath.ShowDialog() = DialogResult.OK Then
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
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Fallback lookup of the install folder. For models 10–99 and 320–399 it first scans a shared
    ''' key/value INI, and if that gives nothing it reads InstPath from a per-model INI section. It
    ''' returns the folder with a trailing separator, or nothing when neither source yields a path.
    ''' </summary>
    Private Function GetInstDirIniFile() As String
        On Error Resume Next

        Dim clsHandleIniFile As ClassHandleIniFile
        Dim sKey As String = ""
        Dim sValue As String = ""
        Dim sLpInstDir As String = ""
        Dim sIniFileName As String = ""
        Dim sIniSection As String = ""

        Select Case glInstModel
            Case 10 To 99, 320 To 399
                If File.Exists(gsCommonAppDataPath & "LandPlan.Ini") Then
                    Dim iFile = 1
                    ' Input reads comma- or line-separated fields, so each pass of the loop takes
                    ' one key field and then its value field.
                    FileOpen(iFile, gsCommonAppDataPath & "LandPlan.Ini", OpenMode.Input)
                    While EOF(iFile) = False
                        Input(iFile, sKey)
                        Input(iFile, sValue)
                        ' An EXEVERSION value that does not begin with the year (for example
                        ' "2022,…" when gnYear is 2023) discards any path found so far and stops
                        ' reading. The file then counts as belonging to another version.
                        If sKey.ToUpper.StartsWith("EXEVERSION") Then
                            If sValue.StartsWith(gnYear.ToString()) = False Then
                                sLpInstDir = ""
                                Exit While
                            End If
                        End If
                        If sKey.ToUpper.StartsWith("EXEPATH") Then
                            ' The path is kept only if the folder exists, checked without its
                            ' trailing separator. A later EXEPATH line overwrites an earlier one.
                            If Directory.Exists(DeleteYenMark(sValue)) Then
                                sLpInstDir = sValue
                            End If
                        End If
                    End While
                    FileClose(iFile)
                End If
        End Select

        If ThatsNull(sLpInstDir) = "" Then

            ' Models 600 and 700, and any value outside the listed ranges, leave the file name
            ' empty. The existence check below then tests only the folder path, fails, and no
            ' InstPath is read.
            Select Case glInstModel
                Case 0 To 99
                    sIniFileName = "LpML2000.ini"
                    sIniSection = "ML" & gnYear
                Case 100
                    sIniFileName = "LpKL99.ini"
                    sIniSection = "KL99"
                Case 101 To 199
                    sIniFileName = "LpKL2000.ini"
                    sIniSection = "KL2000"
                Case 200 To 299
                    sIniFileName = "LpGL2000.ini"
                    sIniSection = "GL2000"
                Case 300 To 399
                    sIniFileName = "LpCL2000.ini"
                    sIniSection = "CL" & gnYear
                Case 400 To 499
                    sIniFileName = "LpGA2000.ini"
                    Select Case glInstModel
                        Case 400 To 409
                            sIniSection = "GA2000"
                        Case 410 To 414
                            sIniSection = "GA2008"
                        Case 415 To 499
                            sIniSection = "GA2015"
                    End Select
                Case 600
                Case 700
            End Select

            If File.Exists(gsCommonAppDataPath & sIniFileName) Then
                clsHandleIniFile = New ClassHandleIniFile
                clsHandleIniFile.FileName = gsCommonAppDataPath & sIniFileName
                clsHandleIniFile.Section = sIniSection
                sLpInstDir = clsHandleIniFile.GetString("InstPath")
                clsHandleIniFile = Nothing
            End If
        End If

        ' With no path, the function keeps its default return value, which Main treats as empty.
        If sLpInstDir <> "" Then
            GetInstDirIniFile = AddYenMark(sLpInstDir)
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function


    ''' <summary>
    ''' Updates gsTargetPath in a fixed order: file entries, after-install functions, an optional
    ''' server pass, a version stamp, a shortcut, then the final message. Functions run after the
    ''' files so that they see the newly installed files.
    ''' </summary>
    Friend Sub ProcUpdate(ByVal bExecStandalone As Boolean)
        On Error Resume Next
        If VB.Len(gsTargetPath) = 0 Then
            Exit Sub
        End If

        Dim sErr As String = ""

        DialogWait.Message2 = ""

        'ファイルのインストール
        For nLoop As Integer = 1 To 100

            Dim sLine As String = GetXmlSettingStr(gsXmlPath, "BootstrapFiles", "File" & nLoop.ToString)
            If sLine <> "" Then
                Dim sVal() As String = sLine.Split(",")
                'source dirは相対パスに対応
                sVal(1) = ToRealPath(sVal(1))
                'option
                If sVal.GetUpperBound(0) > 2 Then
                    For nLoop2 As Integer = 3 To sVal.GetUpperBound(0)
                        sVal(2) = sVal(2) & "," & sVal(nLoop2)
                    Next
                End If
                ' The upper-cased option is used for matching actions, and the original text is
                ' passed too so that setting values keep their case. Each entry's error text is
                ' appended to sErr.
                sErr = "" & sErr & ProcInstall(sVal(0), sVal(1), UCase(sVal(2)), sVal(2))
            End If
        Next

        'ファイルのインストール後処理関数実行
        ProcUpdateFunctionAfter(sErr)

        '道夢用
        Dim sNetPath As String
        ' A nonzero ChkServer value enables the server pass.
        If GetXmlSettingInteger(gsXmlPath, "Bootstrap", "ChkServer") Then
            sNetPath = CheckNetwork(gsTargetPath)
            If sNetPath <> "" Then
                ' Only a server folder outside the local target triggers the second pass.
                If sNetPath.StartsWith(gsTargetPath) = False Then
                    gbUpdateServer = True
                    DialogWait.ServerMode = True
                    Dim sClientAppPath As String = gsTargetPath
                    sNetPath = AddYenMark(sNetPath)
                    ' Drops the last five characters of the separator-terminated path. For
                    ' example, a server path "\\srv\App\File\" becomes "\\srv\App\".
                    gsTargetPath = sNetPath.Substring(0, sNetPath.Length - 5)
                    ' The same sErr is passed on, so errors from the server pass join the final
                    ' report. A function failing in both passes is listed twice.
                    ProcUpdateFunctionAfter(sErr)
                    ' The client folder is restored before the version stamp and shortcut, so
                    ' those always act on the local install.
                    gsTargetPath = sClientAppPath
                    gbUpdateServer = False
                    DialogWait.ServerMode = False
                End If
            End If
        End If

        'file, dir install後処理関数実行
        '*****************************************************************

        'バージョン更新
        DialogWait.Message2 = "バージョン情報を更新中..."
        ' Only models 10–99 and 320–399 keep the version in LpSet.mdb.
        Select Case glInstModel
            Case 10 To 99, 320 To 399
                Dim sLpSetPath As String = gsTargetPath & "File\LpSet.mdb"
                If File.Exists(sLpSetPath) Then
                    Dim sSql As String = ""
                    sSql = sSql & "UPDATE Environ "
                    ' Single quotes in ExeVersion are doubled for the SQL literal. Year 2023 with
                    ' ExeVersion "1.2" writes SetName='2023,1.2' to the row with ID 61.
                    sSql = sSql & "Set SetName='" & CStr(gnYear) & "," & Replace(GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeVersion"), "'", "''") & "' "
                    sSql = sSql & "WHERE ID=61;"

                    Dim clsDb As New ClassHandleDatabase
                    clsDb.ConnectionPath = sLpSetPath
                    clsDb.ConnectionOpen("")
                    clsDb.Execute(sSql)
                    clsDb.ConnectionClose("")
                    clsDb.ConnectionDispose()
                End If
        End Select

        'ショートカット作成
        If Len(GetXmlSettingStr(gsXmlPath, "Bootstrap", "ShortCut")) Then
            DialogWait.Message2 = "ショートカットを作成中..."
            Dim sExePath As String = gsTargetPath & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeName")
            Dim sShortcut As String = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ShortCut")
            Dim sExeTitle As String = GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeTitle")
            ClassHandleNativeMethodsFile.MakeShortCut(sExePath, sShortcut, sExeTitle)
        End If

        ' With no errors the configured or default completion text is shown. Otherwise the error
        ' text goes into Message2 under the configured or default error message.
        If Len(sErr) = 0 Then
            Dim sDispMsg As String = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispEndMsg")
            If Len(sDispMsg) = 0 Then sDispMsg = "アップデートが完了しました。"
            DialogWait.Message1 = sDispMsg
            DialogWait.Message2 = ""
        Else
            Dim sDispMsg As String = GetXmlSettingStr(gsXmlPath, "Bootstrap", "DispEndErrMsg")
            If Len(sDispMsg) = 0 Then sDispMsg = "アップデート時にエラーが発生しました。"
            DialogWait.Message1 = sDispMsg
            DialogWait.Message2 = sErr
        End If

        ' The OK button is enabled only here, after every step, which is what lets the user close
        ' the modal dialog in Main.
        DialogWait.ButtonOKEnabled = True
        DialogWait.Refresh()
        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Sub

    ''' <summary>
    ''' A failing migration adds its name and error to sErr, and the next Function entry runs.
    ''' </summary>
    Private Sub ProcUpdateFunctionAfter(ByRef sErr As String)
        On Error Resume Next
        ' Entries Function1 to Function100 have the form "name,AFTER,message[,argument]" and run
        ' in number order, so migrations that depend on each other must be numbered in that order.
        For nLoop As Integer = 1 To 100
            Dim sLine As String = GetXmlSettingStr(gsXmlPath, "Function", "Function" & nLoop.ToString)
            If sLine <> "" Then
                Dim sVal() As String = sLine.Split(",")
                ' Resizing to four elements makes a missing message or argument read as empty
                ' instead of raising an index error, and drops any extra fields.
                ReDim Preserve sVal(3)
                ' Only entries whose second field is AFTER, in any case, run here.
                If UCase(sVal(1)) = "AFTER" Then
                    DialogWait.Message2 = sVal(2)

                    ' Names are matched exactly and case-sensitively. An unknown name runs nothing
                    ' and reports nothing, but its message still appears in the dialog.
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
                            ' The fourth field is the argument, converted by ThatsNullInt here and
                            ' by ThatsNull for the text-argument routines below.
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
                            ' The same routine serves two entry names, with 0 or 1 chosen by which
                            ' name is listed.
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

                        Case "UpdateGarden3MastaH2912"
                            UpdateGarden3MastaH2912()

                        Case "UpdateGarden3SetH2912"
                            UpdateGarden3SetH2912()

                        Case "UpdateGarden3MitDeleteRecodeH3004"
                            UpdateGarden3MitDeleteRecodeH3004()

                        Case "UpdateGarden3StandardData"
                            UpdateGarden3StandardData()

                        Case "UpdateGarden3IniR0507"
                            UpdateGarden3IniR0507()

                        Case "UpdateGarden3MastaR0507"
                            UpdateGarden3MastaR0507()

                        Case "UpdateGarden3MastaR0509"
                            UpdateGarden3MastaR0509()

                        Case "UpdateGarden3CriRoumu"
                            UpdateGarden3CriRoumu(ThatsNull(sVal(3)))

                        Case "ResetSetEnvironStartDirectory"
                            ResetSetEnvironStartDirectory()

                        Case "UpdateCriAddTiku"
                            UpdateCriAddTiku(ThatsNull(sVal(3)))

                        Case "UpdateCriAddKB"
                            UpdateCriAddKB(ThatsNull(sVal(3)))

                        Case "UpdateCriIndUserCodeBug2023"
                            UpdateCriIndUserCodeBug2023()

                        Case "UpdateCover_UtiwakeCorpoNameNull"
                            UpdateCoverUtiwakeCorpoNameNull()

                        Case "UpdateSetInvoice"
                            UpdateSetInvoice(ThatsNull(sVal(3)))

                        Case "UpdateCover_114Meltero"
                            UpdateCover114Meltero()

                        Case "UpdateCover_114Meltero2"
                            UpdateCover114Meltero2()

                        Case "UpdateCover_156Mitetix"
                            UpdateCover156Mitetix()

                        Case "UpdateCover_156MitetixUndo"
                            UpdateCover156MitetixUndo()

                    End Select
                    ' Clearing here keeps one entry's error from being reported again under later
                    ' entries.
                    If Err.Number <> 0 Then sErr = sErr & sVal(0) & vbCrLf & "エラー番号=" & Err.Number & vbCrLf & "エラー内容=" & Err.Description & vbCrLf & vbCrLf : Err.Clear()
                End If
            End If
        Next
    End Sub

    '***********************************************************************************
    '	関数名		: GetIniLineToValue
    '	機能		: INI情報１行をパースしてvalueを返す
    '***********************************************************************************
    Private Sub GetIniLineToValue(ByRef sLine As String, ByRef sValue() As String)
        ' The value is the text after the first "=". With no "=", nPos is 0 and the whole line is
        ' kept. For example, "File1=a,b" gives {"a","b"}.
        Dim nPos As Integer = InStr(sLine, "=")
        Dim sValueList As String = VB.Right(sLine, VB.Len(sLine) - nPos)

        sValue = Split(sValueList, ",")
    End Sub

    '***********************************************************************************
    '	関数名		: ProcInstall
    '	機能		: ファイルのインストール
    '	返り値		: エラー内容
    '	備考		: 
    '	引数		: 
    '***********************************************************************************
    Private Function ProcInstall(ByRef sName As String, ByRef sDir As String, ByRef sOption As String, ByRef sOption2 As String) As String
        On Error Resume Next
        ProcInstall = ""

        Dim clsHandleDb As New ClassHandleDatabase
        Dim clsHandleDbSource As New ClassHandleDatabase

        '---------------------------------
        If Len(sName) = 0 Then
            ' sDir is used as a prefix everywhere below, so it is expected to end in a separator.
            If Not Directory.Exists(sDir) Then MkDir(sDir)
        Else
            Dim sBackupFile As String
            Dim nDotPos As Integer
            Dim sOldName As String

            Dim asSubOption(0) As String
            ' An option containing ";" splits into action;table;arg2;arg3, padded to four parts so
            ' that missing parts read as empty. Because the option was upper-cased by the caller,
            ' table names and arguments taken from here are upper-case too.
            If InStr(sOption, ";") > 0 Then
                asSubOption = Split(sOption, ";")
                ReDim Preserve asSubOption(3)
                sOption = asSubOption(0)
            End If
            Select Case UCase(sOption)
                Case "TABLE(OPENCHK)"
                    DialogWait.Message2 = "OpenChkテーブルを更新中..."

                    ' Both TABLE actions first copy the bundled database into the target folder as
                    ' Temp.mdb, removing any stale one. They then copy the table into the target
                    ' database of the same file name and delete Temp.mdb afterwards.
                    If File.Exists(sDir & "Temp.mdb") Then File.Delete(sDir & "Temp.mdb")
                    FileCopy(gsAppPath & sName, sDir & "Temp.mdb")

                    clsHandleDb.ConnectionPath = sDir & System.IO.Path.GetFileName(sName)
                    clsHandleDb.ConnectionOpen("")
                    clsHandleDbSource.ConnectionPath = sDir & "Temp.mdb"
                    clsHandleDbSource.ConnectionOpen("")
                    CopyTable2(clsHandleDbSource, clsHandleDb, "OpenChk", "", "")
                    clsHandleDb.ConnectionClose("")
                    clsHandleDb.ConnectionDispose()
                    clsHandleDbSource.ConnectionClose("")
                    clsHandleDbSource.ConnectionDispose()
                    Kill(sDir & "Temp.mdb")

                Case "TABLE"
                    DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."

                    If File.Exists(sDir & "Temp.mdb") Then File.Delete(sDir & "Temp.mdb")
                    FileCopy(gsAppPath & sName, sDir & "Temp.mdb")

                    clsHandleDb.ConnectionPath = sDir & System.IO.Path.GetFileName(sName)
                    clsHandleDb.ConnectionOpen("")
                    clsHandleDbSource.ConnectionPath = sDir & "Temp.mdb"
                    clsHandleDbSource.ConnectionOpen("")
                    CopyTable2(clsHandleDbSource, clsHandleDb, asSubOption(1), asSubOption(2), asSubOption(3))
                    clsHandleDb.ConnectionClose("")
                    clsHandleDb.ConnectionDispose()
                    clsHandleDbSource.ConnectionClose("")
                    clsHandleDbSource.ConnectionDispose()
                    Kill(sDir & "Temp.mdb")

                Case "TABLECOPY"
                    DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."

                    ' Unlike TABLE, the target is sName as given under sDir, not just its file
                    ' name, and the source is LpSource.mdb in the source folder.
                    clsHandleDb.ConnectionPath = sDir & sName
                    clsHandleDb.ConnectionOpen("")
                    clsHandleDbSource.ConnectionPath = gsAppPath & "LpSource.mdb"
                    clsHandleDbSource.ConnectionOpen("")
                    CopyTable2(clsHandleDbSource, clsHandleDb, asSubOption(1), asSubOption(2), asSubOption(3))
                    clsHandleDb.ConnectionClose("")
                    clsHandleDb.ConnectionDispose()
                    clsHandleDbSource.ConnectionClose("")
                    clsHandleDbSource.ConnectionDispose()

                Case "TABLECOPYVERSION"
                    DialogWait.Message2 = asSubOption(1) & "テーブルを更新中..."
                    ' The fourth option part carries the version data that
                    ' CopyTableBeforeCheckVersion parses and overwrites in place.
                    CopyTableBeforeCheckVersion(sDir & sName, asSubOption)

                Case "BACKUPOLD"
                    DialogWait.Message2 = "ファイルコピー中..."

                    ' The backup is the part before the first dot, then gsToday, then ".old", so
                    ' "LpSet.mdb" becomes "LpSet" & gsToday & ".old".
                    sBackupFile = System.IO.Path.GetFileName(sName)
                    nDotPos = InStr(sBackupFile, ".")
                    If nDotPos > 0 Then
                        sOldName = VB.Left(sBackupFile, nDotPos - 1) & gsToday & ".old"
                    Else
                        sOldName = sBackupFile & gsToday & ".old"
                    End If
                    ' BACKUPOLD copies and leaves the original in place. An existing backup of the
                    ' same name is removed first.
                    If File.Exists(sDir & sOldName) Then Kill(sDir & sOldName)
                    If File.Exists(sDir & sBackupFile) Then FileCopy(sDir & sBackupFile, sDir & sOldName)

                Case "DELETE"
                    '旧ファイル削除
                    If File.Exists(sDir & System.IO.Path.GetFileName(sName)) Then
                        DialogWait.Message2 = System.IO.Path.GetFileName(sName) & "を削除中..."
                        Kill(sDir & System.IO.Path.GetFileName(sName))
                    End If
                ' MultiRmDir gets the entry's folder itself, so the name field plays no part
                ' beyond selecting this branch.
                Case "RMDIR"
                    DialogWait.Message2 = sDir & "を削除中..."
                    MultiRmDir(sDir)

                Case "REPAIRSHORTCUT"
                    ClassHandleNativeMethodsFile.RepairShortCut(sDir & System.IO.Path.GetFileName(sName))

                Case "PUTXMLSETTING"
                    ' Uses the original-case option, in the form action;section;key;value.
                    ' Semicolons inside the value are rejoined, so "PutXmlSetting;Sec;Key;a;b"
                    ' writes "a;b". The file is always LandSetting.xml in the target folder.
                    If InStr(sOption2, ";") > 0 Then
                        Dim asSubOption2() As String = Split(sOption2, ";")
                        If asSubOption2.GetUpperBound(0) > 3 Then
                            Dim sValue As String = asSubOption2(3)
                            For i As Integer = 4 To asSubOption2.GetUpperBound(0)
                                sValue = sValue & ";" & asSubOption2(i)
                            Next
                            asSubOption2(3) = sValue
                        End If
                        ReDim Preserve asSubOption2(3)
                        PutXmlSetting(gsTargetPath & "LandSetting.xml", asSubOption2(1), asSubOption2(2), asSubOption2(3))
                    End If

                Case "PUTXMLSETTING2"
                    ' Same as PUTXMLSETTING, but it writes to the entry's own file under sDir.
                    If InStr(sOption2, ";") > 0 Then
                        Dim asSubOption2() As String = Split(sOption2, ";")
                        If asSubOption2.GetUpperBound(0) > 3 Then
                            Dim sValue As String = asSubOption2(3)
                            For i As Integer = 4 To asSubOption2.GetUpperBound(0)
                                sValue = sValue & ";" & asSubOption2(i)
                            Next
                            asSubOption2(3) = sValue
                        End If
                        ReDim Preserve asSubOption2(3)
                        PutXmlSetting(sDir & System.IO.Path.GetFileName(sName), asSubOption2(1), asSubOption2(2), asSubOption2(3))
                    End If

                Case "PUTINISETTING"
                    If InStr(sOption2, ";") > 0 Then
                        Dim asSubOption2() As String = Split(sOption2, ";")
                        ' There is no rejoin here, so resizing to four parts cuts the value at its
                        ' first semicolon.
                        ReDim Preserve asSubOption2(3)
                        PutIniSetting(sDir & System.IO.Path.GetFileName(sName), asSubOption2(1), asSubOption2(2), asSubOption2(3))
                    End If

                Case "RESUMEOLDFILE"
                    ResumeOldFile(sDir, sName)

                Case Else
                    ' A wildcard name goes to MultiFileCopy, which copies subfolders only for
                    ' FILECOPYSUBDIR. The per-file options below are not applied to wildcard
                    ' entries.
                    If InStr(sName, "*") > 0 Then
                        MultiFileCopy(gsAppPath & sName, sDir, (UCase(sOption) = "FILECOPYSUBDIR"), True, "")
                    Else
                        DialogWait.Message2 = System.IO.Path.GetFileName(sName) & "をインストール中..."

                        Dim sFileName As String
                        Dim bCopy As Boolean = True
                        sFileName = System.IO.Path.GetFileName(sName)
                        Select Case UCase(sOption)
                            ' SAVEOLD renames the current file to the stamped backup name, so the
                            ' file is moved rather than copied before the new one is installed.
                            Case "SAVEOLD"
                                nDotPos = InStr(sFileName, ".")
                                If nDotPos > 0 Then
                                    sOldName = VB.Left(sFileName, nDotPos - 1) & gsToday & ".old"
                                Else
                                    sOldName = sFileName & gsToday & ".old"
                                End If
                                If File.Exists(sDir & sOldName) Then Kill(sDir & sOldName)
                                If File.Exists(sDir & sFileName) Then Rename(sDir & sFileName, sDir & sOldName)
                            Case "NOTOVERWRITE"
                                If File.Exists(sDir & sFileName) Then bCopy = False
                            ' Installs only when the file is already present, the opposite of
                            ' NOTOVERWRITE.
                            Case "ISEXISTOVERWRITE"
                                bCopy = File.Exists(sDir & sFileName)
                            Case "EXECHECKVERSION"
                                If File.Exists(sDir & sFileName) Then
                                    Dim sVersion As String = GetFileVersion(sDir & sFileName)
                                    ' The copy is skipped when the installed version compares,
                                    ' through GetVersionNumeric, as equal to or newer than the
                                    ' option's second part. A missing target file is always
                                    ' installed.
                                    If GetVersionNumeric(sVersion) >= GetVersionNumeric(asSubOption(1)) Then
                                        bCopy = False
                                    End If
                                End If
                        End Select
                        If bCopy Then
                            ' The old file is removed first so that the copy does not fail on an
                            ' existing destination.
                            If File.Exists(sDir & sFileName) Then Kill(sDir & sFileName)
                            FileCopy(gsAppPath & sName, sDir & sFileName)
                        End If
                    End If

            End Select

        End If


        If Err.Number <> 0 Then
            ' Blocks accumulate, and ProcUpdate concatenates them across all entries into one
            ' report.
            ProcInstall = "" & ProcInstall & sDir & System.IO.Path.GetFileName(sName) & vbCrLf & "エラー番号=" & Err.Number & vbCrLf & "エラー内容=" & Err.Description & vbCrLf & vbCrLf
            Err.Clear()
        End If
    End Function

    ''' <summary>
    ''' The fourth option part has the form "arg|sourceFile|maj|mid|min|flag", padded to six fields.
    ''' For example, "X|LpSource2.mdb|3|1|0|TRUE" restores "X" as the copy's third argument and uses
    ''' gsAppPath &amp; "LpSource2.mdb" at version 3,1,0. It then stamps that version after the
    ''' copy. Because the array is ByRef, the caller's fourth part is replaced.
    ''' </summary>
    Private Sub CopyTableBeforeCheckVersion(ByVal sTargetPath As String, ByRef sOptions() As String)
        On Error Resume Next

        Dim clsTarget As New ClassHandleDatabase
        Dim clsSource As New ClassHandleDatabase
        Dim sSourcePath As String
        Dim nSourceMaj As Integer
        Dim nSourceMid As Integer
        Dim nSourceMin As Integer
        Dim bTargetVersionUpdate As Boolean

        Dim asSubOption() As String = Split(sOptions(3), "|")
        ReDim Preserve asSubOption(5)
        sOptions(3) = asSubOption(0)
        sSourcePath = gsAppPath & asSubOption(1)
        nSourceMaj = ThatsNullInt(asSubOption(2))
        nSourceMid = ThatsNullInt(asSubOption(3))
        nSourceMin = ThatsNullInt(asSubOption(4))
        bTargetVersionUpdate = (UCase(asSubOption(5)) = "TRUE")

        ' A major version of 0 or a missing one shows a message box, in unattended mode too, and
        ' returns without raising an error.
        If Len(sSourcePath) = 0 Or nSourceMaj = 0 Then
            MsgBox("引数を確認してください")
            Exit Sub
        ElseIf File.Exists(sSourcePath) = False Then
            '処理せず終了
            Exit Sub
        Else
            clsSource.ConnectionPath = sSourcePath
            clsSource.ConnectionOpen("")

            ' A missing target database means nothing is copied and nothing is reported.
            If File.Exists(sTargetPath) Then
                clsTarget.ConnectionPath = sTargetPath
                clsTarget.ConnectionOpen("")
                Dim bRc As Boolean

                ' The connection is closed before MakeBackupFile and reopened afterwards, so the
                ' backup is taken while this code holds no connection to the file.
                bRc = CheckDBVersion(clsTarget, nSourceMaj, nSourceMid, nSourceMin)
                If bRc = False Then
                    clsTarget.ConnectionClose("")
                    clsTarget.ConnectionDispose()
                    MakeBackupFile(sTargetPath, False)
                    clsTarget.ConnectionPath = sTargetPath
                    clsTarget.ConnectionOpen("")
                    CopyTable2(clsSource, clsTarget, sOptions(1), sOptions(2), sOptions(3))
                    ' The new version is written only if the copy raised no error, so the stored
                    ' version never moves past a failed copy.
                    If bTargetVersionUpdate And Err.Number = 0 Then
                        LetDBVersionString(clsTarget, nSourceMaj & "," & nSourceMid & "," & nSourceMin, "")
                    End If
                End If

                clsTarget.ConnectionClose("")
                clsTarget.ConnectionDispose()
            End If

            clsSource.ConnectionClose("")
            clsSource.ConnectionDispose()

        End If

        ' A failure is handed on to ProcInstall, which lists it with the entry.
        If Err.Number <> 0 Then
            Dim exErr As Exception = Err.GetException()
            ' Resume Next must be switched off first, or the Throw would itself be swallowed here
            ' instead of reaching ProcInstall's error record.
            On Error GoTo 0
            Throw exErr
        End If
    End Sub

    '***********************************************************************************
    '	関数名		: ResumeOldFile
    '	機能		: 古いファイルを戻す
    '	返り値		: none
    '	備考		: 
    '	引数		: 
    '***********************************************************************************
    Private Sub ResumeOldFile(ByVal sDir As String, sFileName As String)
        On Error Resume Next


        Dim sBaseName As String = Path.GetFileNameWithoutExtension(sFileName)

        Dim asOldFiles As String() = Directory.GetFiles(sDir, sBaseName & "*.old")
        Dim sOldFilePath As String = ""
        For i As Integer = 0 To asOldFiles.Length - 1
            ' Ordinal string comparison picks the highest name. Because the stamps have a fixed
            ' width, the latest stamp sorts last.
            If sOldFilePath < asOldFiles(i) Then
                sOldFilePath = asOldFiles(i)
            End If
        Next

        If sOldFilePath <> "" Then
            ' Removes the base-name prefix and the four-character ".old" suffix, leaving the
            ' stamp. For example, "LpSet202305101530.old" gives "202305101530".
            Dim sOldDate As String = Path.GetFileName(sOldFilePath).Substring(sBaseName.Length)
            sOldDate = sOldDate.Substring(0, sOldDate.Length - 4)

            Dim sBackupFileName As String = ""
            Dim nNowNumber As Decimal = ThatsNullNum(sOldDate)
            ' Counts the stamp down to the first free name, so restoring …1530 saves the current
            ' file as …1529. The countdown is plain arithmetic, so …1500 goes to …1499. If all
            ' 1000 names are taken, the last one is overwritten.
            For i As Integer = 1 To 1000
                nNowNumber -= 1
                sBackupFileName = sBaseName & nNowNumber.ToString & ".old"
                If Not File.Exists(sDir & sBackupFileName) Then
                    Exit For
                End If
            Next
            If File.Exists(sDir & sBackupFileName) Then Kill(sDir & sBackupFileName)
            If File.Exists(sDir & sFileName) Then FileCopy(sDir & sFileName, sDir & sBackupFileName)
            ' The backup is copied, not moved, so it is still available after the restore.
            FileCopy(sOldFilePath, sDir & sFileName)

        End If

        ' A failure is handed on to ProcInstall, which lists it with the entry.
        If Err.Number <> 0 Then
            Dim exErr As Exception = Err.GetException()
            On Error GoTo 0
            Throw exErr
        End If

    End Sub

    '********************************************************************************
    'Function Name: CheckNetwork
    'Function    : network に指定されたフォルダがあるかどうか
    '              あれば、戻り値として返す
    'Created     : 2005
    'Parameters  :
    'Return      : "" か、 フォルダ名
    'Attention   :
    'Update
    '********************************************************************************
    Private Function CheckNetwork(ByVal sAppPath As String) As String
        On Error Resume Next

        Dim nFile As Integer
        Dim sFileName As String = ""
        CheckNetwork = ""

        If File.Exists(sAppPath & "LpNecil.ini") Then
            If GetNetCnt(sAppPath) > 1 Then
                If File.Exists(sAppPath & "Checker\LpNet.ini") Then
                    nFile = FreeFile()
                    FileOpen(nFile, sAppPath & "Checker\LpNet.ini", OpenMode.Input)
                    Input(nFile, sFileName)
                    FileClose(nFile)

                    ' Clearing first means that only an error raised by the existence check
                    ' itself, not one left from reading the INI, stops the folder from being
                    ' returned.
                    Err.Clear()
                    If File.Exists(sFileName & "LpSet.mdb") Then
                        If Err.Number = 0 Then
                            CheckNetwork = sFileName
                        End If
                    End If
                    Err.Clear()
                End If
            End If
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    '********************************************************************************
    'Function Name: GetNetCnt
    'Function    : LpNecil.ini から端末数を取得
    'Created     : 2005
    'Parameters  : sAppPath - プログラムパス (_Test 以降の場合有り)
    'Return      : int - 端末数
    'Attention   :
    'Update
    '********************************************************************************
    Friend Function GetNetCnt(ByVal sAppPath As String) As Integer
        On Error Resume Next

        Dim sFileName As String = ""
        Dim nFile As Integer

        nFile = FreeFile()
        FileOpen(nFile, sAppPath & "LpNecil.ini", OpenMode.Input)
        Input(nFile, sFileName)
        FileClose(nFile)

        ' One fixed value in the code gives 1 directly, without going through GetNecilCount.
        If sFileName = "658919336873230154669311053578" Then
            GetNetCnt = 1
        Else
            GetNetCnt = GetNecilCount(sFileName)
        End If

        If Err.Number <> 0 Then
            Err.Clear()
        End If

    End Function

    '*******************************************************************************
    'Function Name: GetNecilCount
    'Function    : LpNecil.ini から数値を取得する
    'Created     : 0000
    'Parameters  : s - LpNecil.ini の情報
    'Return      : int - ネットワークドライブの数
    'Attention   :
    'Update      :
    '********************************************************************************
    Private Function GetNecilCount(ByVal s As String) As Integer
        On Error Resume Next
        Dim length As Integer

        length = VB.Len(s)
        If length <> 30 Then GoTo ErrExit
        Dim nErrCheck() As Integer = New Integer(5) {}
        Dim nCheck As Integer
        Dim i As Integer

        For i = 0 To 5
            ' The check digit of group i sits at 5*i+4; for group 2 that is index 14.
            nErrCheck(i) = ThatsNullInt(s.Substring(5 * i + 4, 1))
        Next
        nCheck = nErrCheck(0) + nErrCheck(1) + nErrCheck(2) - nErrCheck(3) - nErrCheck(4) + nErrCheck(5)

        Dim j As Integer
        For i = 0 To 5
            Dim nStoP() As Integer = New Integer(3) {}
            For j = 0 To 3
                nStoP(j) = ThatsNullInt(s.Substring(5 * i + j, 1))
            Next
            ' The weights are 7,3,-5,-1 for groups 0, 2 and 3, then 3,3,-7,-1 for group 1, and
            ' 2,1,-3,-1 for groups 4 and 5.
            If (i = 0 Or i = 2 Or i = 3) Then
                If nStoP(0) * 7 + nStoP(1) * 3 - nStoP(2) * 5 - nStoP(3) <> nErrCheck(i) Then nCheck = 1
            ElseIf (i = 1) Then
                If nStoP(0) * 3 + nStoP(1) * 3 - nStoP(2) * 7 - nStoP(3) <> nErrCheck(i) Then nCheck = 1
            Else
                If nStoP(0) * 2 + nStoP(1) * 1 - nStoP(2) * 3 - nStoP(3) <> nErrCheck(i) Then nCheck = 1
            End If
        Next

        GetNecilCount = nCheck
        If Err.Number <> 0 Then
            ' Any conversion or substring error during the checks also gives 1.
            GetNecilCount = 1
            Err.Clear()
        End If
        Exit Function
        '---------------------------------------
        'エラー処理
        '---------------------------------------
ErrExit:
        Return 1
    End Function

    ''' <summary>
    ''' Fills gsTargetPath when it is empty, using the Windows folder's drive plus ExeInitDir (for
    ''' example, "D:\Windows" and "App" give "D:\App"). It falls back to drive C when that folder
    ''' does not exist, then returns CheckMenteNumber's result for it. The path set here has no
    ''' trailing separator.
    ''' </summary>
    Private Function CheckFirst() As Boolean
        On Error Resume Next
        If ThatsNull(gsTargetPath).Length = 0 Then
            gsTargetPath = Left(GetWindowsDir(), 1) & ":\" & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeInitDir")
        End If
        If Directory.Exists(gsTargetPath) = False Then
            gsTargetPath = "C:\" & GetXmlSettingStr(gsXmlPath, "Bootstrap", "ExeInitDir")
        End If
        CheckFirst = CheckMenteNumber(gsTargetPath)

        If Err.Number <> 0 Then
            Err.Clear()
        End If
    End Function

End Module
End Namespace
