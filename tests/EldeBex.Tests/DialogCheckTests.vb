Imports System.IO

''' <summary>
''' The folder dialog's checks: each failing check shows its message and keeps the dialog open.
''' </summary>
Public Class DialogCheckTests
    Inherits ProgramTest

    <Theory>
    <InlineData("ChkExeName", "指定したフォルダには LandPlan ML がインストールされていません。")>
    <InlineData("ChkExeVersion", "指定したフォルダには既に新しいプログラムがインストールされています。")>
    <InlineData("ChkExeYear", "指定したフォルダの LandPlan ML はバージョンが違います。")>
    <InlineData("ChkNumber", "アップデート対象ではありません。")>
    <InlineData("ChkLoading", "LpMain.dll は現在使用中です。終了してから再度実行して下さい。")>
    <InlineData("SourceFile", "Missing.dll が存在しません。")>
    Public Sub AFailingCheckKeepsTheDialogOpen(ByVal sCheck As String, ByVal sMessage As String)
        Dim sBootstrap As String = $"<{sCheck}>1</{sCheck}>"
        Dim sRules() As String = {"LpMain.dll,,"}
        WriteFile(Pkg("LpMain.dll"), "new")
        WriteFile(Inst("LpMain.dll"), "old")
        Select Case sCheck
            Case "ChkExeName"
                File.Delete(Inst("LpML.exe"))
            Case "ChkExeVersion"
                ' The installed program is 2.0.10, so 2.0.9 is no update.
                File.Copy(GetType(DialogCheckTests).Assembly.Location, Inst("LpML.exe"), True)
                sBootstrap &= "<ExeVersion>2.0.9</ExeVersion>"
            Case "ChkExeYear"
                MakeDb(Inst("File/LpSet.mdb"), "CREATE TABLE Environ (ID INTEGER, SetName TEXT)", "INSERT INTO Environ VALUES (61, '2025,1.0.0')")
            Case "ChkNumber"
                ' The registration check stays in force: this InstList.ini holds no valid key.
                sBootstrap = "<ChkNumber>12345</ChkNumber>"
                WriteFile(Inst("InstList.ini"), "CdNo,01180030" & vbCrLf & "KeyCode,12345678" & vbCrLf)
            Case "SourceFile"
                ' A DELETE rule needs no source file; a copy rule does.
                sBootstrap = ""
                sRules = {"Gone.dll,,DELETE", "Missing.dll,,", "LpMain.dll,,"}
        End Select
        WritePackage(sRules, sBootstrap:=sBootstrap)

        Dim bStayedOpen As Boolean
        Using fsHeld As New FileStream(Inst("LpMain.dll"), FileMode.Open, FileAccess.Read, If(sCheck = "ChkLoading", FileShare.None, FileShare.ReadWrite))
            bStayedOpen = RunDialogOkThenCancel()
        End Using

        Assert.True(bStayedOpen)
        Assert.Single(MessageTexts)
        Assert.Contains(sMessage, MessageTexts(0))
        Assert.Equal("old", File.ReadAllText(Inst("LpMain.dll")))
    End Sub
End Class
