Imports System.Net

''' <summary>DataBaseOperations as a caller uses it, and the Library that builds table updates on it.</summary>
Public Class DataBaseOperationsTests

    <Fact>
    Public Sub ScriptsQueriesAndStatementsReachTheServer()
        FreshDatabases()
        Dim source = Operations("Source")
        Dim target = Operations("Target")
        ' ExecuteScalar returns True on success, and a script ending in its own GO line is still
        ' accepted.
        Assert.True(source.ExecuteScalar("CREATE DEFAULT [Zero] AS 0" & vbCrLf & "GO"))
        Assert.True(source.ExecuteScalar("CREATE RULE [Positive] AS @value > 0"))
        ' Each key is a script made from the source, and each value is the statement it must hold
        ' right after a line break.
        Dim scripts As New Dictionary(Of String, String) From {
            {source.ScriptTable("Products"), "CREATE TABLE [dbo].[Products]("},
            {source.ScriptIndexes("Orders", "IX_Orders_CustomerId"), "CREATE NONCLUSTERED INDEX [IX_Orders_CustomerId] ON [dbo].[Orders]"},
            {source.ScriptTrigger("Orders", "OrdersDate"), "CREATE TRIGGER [dbo].[OrdersDate] ON [dbo].[Orders]"},
            {source.ScriptView("CustomerOrders"), "CREATE VIEW [dbo].[CustomerOrders]"},
            {source.ScriptStoredProcedure("GetCustomers"), "CREATE PROCEDURE [dbo].[GetCustomers]"},
            {source.ScriptUDF("OrderCount"), "CREATE FUNCTION [dbo].[OrderCount]"},
            {source.ScriptDefault("Zero"), "CREATE DEFAULT [Zero] AS 0"},
            {source.ScriptRule("Positive"), "CREATE RULE [Positive] AS @value > 0"}}
        For Each script In scripts
            Assert.Contains(vbCrLf & script.Value, script.Key)
            ' Every script ends with a GO line and never switches database, so it can be run
            ' against another database as it is.
            Assert.EndsWith(Environment.NewLine & "GO" & Environment.NewLine, script.Key)
            Assert.DoesNotContain("USE ", script.Key)
        Next

        ' A missing object scripts as an empty string and leaves a message in Error.
        Assert.Equal("", source.ScriptView("Missing"))
        Assert.NotEqual("", source.Error)

        ' Splitting on a line feed followed by GO cuts the table script into its batches, and
        ' blank pieces are skipped.
        For Each batch In source.ScriptTable("Products").Split({vbLf & "GO"}, StringSplitOptions.None).Where(Function(b) b.Trim <> "")
            Assert.True(target.ExecuteScalar(batch), target.Error)
        Next
        ' Scripting the copied table from the target gives back the same text, so the script
        ' carries the table's whole structure.
        Assert.Equal(source.ScriptTable("Products"), target.ScriptTable("Products"))
        Assert.Equal("Products", target.ExecuteQuery("select name from sys.objects").Tables(0).Rows.Cast(Of DataRow).Last()(0))

        ' Failures return False or Nothing and keep the server's own message in Error.
        Assert.False(target.ExecuteScalar("CREATE TABLE [dbo].[Orders] ([a] [int] NULL)"))
        Assert.Contains("There is already an object named 'Orders' in the database.", target.Error)
        Assert.Null(target.ExecuteQuery("select name from sys.tables"))
        Assert.Contains("Invalid object name 'sys.tables'.", target.Error)
        Assert.False(target.ExecuteScalar("  "))
        Assert.Equal("No SQL statement was provided", target.Error)
    End Sub

    <Fact>
    Public Sub LibraryScriptsColumnsAndIndexes()
        FreshDatabases()
        Dim source = Operations("Source")
        ' Rows of sp_MShelpcolumns for Orders: the first is the identity key column, and the
        ' fourth is Total with a named default.
        Dim columns = source.ExecuteQuery("sp_MShelpcolumns 'Orders'").Tables(0).Rows
        ' The table name given replaces Orders in the statement, while the default keeps the name
        ' it has on Orders.
        Assert.Equal("ALTER TABLE [dbo].[T] ADD [OrderId] [int] IDENTITY(1,1) NOT NULL;" & vbCrLf, Library.GetNewColumnScript("T", columns(0)))
        Assert.Equal("ALTER TABLE [dbo].[T] ADD [Total] [decimal](10,2) NOT NULL CONSTRAINT [DF_Orders_Total] DEFAULT ((0));" & vbCrLf, Library.GetNewColumnScript("T", columns(3)))
        ' An update alters the column first and then adds its default as a separate constraint,
        ' since ALTER COLUMN cannot carry a DEFAULT.
        Assert.Equal("ALTER TABLE [dbo].[T] ALTER COLUMN [Total] [decimal](10,2) NOT NULL;" & vbCrLf &
                     "ALTER TABLE [dbo].[T] ADD CONSTRAINT [DF_Orders_Total] DEFAULT ((0)) FOR [Total];" & vbCrLf, Library.GetUpdateColumnScript("T", columns(3)))

        ' Table names are used as passed, lower case here. The primary key is dropped as a
        ' constraint and other indexes with DROP INDEX, one row each, key first.
        Dim drops = Library.GetIndexDropScript(source, "orders").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)
        Assert.Equal({"ALTER TABLE [dbo].[orders] DROP CONSTRAINT [PK_Orders];" & vbCrLf, "DROP INDEX [IX_Orders_CustomerId] ON [dbo].[orders];" & vbCrLf}, drops)
        Dim creates = Library.GetIndexScripts(source, "Orders").Tables(0).Rows.Cast(Of DataRow)
        ' Column 1 names the index each create script builds.
        Assert.Equal({"PK_Orders", "IX_Orders_CustomerId"}, creates.Select(Function(r) r(1).ToString))
        Assert.Contains("ALTER TABLE [dbo].[Orders] ADD CONSTRAINT [PK_Orders] PRIMARY KEY CLUSTERED", creates.First()(0).ToString)

        Assert.True(source.ExecuteScalar("CREATE TABLE [Plain] ([a] [int] NULL)"))
        ' A table without indexes gives an empty table of scripts, not Nothing.
        Assert.Empty(Library.GetIndexScripts(source, "Plain").Tables(0).Rows)
        ' A rejected login surfaces from GetIndexScripts as a WebException.
        Assert.Throws(Of WebException)(Function() Library.GetIndexScripts(Operations("Source", "wrong"), "Orders"))
    End Sub

End Class
