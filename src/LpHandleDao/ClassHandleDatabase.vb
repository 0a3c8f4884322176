Imports System.Configuration
Imports System.Data.Common

Namespace LpHandleDao
''' <summary>
''' One Jet database (.mdb) through the OLE DB provider: connection, statements and new rows.
''' Values given with a statement fill its "?" places in order.
''' </summary>
Friend Class ClassHandleDatabase

    ''' <summary>
    ''' The provider of the Jet engine: the OLE DB provider, unless the config's JetProviderName
    ''' names another one registered in its DbProviderFactories.
    ''' </summary>
    Private Shared ReadOnly msProviderName As String = If(ConfigurationManager.AppSettings("JetProviderName"), "System.Data.OleDb")

    Private mcnnDb As DbConnection
    Private msAddTable As String = ""
    Private ReadOnly mcolAddFields As New List(Of String)
    Private ReadOnly mcolAddValues As New List(Of Object)

    Friend Property ConnectionPath As String = ""

    Friend Sub ConnectionOpen(Optional ByVal sPassword As String = "")
        ConnectionClose()
        Dim sConnect As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ConnectionPath
        If sPassword <> "" Then sConnect &= ";Jet OLEDB:Database Password=" & sPassword
        mcnnDb = DbProviderFactories.GetFactory(msProviderName).CreateConnection()
        mcnnDb.ConnectionString = sConnect
        mcnnDb.Open()
    End Sub

    ''' <summary>
    ''' Closes and releases the connection; the argument is taken as the callers give it.
    ''' </summary>
    Friend Sub ConnectionClose(Optional ByVal sArgument As String = "")
        If mcnnDb IsNot Nothing Then mcnnDb.Dispose()
        mcnnDb = Nothing
    End Sub

    Friend Sub ConnectionDispose()
        ConnectionClose()
    End Sub

    Private Function CreateCommand(ByVal sSql As String, ByVal vValues() As Object) As DbCommand
        ' ModuleFunctionEtc sets only ConnectionPath before Execute, so the connection opens here.
        If mcnnDb Is Nothing Then ConnectionOpen()
        Dim cmd As DbCommand = mcnnDb.CreateCommand()
        cmd.CommandText = sSql
        For Each vValue As Object In vValues
            Dim prm As DbParameter = cmd.CreateParameter()
            prm.Value = If(vValue, DBNull.Value)
            cmd.Parameters.Add(prm)
        Next
        Return cmd
    End Function

    Friend Function Execute(ByVal sSql As String, ByVal ParamArray vValues() As Object) As Integer
        Using cmd As DbCommand = CreateCommand(sSql, vValues)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Function ExecuteScalar(ByVal sSql As String) As Object
        Using cmd As DbCommand = CreateCommand(sSql, {})
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Friend Function ExecuteScalarInteger(ByVal sSql As String) As Integer
        Return ThatsNullInt(ExecuteScalar(sSql))
    End Function

    Friend Function ExecuteScalarString(ByVal sSql As String) As String
        Return ThatsNull(ExecuteScalar(sSql))
    End Function

    ''' <summary>
    ''' The rows a query gives, in a table the caller disposes.
    ''' </summary>
    Friend Function DataTable(ByVal sSql As String, ByVal ParamArray vValues() As Object) As System.Data.DataTable
        Dim dt As New System.Data.DataTable
        Using cmd As DbCommand = CreateCommand(sSql, vValues), rdr As DbDataReader = cmd.ExecuteReader()
            dt.Load(rdr)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Starts a new row of a table; AddData gives its fields and AddUpdate writes it.
    ''' </summary>
    Friend Sub AddNew(ByVal sTable As String)
        msAddTable = sTable
        mcolAddFields.Clear()
        mcolAddValues.Clear()
    End Sub

    Friend Sub AddData(ByVal sField As String, ByVal vValue As Object)
        mcolAddFields.Add("[" & sField & "]")
        mcolAddValues.Add(vValue)
    End Sub

    Friend Sub AddUpdate()
        Execute("INSERT INTO [" & msAddTable & "] (" & String.Join(",", mcolAddFields) & ") VALUES (" &
                String.Join(",", mcolAddFields.Select(Function(s) "?")) & ");", mcolAddValues.ToArray())
    End Sub

    Friend Function IsExistTable(ByVal sTable As String) As Boolean
        Try
            DataTable("SELECT * FROM [" & sTable & "] WHERE 1=0;").Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Friend Function IsExistDbField(ByVal sTable As String, ByVal sField As String) As Boolean
        Try
            Using dt As System.Data.DataTable = DataTable("SELECT * FROM [" & sTable & "] WHERE 1=0;")
                Return dt.Columns.Contains(sField)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
