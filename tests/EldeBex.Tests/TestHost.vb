''' <summary>
''' Runs xunit's console runner in this process on this assembly, one test at a time.
''' </summary>
Module TestHost
    Function Main() As Integer
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Return AppDomain.CurrentDomain.ExecuteAssembly(sDir & "xunit.console.exe",
            {sDir & "EldeBex.Tests.exe", "-noshadow", "-noappdomain", "-parallel", "none"})
    End Function
End Module
