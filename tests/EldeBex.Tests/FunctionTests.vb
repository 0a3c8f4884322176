Imports System.IO

''' <summary>
''' The [Function] AFTER routines: data updates, each skipped once applied, and the routines that
''' stop at the registration check.
''' </summary>
Public Class FunctionTests
    Inherits ProgramTest

    ''' <summary>
    ''' A Version row holds a comma-joined version such as "2018,1,0" and a Comment. The tests seed
    ''' both and check what each update makes of them.
    ''' </summary>
    Private Const CREATE_VERSION As String = "CREATE TABLE Version (Version TEXT, Comment TEXT)"
    Private Const CREATE_EXPENSES As String = "CREATE TABLE Expenses (Big INTEGER, Mdl INTEGER, Sml INTEGER, Name TEXT)"
    ''' <summary>
    ''' Index is bracketed because INDEX is a reserved word in the database's SQL.
    ''' </summary>
    Private Const CREATE_CRI As String = "CREATE TABLE Cri (Code TEXT, cName TEXT, cStand TEXT, cUnit TEXT, [Index] INTEGER, Price1 INTEGER, Price2 INTEGER, " &
                                         "Price3 INTEGER, Price4 INTEGER, Price5 INTEGER, Price6 INTEGER, Price7 INTEGER, Price8 INTEGER, Price9 INTEGER, Price10 INTEGER)"

    ''' <summary>
    ''' Runs the package's functions, changes the target, runs them again and returns the target's
    ''' rows, so that a second run shows itself by undoing the change.
    ''' </summary>
    Private Function RunTwice(ByVal sFunction As String, ByVal sTarget As String, ByVal sChange As String, ByVal sQuery As String) As String
        WritePackage({}, {sFunction & ",AFTER,更新中..."})
        RunQuiet()
        ' A second application of the update would overwrite this change, so finding it in the
        ' returned rows shows that the second run skipped the update.
        MakeDbChange(sTarget, sChange)
        RunQuiet()
        Return Query(sTarget, sQuery)
    End Function

    Private Shared Sub MakeDbChange(ByVal sPath As String, ByVal sSql As String)
        ' The connection is closed at once, so the next run does not meet a connection this helper
        ' left open.
        Dim db As New ClassHandleDatabase With {.ConnectionPath = sPath}
        db.Execute(sSql)
        db.ConnectionClose()
    End Sub

    <Fact>
    Public Sub CriUpdateCopiesRowsAndPricesByPrefecture()
        Dim sTarget As String = Inst("File/平成30年度/LpCri.mdb")
        ' 地区名 maps price columns to regions: column 1 to Tokyo, column 2 to Osaka. Row 3's "×,80"
        ' is borne out by the expected result as 80% of column 1: 1000 gives Price3 800, and 500
        ' gives 400. Cri_Ind's range 000–100 covers both codes.
        MakeDb(sTarget, CREATE_CRI, "INSERT INTO Cri (Code, cName, cStand, cUnit, [Index], Price1, Price2, Price3) VALUES ('001','Pipe old','','m',1,900,1100,700)",
               "CREATE TABLE 地区名 (ID INTEGER, コメント TEXT)", "INSERT INTO 地区名 VALUES (1,'単価1,東京')", "INSERT INTO 地区名 VALUES (2,'単価2,大阪')",
               "INSERT INTO 地区名 VALUES (3,'単価1,×,80')", "CREATE TABLE Cri_Ind (ID INTEGER, StrtCode TEXT, EndCode TEXT)",
               "INSERT INTO Cri_Ind VALUES (1,'000','100')", CREATE_VERSION, "INSERT INTO Version VALUES ('2018,1,0','')")
        ' The package keeps its prices in prefecture-named columns. The expected result takes 東京都
        ' into Price1 and 大阪府 into Price2.
        MakeDb(Pkg("LpCri201811.mdb"), "CREATE TABLE Cri (Code TEXT, cName TEXT, cStand TEXT, cUnit TEXT, [Index] INTEGER, 東京都 INTEGER, 大阪府 INTEGER)",
               "INSERT INTO Cri VALUES ('001','Pipe','','m',1,1000,1200)", "INSERT INTO Cri VALUES ('002','Joint','','m',0,500,600)")

        Dim sRows As String = RunTwice("Update2018CriH3011", sTarget, "UPDATE Cri SET cName='edited' WHERE Code='001'",
                                       "SELECT Code, cName, [Index], Price1, Price2, Price3, Price4 FROM Cri ORDER BY Code")

        ' Row 001 keeps "edited" from between the runs, so the update ran only once. Price4 stays
        ' 0 because no 地区名 row maps column 4. The new row 002 is expected with Index 2.
        Assert.Equal("001|edited|1|1000|1200|800|0;002|Joint|2|500|600|400|0", sRows)
        ' The first run moves the version from 2018,1,0 to 2018,1,1, and that is what the second
        ' run finds.
        Assert.Equal("2018,1,1", Query(sTarget, "SELECT Version FROM Version"))
        ' LinkHikitugi is expected not to exist in the updated file.
        Assert.False(New ClassHandleDatabase With {.ConnectionPath = sTarget}.IsExistTable("LinkHikitugi"))
        Assert.True(File.Exists(Inst($"File/平成30年度/LpCri{ModuleMain.gsToday}.old")))
    End Sub

    <Fact>
    Public Sub ValUpdateKeepsTheUsersOwnRows()
        Dim sTarget As String = Inst("File/平成30年度/LpVal.mdb")
        ' U1 is absent from the package but must survive. Row 1 is replaced and row 2 is added.
        MakeDb(sTarget, "CREATE TABLE Val120 (Code TEXT, Name TEXT)", "INSERT INTO Val120 VALUES ('1','old')", "INSERT INTO Val120 VALUES ('U1','user')",
               CREATE_VERSION, "INSERT INTO Version VALUES ('2018,1,0','')")
        MakeDb(Pkg("LpVal201811.mdb"), "CREATE TABLE Val120 (Code TEXT, Name TEXT)", "INSERT INTO Val120 VALUES ('1','new')", "INSERT INTO Val120 VALUES ('2','added')")

        Dim sRows As String = RunTwice("Update2018ValH3011", sTarget, "UPDATE Val120 SET Name='edited' WHERE Code='1'", "SELECT * FROM Val120 ORDER BY Code")

        Assert.Equal("1|edited;2|added;U1|user", sRows)
        Assert.Equal("2018,1,1", Query(sTarget, "SELECT Version FROM Version"))
    End Sub

    <Fact>
    Public Sub ExpUpdateReplacesExpensesByKey()
        Dim sTarget As String = Inst("File/平成30年度/LpExp.mdb")
        ' The installed file starts at 2018,1,1 and is expected to end at 2018,1,2. Row (4,1,1) is
        ' expected to disappear, while (1,1,2), which the package also lacks, is kept.
        MakeDb(sTarget, CREATE_EXPENSES, "INSERT INTO Expenses VALUES (4,1,1,'gone')",
               "INSERT INTO Expenses VALUES (1,1,1,'old')", "INSERT INTO Expenses VALUES (1,1,2,'kept')",
               "CREATE TABLE ExpOption (Big INTEGER, Mdl INTEGER, Opt TEXT)", CREATE_VERSION, "INSERT INTO Version VALUES ('2018,1,1','')")
        ' The package's ExpOption row is expected to fill the empty installed ExpOption.
        MakeDb(Pkg("LpExp201811.mdb"), CREATE_EXPENSES, "INSERT INTO Expenses VALUES (1,1,1,'new')",
               "INSERT INTO Expenses VALUES (2,1,1,'added')", "CREATE TABLE ExpOption (Big INTEGER, Mdl INTEGER, Opt TEXT)", "INSERT INTO ExpOption VALUES (1,1,'opt')")

        Dim sRows As String = RunTwice("Update2018ExpH3011", sTarget, "UPDATE Expenses SET Name='edited' WHERE Big=1 AND Mdl=1 AND Sml=1",
                                       "SELECT * FROM Expenses ORDER BY Big, Mdl, Sml")

        Assert.Equal("1|1|1|edited;1|1|2|kept;2|1|1|added", sRows)
        Assert.Equal("1|1|opt", Query(sTarget, "SELECT * FROM ExpOption"))
        Assert.Equal("2018,1,2", Query(sTarget, "SELECT Version FROM Version"))
    End Sub

    <Fact>
    Public Sub ExpMaintenanceR0304BReplacesExpensesByBigMdlSml()
        Dim sTarget As String = Inst("File/2020年度/LpExp.mdb")
        ' The Comment already names R0304, and the update is expected to append R0304B to it.
        MakeDb(sTarget, CREATE_EXPENSES, "INSERT INTO Expenses VALUES (1,1,1,'old11')", "INSERT INTO Expenses VALUES (1,1,2,'old12')",
               "INSERT INTO Expenses VALUES (1,2,1,'kept')", CREATE_VERSION, "INSERT INTO Version VALUES ('2020,1,0',',メンテナンスR0304')")
        MakeDb(Pkg("LpExp2020R0304B.mdb"), CREATE_EXPENSES, "INSERT INTO Expenses VALUES (1,1,1,'new11')", "INSERT INTO Expenses VALUES (1,1,2,'new12')",
               "INSERT INTO Expenses VALUES (3,1,1,'added')")
        ' The package's holiday file is expected to be copied to the install root.
        WriteFile(Pkg("LpSijyouHolidayHosei.xml"), "<Hosei/>")

        Dim sRows As String = RunTwice("Update2020ExpR0304B", sTarget, "UPDATE Expenses SET Name='edited' WHERE Big=1 AND Mdl=1 AND Sml=1",
                                       "SELECT * FROM Expenses ORDER BY Big, Mdl, Sml")

        ' (1,1,2) takes the package value, (1,2,1) is kept, (3,1,1) is added, and (1,1,1) keeps
        ' the edit because the second run skipped the update.
        Assert.Equal("1|1|1|edited;1|1|2|new12;1|2|1|kept;3|1|1|added", sRows)
        Assert.Equal(",メンテナンスR0304,メンテナンスR0304B", Query(sTarget, "SELECT Comment FROM Version"))
        Assert.Equal("<Hosei/>", File.ReadAllText(Inst("LpSijyouHolidayHosei.xml")))
    End Sub

    <Fact>
    Public Sub SetUpdateReplacesSettingsByTypeAndName()
        Dim sTarget As String = Inst("File/LpSet.mdb")
        ' The two A rows differ only in Type, so the key must include Type: only Type 1 is
        ' replaced.
        MakeDb(sTarget, "CREATE TABLE Setting (Type INTEGER, Name TEXT, StrValue TEXT)", "INSERT INTO Setting VALUES (1,'A','old')",
               "INSERT INTO Setting VALUES (2,'A','kept')", CREATE_VERSION, "INSERT INTO Version VALUES ('2018,1,0','')")
        MakeDb(Pkg("LpSet201811.mdb"), "CREATE TABLE Setting (Type INTEGER, Name TEXT, StrValue TEXT)", "INSERT INTO Setting VALUES (1,'A','new')")

        Dim sRows As String = RunTwice("Update2018SetH3011", sTarget, "UPDATE Setting SET StrValue='edited' WHERE Type=1", "SELECT * FROM Setting ORDER BY Type")

        Assert.Equal("1|A|edited;2|A|kept", sRows)
        Assert.Equal("2018,1,1", Query(sTarget, "SELECT Version FROM Version"))
    End Sub

    <Fact>
    Public Sub LabourUpdateAddsAndPricesLabourOnce()
        Dim sTarget As String = Inst("File/平成30年度/LpCri.mdb")
        ' Row 81010001 starts with Price1 100. 地区名 maps column 1 to Tokyo, which selects the
        ' package's 東京都 prices.
        MakeDb(sTarget, CREATE_CRI, "INSERT INTO Cri (Code, cName, cStand, cUnit, [Index], Price1) VALUES ('81010001','Worker','','day',1,100)",
               "CREATE TABLE 地区名 (ID INTEGER, コメント TEXT)", "INSERT INTO 地区名 VALUES (1,'単価1,東京')",
               CREATE_VERSION, "INSERT INTO Version VALUES ('2018,1,1',',労務更新')")
        MakeDb(Pkg("LpCri2018H3104.mdb"), "CREATE TABLE Cri (Code TEXT, cName TEXT, cStand TEXT, cUnit TEXT, 東京都 INTEGER)",
               "INSERT INTO Cri VALUES ('81010001','Worker A','','day',20000)", "INSERT INTO Cri VALUES ('81010002','Helper','','day',15000)")

        ' Setting Price1 to 1 for the row the first run added checks that the second run neither
        ' re-adds nor reprices it.
        Dim sRows As String = RunTwice("Update2018CriH3104", sTarget, "UPDATE Cri SET Price1=1 WHERE Code='81010002'",
                                       "SELECT Code, cName, Price1, Price2 FROM Cri ORDER BY Code")

        ' The first run renames 81010001 and prices it at 20000, and adds 81010002 at 15000.
        ' Price2 stays 0 because only column 1 is mapped.
        Assert.Equal("81010001|Worker A|20000|0;81010002|Helper|1|0", sRows)
        Assert.Equal(",労務更新,労務更新H3104", Query(sTarget, "SELECT Comment FROM Version"))
    End Sub

    <Fact>
    Public Sub GardenMasterUpdateAddsTheHolidayOnce()
        Dim sTarget As String = Inst("File/LpMasta.mdb")
        ' OLD_MAP is a quoted SQL literal. The check below trims the quotes to compare it with the
        ' stored text.
        Const OLD_MAP As String = "'https://www.google.co.jp/maps/place/[ADRS]/'"
        MakeDb(sTarget, "CREATE TABLE Holidays (HolidayString TEXT)", "CREATE TABLE SetWord (ID INTEGER, Comment TEXT)",
               $"INSERT INTO SetWord VALUES (231, {OLD_MAP})", $"INSERT INTO SetWord VALUES (240, {OLD_MAP})",
               CREATE_VERSION, "INSERT INTO Version VALUES ('2014,1,0','')")

        Dim sRows As String = RunTwice("UpdateGarden3MastaH2912", sTarget, "UPDATE SetWord SET Comment='edited' WHERE ID=231", "SELECT * FROM Holidays")

        ' A single holiday row after two runs shows that it was added only once.
        Assert.Equal("山の日;08/11;;No;Yes;Yes", sRows)
        ' Row 240 is expected to keep its seeded text unchanged.
        Assert.Equal("231|edited;240|" & OLD_MAP.Trim("'"c), Query(sTarget, "SELECT * FROM SetWord ORDER BY ID"))
        ' The version moves from 2014,1,0 to 2015,1,1.
        Assert.Equal("2015,1,1", Query(sTarget, "SELECT Version FROM Version"))
    End Sub

    <Fact>
    Public Sub GardenRecodeUpdateClearsOnlyTextCodesFrom1000To9999()
        ' These are NowCode/Recode pairs. Only A's 1500 lies in 1000–9999 and is expected to be
        ' cleared. 500 and 10000 lie outside the range, and the row with an empty NowCode keeps
        ' 2000.
        Const ROWS As String = "('A','1500'), ('B','500'), ('C','10000'), ('','2000')"
        MakeDb(Inst("File/LpUke.mdb"), "CREATE TABLE Uke (UkeCode TEXT, MitumoriLandFile BIT)", "INSERT INTO Uke VALUES ('1',0)",
               "CREATE TABLE Ukes (UkeCode INTEGER, NowCode TEXT, Recode TEXT)", "INSERT INTO Ukes (NowCode, Recode) VALUES " & ROWS, "UPDATE Ukes SET UkeCode=1")
        ' LpFile.mdb's Nou_s gets the same pairs, and the same result is expected there.
        MakeDb(Inst("File/LpFile.mdb"), "CREATE TABLE Nou (NouCode INTEGER, UkeCode TEXT)", "INSERT INTO Nou VALUES (10,'1')",
               "CREATE TABLE Nou_s (NouCode INTEGER, NowCode TEXT, Recode TEXT)", "INSERT INTO Nou_s (NowCode, Recode) VALUES " & ROWS, "UPDATE Nou_s SET NouCode=10")
        WritePackage({}, {"UpdateGarden3MitDeleteRecodeH3004,AFTER,"})

        RunQuiet()

        ' Sorted by NowCode, the empty code comes first. Query renders the cleared Recode as
        ' nothing after the "|".
        Assert.Equal("|2000;A|;B|500;C|10000", Query(Inst("File/LpUke.mdb"), "SELECT NowCode, Recode FROM Ukes ORDER BY NowCode"))
        Assert.Equal("|2000;A|;B|500;C|10000", Query(Inst("File/LpFile.mdb"), "SELECT NowCode, Recode FROM Nou_s ORDER BY NowCode"))
    End Sub

    <Fact>
    Public Sub ResetSetEnvironStartDirectoryClearsTheMapName()
        ' Row 61 holds "2026,1.1.0". The expected "2026,1.2.0" matches the ExeVersion 1.2.0 that
        ' WritePackage writes.
        MakeDb(Inst("File/LpSet.mdb"), "CREATE TABLE Environ (ID INTEGER, SetName TEXT)", "INSERT INTO Environ VALUES (1,'Map')", "INSERT INTO Environ VALUES (61,'2026,1.1.0')")
        WritePackage({}, {"ResetSetEnvironStartDirectory,AFTER,"})

        RunQuiet()

        Assert.Equal("1|;61|2026,1.2.0", Query(Inst("File/LpSet.mdb"), "SELECT * FROM Environ ORDER BY ID"))
        Assert.True(File.Exists(Inst($"File/LpSet{ModuleMain.gsToday}.old")))
    End Sub

    <Fact>
    Public Sub CoverUpdatesRenameTheCompany()
        Dim sTarget As String = Inst("Cover/LpCover.mdb")
        ' Sorted by 種別, the rows come in the order 5, 98, 99.
        MakeDb(sTarget, "CREATE TABLE 印刷 (種別 INTEGER, Protect INTEGER, Ptn3 INTEGER, Data TEXT)", "INSERT INTO 印刷 VALUES (99,1,1,'北町青葉')",
               "INSERT INTO 印刷 VALUES (5,0,0,'㈱北町青葉')", "INSERT INTO 印刷 VALUES (98,1,1,'北町青葉')")

        WritePackage({}, {"UpdateCover_114Ryokuken,AFTER,"})
        RunQuiet()
        ' The text is read between the two runs, so each function's effect can be checked on its
        ' own.
        Dim sFirst As String = Query(sTarget, "SELECT Data FROM 印刷 ORDER BY 種別")
        WritePackage({}, {"UpdateCover_114Ryokuken2,AFTER,"})
        RunQuiet()

        ' After the first run, rows 5 and 99 are expected to change and row 98, the same text as
        ' 99, to stay as it was.
        Assert.Equal("㈱青葉;北町青葉;青　　葉", sFirst)
        ' The second run is expected to change only row 99's spacing, from two full-width spaces
        ' to a half-width space and a full-width one.
        Assert.Equal("㈱青葉;北町青葉;青 　葉", Query(sTarget, "SELECT Data FROM 印刷 ORDER BY 種別"))
    End Sub

    ''' <summary>
    ''' Each entry carries a fourth field after the text, and both entries are expected to stop at
    ''' the same message.
    ''' </summary>
    <Theory>
    <InlineData("Update2019CopyCriValR0110,AFTER,複写中...,123456789012")>
    <InlineData("Update2018CriInsertKB,AFTER,追加中...,12345")>
    Public Sub RegisteredOnlyUpdatesStopAtTheRegistrationCheck(ByVal sFunction As String)
        ' As in the dialog's ChkNumber case, this InstList.ini holds no valid key.
        WriteFile(Inst("InstList.ini"), "CdNo,01180030" & vbCrLf & "KeyCode,12345678" & vbCrLf)
        WriteFile(Pkg("LpCri.mdb"), "new")
        ' An installed 2019 LpCri.mdb with known text lets the test see whether anything was
        ' copied over it.
        WriteFile(Inst("File/2019年度/LpCri.mdb"), "old")
        WritePackage({}, {sFunction})

        RunQuiet()

        ' Exactly one message box is expected: the registration refusal.
        Assert.Equal({"登録されている情報が違います。処理を中止します。"}, MessageTexts)
        ' The installed file still holding "old" shows that the check stopped the routine before
        ' any copy.
        Assert.Equal("old", File.ReadAllText(Inst("File/2019年度/LpCri.mdb")))
    End Sub
End Class
