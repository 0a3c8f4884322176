Imports System.IO

''' <summary>
''' The BootstrapFiles rules on files and settings, and a failing rule's report.
''' </summary>
Public Class FileRuleTests
    Inherits ProgramTest

    <Fact>
    Public Sub CopyRulesFollowTheirOptions()
        For Each sName As String In {"LpMain.dll", "LpSave.dll", "LpKeep.dll", "LpNew.dll", "LpOnly.dll", "LpThere.dll"}
            WriteFile(Pkg(sName), "new")
        Next
        For Each sName As String In {"LpMain.dll", "LpSave.dll", "LpKeep.dll", "LpThere.dll"}
            WriteFile(Inst(sName), "old")
        Next
        ' ",Update," has no file name and only creates the Update folder. SAVEOLD overwrites but
        ' keeps a dated .old copy. NOTOVERWRITE copies only when the file is missing, so LpKeep
        ' stays old and LpNew arrives. ISEXISTOVERWRITE copies only when the file is present, so
        ' LpOnly never appears and LpThere is replaced.
        WritePackage({",Update,", "LpMain.dll,,", "LpSave.dll,,SAVEOLD", "LpKeep.dll,,NOTOVERWRITE", "LpNew.dll,,NOTOVERWRITE",
                      "LpOnly.dll,,ISEXISTOVERWRITE", "LpThere.dll,,ISEXISTOVERWRITE"})

        RunQuiet()

        Assert.True(Directory.Exists(Inst("Update")))
        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
        Assert.Equal("new", File.ReadAllText(Inst("LpSave.dll")))
        Assert.Equal("old", File.ReadAllText(Inst($"LpSave{ModuleMain.gsToday}.old")))
        Assert.Equal("old", File.ReadAllText(Inst("LpKeep.dll")))
        Assert.Equal("new", File.ReadAllText(Inst("LpNew.dll")))
        Assert.False(File.Exists(Inst("LpOnly.dll")))
        Assert.Equal("new", File.ReadAllText(Inst("LpThere.dll")))
    End Sub

    <Fact>
    Public Sub ExeCheckVersionCopiesOnlyOverAnOlderProgram()
        ' The installed programs are 2.0.10.
        For Each sName As String In {"Tool1.exe", "Tool2.exe"}
            ' Copying the test assembly gives each installed tool a real file version, 2.0.10 per
            ' the comment above.
            File.Copy(GetType(FileRuleTests).Assembly.Location, Inst(sName))
            WriteFile(Pkg(sName), "new")
        Next
        WritePackage({"Tool1.exe,,EXECHECKVERSION;2.0.9.0", "Tool2.exe,,EXECHECKVERSION;2.0.11.0"})

        RunQuiet()

        ' NotEqual is used because the installed Tool1 holds the assembly's bytes, not a known
        ' text.
        Assert.NotEqual("new", File.ReadAllText(Inst("Tool1.exe")))
        Assert.Equal("new", File.ReadAllText(Inst("Tool2.exe")))
    End Sub

    <Fact>
    Public Sub WildcardDeleteRmdirAndBackupRules()
        WriteFile(Pkg("a.txt"), "a")
        WriteFile(Pkg("sub/b.txt"), "b")
        WriteFile(Inst("Old.dll"), "x")
        WriteFile(Inst("OldDir/c.txt"), "c")
        WriteFile(Inst("File/LpData.mdb"), "data")
        ' With FILECOPYSUBDIR, *.txt is expected to copy sub/b.txt into Help/sub too. Without it,
        ' Help2 gets only a.txt. RMDIR acts on the folder, whatever the file field says. BACKUPOLD
        ' is expected to leave a dated .old copy and keep the original file.
        WritePackage({"*.txt,Help,FILECOPYSUBDIR", "*.txt,Help2,", "Old.dll,,DELETE", "x,OldDir,RMDIR", "LpData.mdb,File,BACKUPOLD"})

        RunQuiet()

        Assert.Equal("a", File.ReadAllText(Inst("Help/a.txt")))
        Assert.Equal("b", File.ReadAllText(Inst("Help/sub/b.txt")))
        Assert.True(File.Exists(Inst("Help2/a.txt")))
        Assert.False(Directory.Exists(Inst("Help2/sub")))
        Assert.False(File.Exists(Inst("Old.dll")))
        Assert.False(Directory.Exists(Inst("OldDir")))
        Assert.Equal("data", File.ReadAllText(Inst($"File/LpData{ModuleMain.gsToday}.old")))
        Assert.True(File.Exists(Inst("File/LpData.mdb")))
    End Sub

    <Fact>
    Public Sub PutXmlSettingWritesLandSettingInItsOwnCase()
        ' The existing Other/Keep entry must survive both writes.
        WriteFile(Inst("LandSetting.xml"), "<Setting><Other><Keep>1</Keep></Other></Setting>")
        ' Each option is PutXmlSetting;section;key;value. One section is new to the file and the
        ' other already exists.
        WritePackage({"LandSetting.xml,,PutXmlSetting;表紙;日付元号表示;西暦", "LandSetting.xml,,PutXmlSetting;Other;Mode;Server"})

        RunQuiet()

        Assert.Equal("西暦", GetXmlSettingStr(Inst("LandSetting.xml"), "表紙", "日付元号表示"))
        Assert.Equal("Server", GetXmlSettingStr(Inst("LandSetting.xml"), "Other", "Mode"))
        Assert.Equal("1", GetXmlSettingStr(Inst("LandSetting.xml"), "Other", "Keep"))
    End Sub

    <Fact>
    Public Sub AFailingRuleShowsItsErrorInTheResult()
        WriteFile(Pkg("LpMain.dll"), "new")
        ' The package holds no Missing.dll, so the first rule fails while the second can still
        ' run.
        WritePackage({"Missing.dll,,", "LpMain.dll,,"})

        Dim frmWait As FormWait = RunQuiet()

        Assert.Equal("アップデート時にエラーが発生しました。", FormControl(frmWait, "LabelMessage1").Text)
        ' The report starts with the full installed path, then error number 53, Visual Basic's
        ' "File not found", then the error text.
        Assert.StartsWith(InstallDir & "\Missing.dll" & vbCrLf & "エラー番号=53" & vbCrLf & "エラー内容=", frmWait.Message2)
        ' LpMain.dll holding "new" shows that the rules after the failing one still ran.
        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
    End Sub
End Class
