Namespace LpHandleDao
''' <summary>
''' Table work between two databases and the Version table of a database. New statements take
''' their values as parameters.
''' </summary>
Module ModuleHandleDatabase

    ''' <summary>
    ''' The user's own rows of tables under refresh, kept from HikitugiUserDataBefore to
    ''' HikitugiUserDataAfter, by database path and table.
    ''' </summary>
    Private ReadOnly mdicUserData As New Dictionary(Of String, DataTable)

#Region "テーブルコピー"
    ''' <summary>
    ''' Copies rows of a source table into a target table. sTables is "Table" or
    ''' "SourceTable,TargetTable"; sWhere picks the rows. With key fields (comma separated) a source
    ''' row replaces the target row with the same key, or is added; without them the target rows
    ''' are replaced by the source's. Only fields both tables have are copied.
    ''' </summary>
    Friend Sub CopyTable(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTables As String, Optional ByVal sWhere As String = "", Optional ByVal sKeyFields As String = "")
        Dim sNames() As String = Split(sTables, ",")
        Dim sTarget As String = Trim(sNames(UBound(sNames)))
        Dim sCondition As String = If(ThatsNull(sWhere) = "", "", " WHERE " & sWhere)
        Dim sKeys() As String = GetKeyFields(sKeyFields)

        Using dtSource As DataTable = dbSource.DataTable("SELECT * FROM [" & Trim(sNames(0)) & "]" & sCondition & ";"),
              dtTarget As DataTable = dbTarget.DataTable("SELECT * FROM [" & sTarget & "] WHERE 1=0;")
            Dim sFields As List(Of String) = (From col As DataColumn In dtSource.Columns
                                              Where dtTarget.Columns.Contains(col.ColumnName)
                                              Select col.ColumnName).ToList()
            If sKeys.Length = 0 Then dbTarget.Execute("DELETE FROM [" & sTarget & "]" & sCondition & ";")

            For Each row As DataRow In dtSource.Rows
                If sKeys.Length > 0 Then
                    Dim vValues As Object() = sFields.Select(Function(s) row(s)).Concat(sKeys.Select(Function(s) row(s))).ToArray()
                    If dbTarget.Execute("UPDATE [" & sTarget & "] SET " & String.Join(",", sFields.Select(Function(s) "[" & s & "]=?")) &
                                        " WHERE " & GetKeyCondition(sKeys) & ";", vValues) > 0 Then Continue For
                End If
                dbTarget.AddNew(sTarget)
                For Each sField As String In sFields
                    dbTarget.AddData(sField, row(sField))
                Next
                dbTarget.AddUpdate()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The TABLE and TABLECOPY options "TABLE;table;key fields;target table" as ProcInstall splits
    ''' them: the table is copied into the target table, or into the table of its own name.
    ''' </summary>
    Friend Sub CopyTable2(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTable As String, ByVal sKeyFields As String, ByVal sTargetTable As String)
        CopyTable(dbSource, dbTarget, sTable & If(ThatsNull(sTargetTable) = "", "", "," & sTargetTable), "", sKeyFields)
    End Sub

    ''' <summary>
    ''' Deletes from the target table the rows whose key fields match a row of the source table:
    ''' sTables is "SourceTable,TargetTable", as with CopyTable.
    ''' </summary>
    Friend Sub DeleteTable(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTables As String, Optional ByVal sWhere As String = "", Optional ByVal sKeyFields As String = "")
        Dim sNames() As String = Split(sTables, ",")
        Dim sKeys() As String = GetKeyFields(sKeyFields)
        Using dtSource As DataTable = dbSource.DataTable("SELECT * FROM [" & Trim(sNames(0)) & "]" & If(ThatsNull(sWhere) = "", "", " WHERE " & sWhere) & ";")
            For Each row As DataRow In dtSource.Rows
                dbTarget.Execute("DELETE FROM [" & Trim(sNames(UBound(sNames))) & "] WHERE " & GetKeyCondition(sKeys) & ";",
                                 sKeys.Select(Function(s) row(s)).ToArray())
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Makes the source table reachable in the target under another name, as a table holding
    ''' its rows; the callers drop it after use.
    ''' </summary>
    Friend Sub MakeLinkTable(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTable As String, ByVal sLinkName As String)
        Using dtSource As DataTable = dbSource.DataTable("SELECT * FROM [" & sTable & "] WHERE 1=0;")
            dbTarget.Execute("CREATE TABLE [" & sLinkName & "] (" &
                             String.Join(",", From col As DataColumn In dtSource.Columns Select "[" & col.ColumnName & "] " & GetJetType(col.DataType)) & ");")
        End Using
        CopyTable(dbSource, dbTarget, sTable & "," & sLinkName)
    End Sub

    Private Function GetJetType(ByVal typField As Type) As String
        Select Case Type.GetTypeCode(typField)
            Case TypeCode.String : Return "TEXT(255)"
            Case TypeCode.Byte : Return "BYTE"
            Case TypeCode.Int16 : Return "SHORT"
            Case TypeCode.Int32, TypeCode.Int64 : Return "LONG"
            Case TypeCode.Single : Return "SINGLE"
            Case TypeCode.Double : Return "DOUBLE"
            Case TypeCode.Decimal : Return "CURRENCY"
            Case TypeCode.DateTime : Return "DATETIME"
            Case TypeCode.Boolean : Return "BIT"
            Case Else : Return "LONGTEXT"
        End Select
    End Function

    Private Function GetKeyFields(ByVal sKeyFields As String) As String()
        If ThatsNull(sKeyFields) = "" Then Return New String() {}
        Return Split(sKeyFields, ",").Select(Function(s) Trim(s)).ToArray()
    End Function

    Private Function GetKeyCondition(ByVal sKeys() As String) As String
        Return String.Join(" AND ", sKeys.Select(Function(s) "[" & s & "]=?"))
    End Function
#End Region

#Region "ユーザーデータ引継ぎ"
    ''' <summary>
    ''' The key of a table's rows: "ValCode" for the detail tables (ValNNNs), "Code" for the others.
    ''' </summary>
    Private Function GetUserDataKey(ByVal sTable As String) As String
        Return If(sTable.EndsWith("s"), "ValCode", "Code")
    End Function

    ''' <summary>
    ''' Keeps the target's rows whose key the source table does not have (the user's own rows)
    ''' before the table is refreshed from the source.
    ''' </summary>
    Friend Sub HikitugiUserDataBefore(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTable As String)
        Dim sKey As String = GetUserDataKey(sTable)
        Dim dtUser As DataTable = dbTarget.DataTable("SELECT * FROM [" & sTable & "];")
        Using dtSource As DataTable = dbSource.DataTable("SELECT [" & sKey & "] FROM [" & sTable & "];")
            Dim colKeys As New HashSet(Of String)(From row As DataRow In dtSource.Rows Select ThatsNull(row(0)))
            For Each row As DataRow In dtUser.Select()
                If colKeys.Contains(ThatsNull(row(sKey))) Then row.Delete()
            Next
        End Using
        dtUser.AcceptChanges()
        mdicUserData(dbTarget.ConnectionPath & "|" & sTable) = dtUser
    End Sub

    ''' <summary>
    ''' Puts back the rows HikitugiUserDataBefore kept whose key the refreshed table lacks.
    ''' </summary>
    Friend Sub HikitugiUserDataAfter(ByVal dbSource As ClassHandleDatabase, ByVal dbTarget As ClassHandleDatabase, ByVal sTable As String)
        Dim sKey As String = GetUserDataKey(sTable)
        Dim sName As String = dbTarget.ConnectionPath & "|" & sTable
        Using dtUser As DataTable = mdicUserData(sName),
              dtTarget As DataTable = dbTarget.DataTable("SELECT [" & sKey & "] FROM [" & sTable & "];")
            mdicUserData.Remove(sName)
            Dim colKeys As New HashSet(Of String)(From row As DataRow In dtTarget.Rows Select ThatsNull(row(0)))
            For Each row As DataRow In dtUser.Rows
                If colKeys.Contains(ThatsNull(row(sKey))) Then Continue For
                dbTarget.AddNew(sTable)
                For Each col As DataColumn In dtUser.Columns
                    dbTarget.AddData(col.ColumnName, row(col))
                Next
                dbTarget.AddUpdate()
            Next
        End Using
    End Sub
#End Region

#Region "DBバージョン"
    ''' <summary>
    ''' True when the Version table records this version or a later one ("2018,1,1").
    ''' </summary>
    Friend Function CheckDBVersion(ByVal db As ClassHandleDatabase, ByVal nMajor As Integer, ByVal nMinor As Integer, ByVal nBuild As Integer) As Boolean
        Dim sVersion As String = db.ExecuteScalarString("SELECT [Version] FROM [Version];")
        Return GetVersionNumeric(Replace(sVersion, ",", ".")) >= GetVersionNumeric(nMajor & "." & nMinor & "." & nBuild)
    End Function

    ''' <summary>
    ''' Records the version ("2018,1,1"), and a comment when one is given.
    ''' </summary>
    Friend Sub LetDBVersionString(ByVal db As ClassHandleDatabase, ByVal sVersion As String, Optional ByVal sComment As String = "")
        If db.ExecuteScalarInteger("SELECT COUNT(*) FROM [Version];") = 0 Then
            db.Execute("INSERT INTO [Version] ([Version],[Comment]) VALUES (?,?);", sVersion, "")
        Else
            db.Execute("UPDATE [Version] SET [Version]=?;", sVersion)
        End If
        If ThatsNull(sComment) <> "" Then LetDBVersionComment(db, sComment)
    End Sub

    ''' <summary>
    ''' Replaces the comment, or appends to it (",労務更新" after what is there).
    ''' </summary>
    Friend Sub LetDBVersionComment(ByVal db As ClassHandleDatabase, ByVal sComment As String, Optional ByVal bAppend As Boolean = False)
        If bAppend Then sComment = db.ExecuteScalarString("SELECT [Comment] FROM [Version];") & sComment
        db.Execute("UPDATE [Version] SET [Comment]=?;", sComment)
    End Sub

    ''' <summary>
    ''' True when the comment holds the item (",労務更新" matches that item, not ",労務更新H3104").
    ''' </summary>
    Friend Function FindDBVersionComment(ByVal db As ClassHandleDatabase, ByVal sComment As String) As Boolean
        Return InStr(db.ExecuteScalarString("SELECT [Comment] FROM [Version];") & ",", sComment & ",") > 0
    End Function
#End Region

End Module
End Namespace
