Imports System.IO

Namespace LpHandleDao
''' <summary>
''' Work on a whole .mdb file through DAO.
''' </summary>
Friend Class ClassHandleDao

    Private Const DB_VERSION40 As Integer = 64

    ''' <summary>
    ''' Brings a database that replaced an installed one to the Jet 4.0 format, compacted.
    ''' </summary>
    Friend Sub ChangeMdb(ByVal sPath As String)
        Dim objEngine As Object = CreateObject("DAO.DBEngine.36")
        Dim sTemp As String = sPath & ".tmp"
        If File.Exists(sTemp) Then File.Delete(sTemp)
        objEngine.CompactDatabase(sPath, sTemp, , DB_VERSION40)
        File.Delete(sPath)
        File.Move(sTemp, sPath)
    End Sub

End Class
End Namespace
