Imports System.IO
Imports System.Text

Namespace LpInst
''' <summary>
''' Reads "key=value" lines under "[section]" of an INI file written in Shift-JIS.
''' </summary>
Friend Class ClassHandleIniFile

    Friend Property FileName As String = ""
    Friend Property Section As String = ""

    ''' <summary>
    ''' The value of a key in the section, without surrounding quotes; "" when it is missing.
    ''' Section and key names match in any case, as Windows reads them.
    ''' </summary>
    Friend Function GetString(ByVal sKey As String) As String
        Dim bInSection As Boolean = False
        For Each sLine As String In File.ReadAllLines(FileName, Encoding.GetEncoding(932))
            sLine = Trim(sLine)
            If sLine.StartsWith("[") Then
                bInSection = String.Equals(sLine, "[" & Section & "]", StringComparison.OrdinalIgnoreCase)
            ElseIf bInSection AndAlso InStr(sLine, "=") > 0 Then
                If String.Equals(Trim(Left(sLine, InStr(sLine, "=") - 1)), sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return Trim(Mid(sLine, InStr(sLine, "=") + 1)).Trim(""""c)
                End If
            End If
        Next
        Return ""
    End Function

End Class
End Namespace
