' Stand-in for the Windows Script Host shell object (ProgId WScript.Shell), which Mono lacks.
' CreateObject("WScript.Shell") finds this class beside EldeBex.exe. A link's Save writes a plain
' text file holding the link's values, one "Name=value" line each.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(ByVal sPath As String) As WshShortcut
        Return New WshShortcut(sPath)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly msPath As String

    Public Property TargetPath As String = ""
    Public Property Arguments As String = ""
    Public Property IconLocation As String = ""
    Public Property Description As String = ""
    Public Property WorkingDirectory As String = ""

    Friend Sub New(ByVal sPath As String)
        msPath = sPath
    End Sub

    Public Sub Save()
        File.WriteAllLines(msPath, {"TargetPath=" & TargetPath, "Arguments=" & Arguments,
                                    "IconLocation=" & IconLocation, "Description=" & Description,
                                    "WorkingDirectory=" & WorkingDirectory})
    End Sub
End Class
