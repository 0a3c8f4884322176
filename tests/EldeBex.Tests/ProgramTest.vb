Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Text

''' <summary>
''' Base of the tests: lays out an update package in the program's TEST folder (the program's own
''' _Test switch), an installed product and the LandPlan settings that point at it, then starts
''' the program's Main. Message boxes the program shows are read and closed.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Friend Shared ReadOnly AppDir As String = AppDomain.CurrentDomain.BaseDirectory
    Friend Shared ReadOnly PackageDir As String = Path.Combine(AppDir, "TEST")
    Friend Shared ReadOnly LandPlanDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "LandPlan")
    Friend Shared ReadOnly InstallDir As String = Path.Combine(Path.GetTempPath(), "EldeBexTest", "inst")
    Friend ReadOnly MessageTexts As New List(Of String)

    Protected Sub New()
        For Each sDir As String In {PackageDir, InstallDir}
            If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
            Directory.CreateDirectory(sDir)
        Next
        Directory.CreateDirectory(LandPlanDir)
        File.WriteAllText(Path.Combine(AppDir, "_Test"), "")
        File.WriteAllText(Inst("LpML.exe"), "installed")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Path.Combine(AppDir, "_Test"))
        For Each sFile As String In {"LpML2000.xml", "LpML2000.ini", "LpCL2000.ini", "LandPlan.Ini"}
            File.Delete(Path.Combine(LandPlanDir, sFile))
        Next
    End Sub

    Friend Shared Function Inst(ByVal sPath As String) As String
        Return Path.Combine(InstallDir, sPath)
    End Function

    Friend Shared Function Pkg(ByVal sPath As String) As String
        Return Path.Combine(PackageDir, sPath)
    End Function

    Friend Shared Sub WriteFile(ByVal sPath As String, ByVal sText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllText(sPath, sText)
    End Sub

    ''' <summary>
    ''' Writes the package's LpInst.xml: Bootstrap keys of an ML 2026 product (sBootstrap comes first,
    ''' so its keys win), the BootstrapFiles rules and the Function entries.
    ''' </summary>
    Friend Shared Sub WritePackage(ByVal sRules() As String, Optional ByVal sFunctions() As String = Nothing, Optional ByVal sBootstrap As String = "")
        Dim sb As New StringBuilder("<LpInst><Bootstrap>" & sBootstrap & "<ExeYear>2026</ExeYear><InstModel>50</InstModel><ExeName>LpML.exe</ExeName>" &
                                    "<ExeTitle>LandPlan ML</ExeTitle><ExeVersion>1.2.0</ExeVersion></Bootstrap><BootstrapFiles>")
        For i As Integer = 1 To sRules.Length
            sb.Append($"<File{i}>{SecurityElement.Escape(sRules(i - 1))}</File{i}>")
        Next
        sb.Append("</BootstrapFiles><Function>")
        For i As Integer = 1 To If(sFunctions, {}).Length
            sb.Append($"<Function{i}>{SecurityElement.Escape(sFunctions(i - 1))}</Function{i}>")
        Next
        WriteFile(Pkg("LpInst.xml"), sb.Append("</Function></LpInst>").ToString())
    End Sub

    ''' <summary>
    ''' LpML2000.xml in the LandPlan settings: the installed folder and its update day.
    ''' </summary>
    Friend Shared Sub WriteLandPlanXml(ByVal dtUpdateDay As Date)
        WriteFile(Path.Combine(LandPlanDir, "LpML2000.xml"),
                  $"<Setting><ML2026><InstPath>{InstallDir}</InstPath><UpdateDay>{dtUpdateDay:yyyy\/MM\/dd}</UpdateDay></ML2026></Setting>")
    End Sub

    ''' <summary>
    ''' Starts the program as EldeBex.exe without arguments. dialogStep is given the program's open
    ''' window each time the program waits, once no message box is open.
    ''' </summary>
    Friend Function RunProgram(Optional ByVal dialogStep As Action(Of Form) = Nothing) As FormWait
        Dim bBusy As Boolean = False
        Dim bTimedOut As Boolean = False
        Dim dtDeadline As Date = Now.AddSeconds(30)
        Using tmr As New Timer With {.Interval = 50}
            ' The step runs after the tick, so that a message box it opens is closed by later ticks.
            ' Windows still open at the deadline are closed, and the test fails instead of waiting.
            AddHandler tmr.Tick, Sub()
                                     Dim colForms As List(Of Form) = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToList()
                                     Dim frmBox As Form = colForms.FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                                     If Now > dtDeadline Then
                                         bTimedOut = True
                                         colForms.ForEach(Sub(f)
                                                              f.Enabled = True
                                                              f.Close()
                                                          End Sub)
                                     ElseIf frmBox IsNot Nothing Then
                                         MessageTexts.Add(CStr(frmBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frmBox)))
                                         frmBox.Close()
                                     ElseIf dialogStep IsNot Nothing AndAlso colForms.Count > 0 AndAlso Not bBusy Then
                                         bBusy = True
                                         colForms.Last().BeginInvoke(Sub()
                                                                         dialogStep(colForms.Last())
                                                                         bBusy = False
                                                                     End Sub)
                                     End If
                                 End Sub
            tmr.Start()
            ModuleMain.Main()
        End Using
        Assert.False(bTimedOut, "The program's windows were still open after 30 seconds.")
        Return ModuleMain.DialogWait
    End Function

    ''' <summary>
    ''' Starts the program with today as the installed product's update day (quiet mode).
    ''' </summary>
    Friend Function RunQuiet() As FormWait
        WriteLandPlanXml(Today)
        Return RunProgram()
    End Function

    ''' <summary>
    ''' Starts the program with yesterday as the update day, presses OK in the folder dialog on the
    ''' installed folder, then Cancel. True when the dialog was still open for Cancel.
    ''' </summary>
    Friend Function RunDialogOkThenCancel() As Boolean
        WriteLandPlanXml(Today.AddDays(-1))
        Dim nStep As Integer = 0
        Dim bStayedOpen As Boolean = False
        RunProgram(Sub(frm)
                       Dim frmPath As FormTargetPath = CType(frm, FormTargetPath)
                       nStep += 1
                       If nStep = 1 Then
                           frmPath.TextDir.Text = InstallDir
                           frmPath.ButtonOK.PerformClick()
                       Else
                           bStayedOpen = frmPath.Visible
                           frmPath.ButtonCancel.PerformClick()
                       End If
                   End Sub)
        Return bStayedOpen
    End Function

    ''' <summary>
    ''' A control of a form, found by its name.
    ''' </summary>
    Friend Shared Function FormControl(ByVal frm As Form, ByVal sName As String) As Control
        Return CType(frm.GetType().GetProperty(sName, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(frm), Control)
    End Function

    ''' <summary>
    ''' Makes a database file holding what the statements make.
    ''' </summary>
    Friend Shared Sub MakeDb(ByVal sPath As String, ByVal ParamArray sSql() As String)
        WriteFile(sPath, "")
        Dim db As New ClassHandleDatabase With {.ConnectionPath = sPath}
        For Each s As String In sSql
            db.Execute(s)
        Next
        db.ConnectionClose()
    End Sub

    ''' <summary>
    ''' A query's rows as text: fields joined by "|", rows by ";".
    ''' </summary>
    Friend Shared Function Query(ByVal sPath As String, ByVal sSql As String) As String
        Dim db As New ClassHandleDatabase With {.ConnectionPath = sPath}
        Using dt As DataTable = db.DataTable(sSql)
            db.ConnectionClose()
            Return String.Join(";", From row As DataRow In dt.Rows Select String.Join("|", row.ItemArray.Select(Function(v) ThatsNull(v))))
        End Using
    End Function
End Class
