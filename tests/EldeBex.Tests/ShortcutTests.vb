Imports System.IO

''' <summary>
''' The REPAIRSHORTCUT rule and the Bootstrap ShortCut, through the WScript.Shell stand-in. Mono
''' gives no Programs folder, so the list file's folders land at the file system's root.
''' </summary>
Public Class ShortcutTests
    Inherits ProgramTest

    ''' <summary>
    ''' Desktop folder as the platform reports it; the constructor creates it so both tests can
    ''' write and check links there.
    ''' </summary>
    Private ReadOnly msDesktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
    ''' <summary>
    ''' Rooted folder where the list file's "EldeBexTest Links" folder lands, as the class summary
    ''' explains.
    ''' </summary>
    Private ReadOnly msFolder As String = "/EldeBexTest Links"

    ''' <summary>
    ''' Each test starts with no leftover link folder and an existing desktop, so the File.Exists
    ''' checks see only this run's output.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(msFolder) Then Directory.Delete(msFolder, True)
        Directory.CreateDirectory(msDesktop)
    End Sub

    <Fact>
    Public Sub RepairShortCutMakesTheFolderTheLinksAndTheDesktopCopy()
        Dim sExe As String = Inst("LpML.exe")
        Dim sDesktopLink As String = Path.Combine(msDesktop, "ML Desk.lnk")
        File.Delete(sDesktopLink)
        ' After the comment line: a folder record, then three link records; ML Start and ML Desk
        ' have 11 fields, while ML Bad has only 10 and must produce no link.
        WriteFile(Inst("LpLink.ini"), String.Join(vbCrLf, {
            "' a folder, a Start menu link with arguments (Saki 1), a link copied to the desktop too (Saki 3), a record of 10 fields",
            "ShellLink,1,0,0,EldeBexTest Links,,,,,,0",
            $"ShellLink,2,0,0,EldeBexTest Links,ML Start,{sExe},/auto,,,1",
            $"ShellLink,2,0,0,EldeBexTest Links,ML Desk,{sExe},,,,3",
            $"ShellLink,2,0,0,EldeBexTest Links,ML Bad,{sExe},,,3"}))
        ' The package entry names the list file, with REPAIRSHORTCUT in the third field.
        WritePackage({"LpLink.ini,,REPAIRSHORTCUT"})

        RunQuiet()

        ' The links are read back as Key=Value text lines, so these checks see the target and
        ' arguments that were written.
        Assert.Contains("TargetPath=" & sExe, File.ReadAllLines(msFolder & "/ML Start.lnk"))
        Assert.Contains("Arguments=/auto", File.ReadAllLines(msFolder & "/ML Start.lnk"))
        Assert.True(File.Exists(msFolder & "/ML Desk.lnk"))
        Assert.True(File.Exists(sDesktopLink))
        ' Only the record whose last field is 3 is copied to the desktop; the one ending in 1
        ' stays in the folder.
        Assert.False(File.Exists(Path.Combine(msDesktop, "ML Start.lnk")))
        Assert.False(File.Exists(msFolder & "/ML Bad.lnk"))
        File.Delete(sDesktopLink)
        Directory.Delete(msFolder, True)
    End Sub

    <Fact>
    Public Sub BootstrapShortCutLinksTheInstalledProgramOnTheDesktop()
        Dim sLink As String = Path.Combine(msDesktop, "LandPlan ML Test.lnk")
        File.Delete(sLink)
        ' There are no package entries; only the ShortCut element in the bootstrap asks for the
        ' desktop link and gives its name.
        WritePackage({}, sBootstrap:="<ShortCut>LandPlan ML Test</ShortCut>")

        RunQuiet()

        ' The link must point at LpML.exe inside the install folder, joined with a backslash.
        Assert.Contains("TargetPath=" & InstallDir & "\LpML.exe", File.ReadAllLines(sLink))
        File.Delete(sLink)
    End Sub
End Class
