Imports System.IO
Imports System.Text

''' <summary>
''' The start, the folder dialog and the result window.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub QuietStartRunsThePackageAndShowsTheResult()
        WriteFile(Pkg("LpMain.dll"), "new")
        WritePackage({"LpMain.dll,,"})
        MakeDb(Inst("File/LpSet.mdb"), "CREATE TABLE Environ (ID INTEGER, SetName TEXT)", "INSERT INTO Environ VALUES (61, '2026,1.1.0')")

        Dim frmWait As FormWait = RunQuiet()

        Assert.Equal("new", File.ReadAllText(Inst("LpMain.dll")))
        Assert.Equal("2026,1.2.0", Query(Inst("File/LpSet.mdb"), "SELECT SetName FROM Environ WHERE ID=61"))
        Assert.Equal("アップデートが完了しました。", FormControl(frmWait, "LabelMessage1").Text)
        Assert.Equal("", frmWait.Message2)
        Assert.True(frmWait.ButtonOKEnabled)
    End Sub
End Class
