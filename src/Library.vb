''' <summary>
''' Builds the column and index scripts from which CompareDatabases makes a target table match the
''' source. Every statement ends with ";" and a line break, since the update splits on ";".
''' </summary>
Public Class Library

    ''' <summary>
    ''' Adds the column that a source row of sp_MShelpcolumns describes to [dbo].[table].
    ''' </summary>
    Public Shared Function GetNewColumnScript(ByVal table As String, ByVal row As DataRow) As String
        Dim def As String = ColumnType(row)
        If row("col_identity") Then def &= String.Format(" IDENTITY({0},{1})", row("col_seed"), row("col_increment"))
        def &= NullText(row)
        If row("col_dridefname").ToString.Length > 0 Then
            def &= String.Format(" CONSTRAINT {0} DEFAULT {1}", Quote(row("col_dridefname")), row("text"))
        End If
        Return String.Format("ALTER TABLE {0} ADD {1} {2};{3}", TableName(table), Quote(row("col_name")), def, vbCrLf)
    End Function

    ''' <summary>
    ''' Changes an existing column to the source's type, length and nullability, then gives it the
    ''' source's default.
    ''' </summary>
    Public Shared Function GetUpdateColumnScript(ByVal table As String, ByVal row As DataRow) As String
        Dim script As String = String.Format("ALTER TABLE {0} ALTER COLUMN {1} {2}{3};{4}", TableName(table), Quote(row("col_name")), ColumnType(row), NullText(row), vbCrLf)
        If row("col_dridefname").ToString.Length > 0 Then
            script &= String.Format("ALTER TABLE {0} ADD CONSTRAINT {1} DEFAULT {2} FOR {3};{4}", TableName(table), Quote(row("col_dridefname")), row("text"), Quote(row("col_name")), vbCrLf)
        End If
        Return script
    End Function

    ''' <summary>
    ''' Tables(0) holds a row for each index and primary key of the table: column 0 its creation
    ''' script, column 1 its name, which CompareDatabases matches on.
    ''' </summary>
    Public Shared Function GetIndexScripts(ByVal ws As DataBaseOperations, ByVal table As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add()
        dt.Columns.Add("script")
        dt.Columns.Add("name")
        For Each dr As DataRow In TableIndexes(ws, table)
            dt.Rows.Add(ws.ScriptIndexes(table, dr("name")), dr("name"))
        Next
        Return ds
    End Function

    ''' <summary>
    ''' Tables(0) column 0 holds, a row each, the statement that drops each index or primary key of
    ''' the table.
    ''' </summary>
    Public Shared Function GetIndexDropScript(ByVal ws As DataBaseOperations, ByVal table As String) As DataSet
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add()
        dt.Columns.Add("script")
        For Each dr As DataRow In TableIndexes(ws, table)
            If dr("is_primary_key") Then
                dt.Rows.Add(String.Format("ALTER TABLE {0} DROP CONSTRAINT {1};{2}", TableName(table), Quote(dr("name")), vbCrLf))
            Else
                dt.Rows.Add(String.Format("DROP INDEX {0} ON {1};{2}", Quote(dr("name")), TableName(table), vbCrLf))
            End If
        Next
        Return ds
    End Function

    ''' <summary>
    ''' The named indexes of the table. The catalog is read whole and the table's rows are picked
    ''' here, so the query carries no values. A failed query raises the WebException that the
    ''' callers report.
    ''' </summary>
    Private Shared Function TableIndexes(ByVal ws As DataBaseOperations, ByVal table As String) As IEnumerable(Of DataRow)
        Dim ds As DataSet = ws.ExecuteQuery("select object_name(object_id) as table_name, name, is_primary_key from sys.indexes")
        If ds Is Nothing Then Throw New System.Net.WebException(ws.Error)
        Return ds.Tables(0).Rows.Cast(Of DataRow).Where(Function(dr) Not IsDBNull(dr("name")) AndAlso String.Equals(dr("table_name").ToString, table, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The column's type with its length, or its precision and scale. sp_MShelpcolumns gives
    ''' lengths in bytes, -1 for max.
    ''' </summary>
    Private Shared Function ColumnType(ByVal row As DataRow) As String
        Dim typename As String = row("col_typename").ToString.ToLower
        Dim len As Integer = row("col_len")
        Select Case typename
            Case "char", "varchar", "binary", "varbinary", "nchar", "nvarchar"
                If len = -1 Then Return String.Format("[{0}](max)", typename)
                Return String.Format("[{0}]({1})", typename, If(typename.StartsWith("n"), len \ 2, len))
            Case "decimal", "numeric"
                Return String.Format("[{0}]({1},{2})", typename, row("col_prec"), row("col_scale"))
        End Select
        Return String.Format("[{0}]", typename)
    End Function

    Private Shared Function NullText(ByVal row As DataRow) As String
        Return If(row("col_null"), " NULL", " NOT NULL")
    End Function

    Private Shared Function TableName(ByVal table As String) As String
        Return "[dbo]." & Quote(table)
    End Function

    Private Shared Function Quote(ByVal name As Object) As String
        Return "[" & name.ToString.Replace("]", "]]") & "]"
    End Function

End Class
