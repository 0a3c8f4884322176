' Stand-in for the Jet database engine (Provider=Microsoft.Jet.OLEDB.4.0), which this machine
' lacks. EldeBex.exe.config registers JetProviderFactory as a DbProviderFactories provider and
' names it in the program's JetProviderName setting. Each .mdb is an SQLite file opened through
' Mono.Data.Sqlite, and the Jet SQL of the program's own statements is turned into SQLite SQL.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public NotInheritable Class JetProviderFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New JetProviderFactory

    Private Sub New()
        For Each typ As Type In {GetType(JetIsNull), GetType(JetInt), GetType(JetVal), GetType(JetLeft)}
            SqliteFunction.RegisterFunction(typ)
        Next
    End Sub

    Public Overrides Function CreateConnection() As DbConnection
        Return New JetConnection
    End Function
End Class

Public Class JetConnection
    Inherits DbConnection

    Private ReadOnly mcnnSqlite As New SqliteConnection
    Private msConnectionString As String = ""

    ''' <summary>
    ''' Takes the Jet connection string; its Data Source is the SQLite file, which must exist, as an
    ''' .mdb must. The password is not used.
    ''' </summary>
    Public Overrides Property ConnectionString As String
        Get
            Return msConnectionString
        End Get
        Set(value As String)
            msConnectionString = value
            ' Only the Data Source reaches SQLite, and the Jet OLEDB:Database Password that
            ' ConnectionOpen may add is dropped. A wrong or missing password therefore still opens
            ' the file, unlike Jet, which refuses a password-protected .mdb without the right
            ' password.
            mcnnSqlite.ConnectionString = "Data Source=" & DataSource & ";FailIfMissing=True"
        End Set
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Regex.Match(msConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value.Replace("\"c, Path.DirectorySeparatorChar)
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return mcnnSqlite.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return mcnnSqlite.State
        End Get
    End Property

    Public Overrides Sub Open()
        mcnnSqlite.Open()
    End Sub

    Public Overrides Sub Close()
        mcnnSqlite.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return mcnnSqlite.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New JetCommand(mcnnSqlite.CreateCommand())
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then mcnnSqlite.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class JetCommand
    Inherits DbCommand

    Private ReadOnly mcmdSqlite As SqliteCommand

    Friend Sub New(cmd As SqliteCommand)
        mcmdSqlite = cmd
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return mcmdSqlite.CommandText
        End Get
        Set(value As String)
            mcmdSqlite.CommandText = ToSqlite(value)
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return mcmdSqlite.CommandTimeout
        End Get
        Set(value As Integer)
            mcmdSqlite.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return mcmdSqlite.CommandType
        End Get
        Set(value As CommandType)
            mcmdSqlite.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean
        Get
            Return mcmdSqlite.DesignTimeVisible
        End Get
        Set(value As Boolean)
            mcmdSqlite.DesignTimeVisible = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return mcmdSqlite.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            mcmdSqlite.UpdatedRowSource = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            ' Reading or setting Connection throws here, unlike OleDbCommand, where the connection
            ' can be read and assigned. The command stays bound to the SQLite connection it was
            ' made from in CreateDbCommand.
            Throw New NotSupportedException()
        End Get
        Set(value As DbConnection)
            ' Assigning a connection throws here, where OleDbCommand would take the new one.
            Throw New NotSupportedException()
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return mcmdSqlite.Transaction
        End Get
        Set(value As DbTransaction)
            mcmdSqlite.Transaction = value
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return mcmdSqlite.Parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return mcmdSqlite.CreateParameter()
    End Function

    Public Overrides Sub Cancel()
        mcmdSqlite.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        mcmdSqlite.Prepare()
    End Sub

    Public Overrides Function ExecuteNonQuery() As Integer
        Return mcmdSqlite.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return mcmdSqlite.ExecuteScalar()
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return mcmdSqlite.ExecuteReader(behavior)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then mcmdSqlite.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Shared ReadOnly mrxLiteral As New Regex("'(?:[^']|'')*'")
    Private Shared ReadOnly mrxUpdateJoin As New Regex("^\s*UPDATE\s+(\S+)\s+INNER\s+JOIN\s+(\S+)\s+ON\s+(.+?)\s+SET\s+(.+?)(?:\s+WHERE\s+(.+?))?\s*;?\s*$",
                                                      RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    ''' <summary>
    ''' Jet SQL to SQLite SQL: IsNull() and Left() become the functions below (Int() and Val()
    ''' keep their names), and "UPDATE a INNER JOIN b ON c SET a.x=... [WHERE w]" becomes
    ''' "UPDATE a SET x=... FROM b WHERE (c) [AND (w)]". A column compared (<, >, <=, >=) with a
    ''' number is taken as a number, as Jet takes a text column. Text in quotes is left as it is.
    ''' </summary>
    Friend Shared Function ToSqlite(ByVal sSql As String) As String
        Dim colLiterals As New List(Of String)
        sSql = mrxLiteral.Replace(sSql, Function(m)
                                            colLiterals.Add(m.Value)
                                            Return ChrW(1) & (colLiterals.Count - 1) & ChrW(2)
                                        End Function)
        sSql = Regex.Replace(sSql, "\bIsNull\s*\(", "JETISNULL(", RegexOptions.IgnoreCase)
        sSql = Regex.Replace(sSql, "\bLeft\s*\(", "JETLEFT(", RegexOptions.IgnoreCase)
        sSql = Regex.Replace(sSql, "(?<![\w\].])((?:\[[^\]]+\]|\w+)(?:\.(?:\[[^\]]+\]|\w+))*)\s*(<=|>=|<(?!>)|>)(?=\s*-?\d)", "CAST($1 AS NUMERIC)$2")

        Dim mJoin As Match = mrxUpdateJoin.Match(sSql)
        If mJoin.Success Then
            Dim sTarget As String = mJoin.Groups(1).Value
            Dim sSet As String = Regex.Replace(mJoin.Groups(4).Value, "(^|,)\s*" & Regex.Escape(sTarget) & "\.", "$1")
            sSql = "UPDATE " & sTarget & " SET " & sSet & " FROM " & mJoin.Groups(2).Value & " WHERE (" & mJoin.Groups(3).Value & ")" &
                   If(mJoin.Groups(5).Success, " AND (" & mJoin.Groups(5).Value & ")", "")
        End If

        Return Regex.Replace(sSql, ChrW(1) & "(\d+)" & ChrW(2), Function(m) colLiterals(CInt(m.Groups(1).Value)))
    End Function
End Class

''' <summary>Jet's IsNull(x): 1 when x is Null.</summary>
<SqliteFunction(Name:="JETISNULL", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetIsNull
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        ' Gives 1 for Null, whereas Jet's IsNull gives Jet's True value, -1. A statement testing
        ' IsNull(x)=-1 therefore matches no rows here.
        Return If(IsDBNull(args(0)) OrElse args(0) Is Nothing, 1, 0)
    End Function
End Class

''' <summary>Jet's Int(x): the largest whole number not above x.</summary>
<SqliteFunction(Name:="INT", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetInt
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Return CLng(Math.Floor(CDbl(args(0))))
    End Function
End Class

''' <summary>Jet's Val(x): the number at the start of a text.</summary>
<SqliteFunction(Name:="VAL", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class JetVal
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Return Val(CStr(args(0)))
    End Function
End Class

''' <summary>Jet's Left(x, n).</summary>
<SqliteFunction(Name:="JETLEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class JetLeft
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If IsDBNull(args(0)) OrElse args(0) Is Nothing Then Return DBNull.Value
        Return Left(CStr(args(0)), CInt(args(1)))
    End Function
End Class
