Namespace LpInst
''' <summary>
''' Shortcut calls of the update steps; the work is done by LpInst2025.ModuleShortCut.
''' </summary>
Friend Class ClassHandleNativeMethodsFile

    ''' <summary>
    ''' Makes the folders and links a shortcut list file names (the REPAIRSHORTCUT rule).
    ''' </summary>
    Friend Shared Sub RepairShortCut(ByVal sInitPath As String)
        LpInst2025.ModuleShortCut.RepairShortCut(sInitPath)
    End Sub

    ''' <summary>
    ''' Makes a desktop link named by the Bootstrap ShortCut setting to the installed program.
    ''' The link takes its name as its description, so sDescription is not written.
    ''' </summary>
    Friend Shared Sub MakeShortCut(ByVal sTargetPath As String, ByVal sShortCut As String, ByVal sDescription As String)
        LpInst2025.ModuleShortCut.MakeShortCutDesktop(sTargetPath, sShortCut)
    End Sub

End Class
End Namespace
