Imports System.IO
Imports System.Text

''' <summary>
''' The start, the folder dialog and the result window.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub QuietStartRunsThePackageAndShowsTheResult()
        ' The package's copy holds "new", so reading the installed file afterwards shows whether
        ' it was replaced.
        WriteFile(Pkg("LpMain.dll"), "new")
        WritePackage({"LpMain.dll,,"})
        ' Row 61 starts at version 2026,1.1.0; the run is expected to rewrite it to 2026,1.2.0.
        MakeDb(Inst("File/LpSet.mdb"), "CREATE TABLE Environ (ID INTEGER, SetName TEXT)", "INSERT INTO Environ VALUES (61, '2026,1.1.0')")

        ' The result window is returned so that its label, second message and OK button can be
        ' checked.
        Dim frmWait As FormWait = RunQuiet()

        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
        Assert.Equal("2026,1.2.0", Query(Inst("File/LpSet.mdb"), "SELECT SetName FROM Environ WHERE ID=61"))
        Assert.Equal("アップデートが完了しました。", FormControl(frmWait, "LabelMessage1").Text)
        Assert.Equal("", frmWait.Message2)
        Assert.True(frmWait.ButtonOKEnabled)
    End Sub

    <Theory>
    <InlineData("LandPlan.Ini", 50, "ML")>
    <InlineData("LpML2000.ini", 50, "ML")>
    <InlineData("LpCL2000.ini", 310, "CL")>
    Public Sub StartReadsTheIniFilesWithoutLandPlanXml(ByVal sIniName As String, ByVal nModel As Integer, ByVal sType As String)
        ' Code page 932 (Shift_JIS) is used for every ini written here.
        Dim encSjis As Encoding = Encoding.GetEncoding(932)
        WriteFile(Pkg("LpMain.dll"), "new")
        WritePackage({"LpMain.dll,,"}, sBootstrap:=$"<InstModel>{nModel}</InstModel>")
        ' LandPlan.Ini uses comma-separated EXEVERSION/EXEPATH lines; the other two use a section
        ' named by type and year, e.g. [CL2026] with InstPath.
        Dim sIni As String = If(sIniName = "LandPlan.Ini", $"EXEVERSION,""2026.1.0""{vbCrLf}EXEPATH,""{InstallDir}""", $"[{sType}2026]{vbCrLf}InstPath=""{InstallDir}""")
        File.WriteAllText(Path.Combine(LandPlanDir, sIniName), sIni & vbCrLf, encSjis)
        WriteFile(Inst("Update/UpdateDate.ini"), "")
        ' The escaped slashes keep a literal "/" in UpdateDay, e.g. 2026/03/05, whatever the
        ' culture's date separator is.
        File.WriteAllText(Inst("Update/UpdateDate.ini"), $"[{sType}2026]{vbCrLf}UpdateDay={Today:yyyy\/MM\/dd}{vbCrLf}", encSjis)

        RunProgram()

        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
        ' Starting this way must leave the standalone flag False.
        Assert.False(ModuleMain.gbExecStandalone)
    End Sub

    <Fact>
    Public Sub FolderDialogOkRunsTheUpdateAndOkClosesTheResult()
        WriteFile(Pkg("LpMain.dll"), "new")
        ' These set the dialog caption and the frame caption, and turn on ChkExeName.
        WritePackage({"LpMain.dll,,"}, sBootstrap:="<DispDlgCaption>ML update</DispDlgCaption><DispPathCaption>Folder</DispPathCaption><ChkExeName>1</ChkExeName>")
        WriteLandPlanXml(Today.AddDays(-1))
        Dim sCaptions As String = ""
        Dim sResult As String = ""

        ' The folder dialog is answered with OK after its captions are recorded; any other form is
        ' treated as the result window and closed with its OK button.
        RunProgram(Sub(frm)
                       If TypeOf frm Is FormTargetPath Then
                           Dim frmPath As FormTargetPath = CType(frm, FormTargetPath)
                           sCaptions = frmPath.Text & "|" & frmPath.fraPath.Text & "|" & frmPath.TextDir.Text
                           frmPath.ButtonOK.PerformClick()
                       Else
                           sResult = FormControl(frm, "LabelMessage1").Text
                           CType(FormControl(frm, "ButtonOK"), Button).PerformClick()
                       End If
                   End Sub)

        ' The path box holds the install folder with a trailing backslash.
        Assert.Equal("ML update|Folder|" & InstallDir & "\", sCaptions)
        Assert.Equal("アップデートが完了しました。", sResult)
        ' No message box may appear on this path.
        Assert.Empty(MessageTexts)
        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
    End Sub
End Class
