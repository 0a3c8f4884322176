Imports System.IO

''' <summary>
''' The table rules of BootstrapFiles.
''' </summary>
Public Class DatabaseRuleTests
    Inherits ProgramTest

    ''' <summary>
    ''' Both the package copy and the installed copy build Setting with these columns, and the rules
    ''' below key on Type and Name.
    ''' </summary>
    Private Const CREATE_SETTING As String = "CREATE TABLE Setting (Type INTEGER, Name TEXT, StrValue TEXT)"

    <Fact>
    Public Sub TableRuleReplacesAndAddsRowsByKey()
        ' The package holds A with a changed value and C as a new row. The installed copy holds A
        ' with the old value and B, which the package lacks. Keyed on Type,Name, the expected
        ' merge is A from the package, B kept and C added.
        MakeDb(Pkg("LpSet.mdb"), CREATE_SETTING, "INSERT INTO Setting VALUES (1,'A','new')", "INSERT INTO Setting VALUES (1,'C','added')")
        MakeDb(Inst("File/LpSet.mdb"), CREATE_SETTING, "INSERT INTO Setting VALUES (1,'A','old')", "INSERT INTO Setting VALUES (1,'B','user')")
        ' A rule is "file,folder,option": LpSet.mdb in the install's File folder, with option
        ' TABLE;Setting;Type,Name. The option's parts are split by semicolons and its key columns
        ' by commas.
        WritePackage({"LpSet.mdb,File,TABLE;Setting;Type,Name"})

        RunQuiet()

        Assert.Equal("1|A|new;1|B|user;1|C|added", Query(Inst("File/LpSet.mdb"), "SELECT * FROM Setting ORDER BY Name"))
        ' The test expects no Temp.mdb to be left in the File folder once the rule has run.
        Assert.False(File.Exists(Inst("File/Temp.mdb")))
    End Sub

    <Fact>
    Public Sub OpenChkAndTableCopyRulesReplaceTheWholeTable()
        MakeDb(Pkg("LpFile.mdb"), "CREATE TABLE OpenChk (ID INTEGER, Name TEXT)", "INSERT INTO OpenChk VALUES (1,'new')")
        MakeDb(Pkg("LpSource.mdb"), "CREATE TABLE Word (Code TEXT, Word TEXT)", "INSERT INTO Word VALUES ('w2','new')")
        ' The installed OpenChk has two rows, so finding only 1|new afterwards shows that the
        ' table was replaced and not merged.
        MakeDb(Inst("File/LpFile.mdb"), "CREATE TABLE OpenChk (ID INTEGER, Name TEXT)", "INSERT INTO OpenChk VALUES (1,'old')",
               "INSERT INTO OpenChk VALUES (2,'old')", "CREATE TABLE Word (Code TEXT, Word TEXT)", "INSERT INTO Word VALUES ('w1','old')")
        ' TABLE(OPENCHK) names no key columns. TABLECOPY;Word is expected to take Word from the
        ' package's LpSource.mdb, because the package's LpFile.mdb holds no Word table.
        WritePackage({"LpFile.mdb,File,TABLE(OPENCHK)", "LpFile.mdb,File,TABLECOPY;Word"})

        RunQuiet()

        Assert.Equal("1|new", Query(Inst("File/LpFile.mdb"), "SELECT * FROM OpenChk"))
        Assert.Equal("w2|new", Query(Inst("File/LpFile.mdb"), "SELECT * FROM Word"))
    End Sub

    <Fact>
    Public Sub TableCopyVersionCopiesUntilTheVersionIsReached()
        ' The rule's options are read upper-cased, the source file's name too.
        MakeDb(Pkg("LPSOURCE.MDB"), CREATE_SETTING, "INSERT INTO Setting VALUES (1,'A','new')")
        MakeDb(Inst("File/LpSet.mdb"), CREATE_SETTING, "INSERT INTO Setting VALUES (1,'A','old')",
               "CREATE TABLE Version (Version TEXT, Comment TEXT)", "INSERT INTO Version VALUES ('2026,1,1','')")
        ' The part after the key columns is split on "|": an empty part, the source file, then
        ' 2026, 1 and 2. The test expects these to become the Version row "2026,1,2" after the
        ' copy.
        WritePackage({"LpSet.mdb,File,TABLECOPYVERSION;Setting;Type,Name;|LPSOURCE.MDB|2026|1|2|TRUE"})

        RunQuiet()
        ' The source is rebuilt with "newer" for a second run. The installed version is now
        ' 2026,1,2, so the row is expected to stay "new".
        MakeDb(Pkg("LPSOURCE.MDB"), CREATE_SETTING, "INSERT INTO Setting VALUES (1,'A','newer')")
        RunQuiet()

        Assert.Equal("1|A|new", Query(Inst("File/LpSet.mdb"), "SELECT * FROM Setting"))
        Assert.Equal("2026,1,2", Query(Inst("File/LpSet.mdb"), "SELECT Version FROM Version"))
        ' A dated .old copy of LpSet.mdb is expected. ModuleMain.gsToday supplies the date part of
        ' its name.
        Assert.True(File.Exists(Inst($"File/LpSet{ModuleMain.gsToday}.old")))
    End Sub

    <Fact>
    Public Sub TableCopyVersionReportsAFailedCopyAndLeavesTheVersion()
        ' The source has no Setting table, so the copy has nothing to read and is expected to
        ' fail.
        MakeDb(Pkg("LPSOURCE.MDB"), "CREATE TABLE Other (ID INTEGER)")
        MakeDb(Inst("File/LpSet.mdb"), CREATE_SETTING, "CREATE TABLE Version (Version TEXT, Comment TEXT)", "INSERT INTO Version VALUES ('2026,1,1','')")
        WritePackage({"LpSet.mdb,File,TABLECOPYVERSION;Setting;Type,Name;|LPSOURCE.MDB|2026|1|2|TRUE"})

        Dim frmWait As FormWait = RunQuiet()

        Assert.Equal("アップデート時にエラーが発生しました。", FormControl(frmWait, "LabelMessage1").Text)
        ' Message2 is expected to name the failing file, then a line starting "エラー番号=".
        Assert.Contains("LpSet.mdb" & vbCrLf & "エラー番号=", frmWait.Message2)
        ' A failed copy must leave the installed version at 2026,1,1, so that a later run tries
        ' the copy again.
        Assert.Equal("2026,1,1", Query(Inst("File/LpSet.mdb"), "SELECT Version FROM Version"))
    End Sub

    <Fact>
    Public Sub TableCopyVersionWithoutAVersionAsksForItsArguments()
        ' The version part starts with 0, and no installed database exists either.
        WritePackage({"LpSet.mdb,File,TABLECOPYVERSION;Setting;Type;|LPSOURCE.MDB|0|1|2|TRUE"})

        RunQuiet()

        ' MessageTexts collects the text of every message box the run closed, so comparing it to a
        ' one-item array also proves that no other box appeared.
        Assert.Equal({"引数を確認してください"}, MessageTexts)
    End Sub
End Class
