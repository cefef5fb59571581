Imports System.Reflection
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>The wizard's jobs, each driven through the form as the program joins it.</summary>
Public Class WizardTests

    <Fact>
    Public Sub StartOpensTheWizardWithTheServersThatAnswer()
        FreshDatabases()
        ' Builds the program's application object and runs its protected OnCreateMainForm by
        ' reflection. It then reads the protected MainForm, so the form is made as at start-up
        ' without running a message loop.
        Dim app As New Global.Zalrano.Lea.Database.Update.Wizard.My.MyApplication
        GetType(Global.Zalrano.Lea.Database.Update.Wizard.My.MyApplication).GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim form = DirectCast(GetType(WindowsFormsApplicationBase).GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), FormVerifyDatabase)
        form.Show()
        Assert.Matches("^.+ Version .+ - Database Structure Update Wizard$", form.Text)
        Assert.NotEmpty(form.LabelIntro.Text)
        Assert.Equal(4, form.ImageListStat.Images.Count)
        ' The browser reply names localhost with TCP port 14330, which the wizard shows as
        ' ServerName, localhost,14330, in both boxes.
        Assert.Equal({ServerName}, form.srcServer.Items.Cast(Of String))
        Assert.Equal({ServerName}, form.trgServer.Items.Cast(Of String))
        Assert.Equal("Ready...", form.LabelStatus.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub GetServersListFillsThatBoxAgain()
        Dim form = OpenWizard(choose:=False)
        form.srcServer.Items.Clear()
        form.trgServer.Items.Clear()
        ' BtnServers refills only the source box, and ButtonSrv refills only the target box.
        form.BtnServers.PerformClick()
        Assert.Equal({ServerName}, form.srcServer.Items.Cast(Of String))
        Assert.Empty(form.trgServer.Items)
        form.ButtonSrv.PerformClick()
        Assert.Equal({ServerName}, form.trgServer.Items.Cast(Of String))
        form.Close()
    End Sub

    <Fact>
    Public Sub DatabaseListsLoadOnlyAfterTheLoginChanges()
        Dim form = OpenWizard(choose:=False)
        Login(form.srcServer, form.srcLogin, form.srcPWD)
        Enter(form.srcDatabases)
        Assert.Equal({"Source", "Target"}, form.srcDatabases.Items.Cast(Of String))
        ' An item added by hand survives the next Enter because the login hasn't changed, so the
        ' list isn't reloaded.
        form.srcDatabases.Items.Add("kept")
        Enter(form.srcDatabases)
        Assert.Contains("kept", form.srcDatabases.Items.Cast(Of String))

        form.srcLogin.Text = "nobody"
        ' With a changed login the list is reloaded. The server's rejection comes as one message
        ' box and leaves the list empty.
        Dim shown = Dialogs(Sub() Enter(form.srcDatabases))
        Assert.Contains("Login failed for user 'nobody'.", shown.Single)
        Assert.Empty(form.srcDatabases.Items)

        form.srcLogin.Text = "sa"
        form.srcPWD.Text = ""
        ' An empty password empties the list without any message box.
        Assert.Empty(Dialogs(Sub() Enter(form.srcDatabases)))
        Assert.Empty(form.srcDatabases.Items)

        Login(form.trgServer, form.trgLogin, form.trgPwd)
        Enter(form.trgDatabase)
        Assert.Equal({"Source", "Target"}, form.trgDatabase.Items.Cast(Of String))
        form.Close()
    End Sub

    <Fact>
    Public Sub ScanReportsEachDifference()
        Dim unchosen = OpenWizard(choose:=False)
        ' Scanning before both databases are picked only shows this message.
        Assert.Equal({"Please select a source and a target database."}, Dialogs(AddressOf unchosen.ButtonRescan.PerformClick))
        unchosen.Close()
        Dim form = OpenWizard()
        Assert.Equal({"Database structures are different!"}, Dialogs(AddressOf form.ButtonRescan.PerformClick))
        Dim found = Results(form)
        ' Tables come first, then the trigger, function, view and procedures, in this order.
        Assert.Equal({"Customers", "Orders", "Products", "OrdersDate", "OrderCount", "CustomerOrders", "CountCustomers", "GetCustomers"}, found.Keys)
        ' Subitem 1 holds the difference found, and an empty text means the object matches.
        Assert.Equal("Table structures do not match", found("Customers").SubItems(1).Text)
        Assert.Equal("Indexes do not match", found("Orders").SubItems(1).Text)
        Assert.Equal("Not Found", found("Products").SubItems(1).Text)
        ' Tag holds the object's pending scripts, and the first starts with a comment naming the
        ' table.
        Assert.StartsWith("/* Table [dbo].[Products] */" & vbCrLf & "CREATE TABLE [dbo].[Products](", DirectCast(found("Products").Tag, String())(0))
        Assert.Equal("Different scripts", found("GetCustomers").SubItems(1).Text)
        ' CountCustomers differs only in case and spacing.
        For Each same In {"OrdersDate", "OrderCount", "CustomerOrders", "CountCustomers"}
            Assert.Equal("", found(same).SubItems(1).Text)
        Next
        ' Subitem 2 is the object's type code and subitem 3 its parent table.
        Assert.Equal("TR", found("OrdersDate").SubItems(2).Text)
        Assert.Equal("Orders", found("OrdersDate").SubItems(3).Text)
        Assert.Equal("Database structures are different...", form.LabelStatus.Text)
        Assert.True(form.ButtonDBPreview.Enabled AndAlso form.ButtonUpdateDB.Enabled)
        ' A server that can't be queried shows its message.
        form.trgPwd.Text = "wrong"
        ' A password changed after the scan makes the rescan show the server's login failure.
        Assert.Contains("Login failed for user 'sa'.", Dialogs(AddressOf form.ButtonRescan.PerformClick).Single)
        form.Close()
    End Sub

    <Fact>
    Public Sub PreviewShowsEveryPendingScriptWithGoLines()
        Dim form = OpenWizard()
        Dialogs(AddressOf form.ButtonRescan.PerformClick)
        ' The preview opens one script dialog, whose text Dialogs copies out.
        Dim script As String = Dialogs(AddressOf form.ButtonDBPreview.PerformClick).Single
        ' The primary key is dropped before the Name column is altered, and each statement is
        ' followed by its own GO line.
        Assert.Contains("ALTER TABLE [dbo].[Customers] DROP CONSTRAINT [PK_Customers]" & vbCrLf & "GO" & vbCrLf &
                        "ALTER TABLE [dbo].[Customers] ALTER COLUMN [Name] [nvarchar](100) NOT NULL" & vbCrLf & "GO" & vbCrLf &
                        "ALTER TABLE [dbo].[Customers] ADD [Email] [nvarchar](200) NULL" & vbCrLf & "GO" & vbCrLf, script)
        Assert.Contains("CREATE NONCLUSTERED INDEX [IX_Orders_CustomerId] ON [dbo].[Orders]", script)
        Assert.Contains("CREATE TABLE [dbo].[Products](", script)
        ' The changed procedure is dropped by name in the preview.
        Assert.Contains("drop procedure dbo.[GetCustomers]", script)
        Assert.False(Application.OpenForms.OfType(Of FormDBScript).Any)
        form.Close()
    End Sub

    <Fact>
    Public Sub UpdateMakesTheTargetMatch()
        Dim form = OpenWizard()
        ' The source names the owner without brackets and the target not at all: the source's text
        ' is run as it is.
        Dim source = Operations("Source"), target = Operations("Target")
        Assert.True(source.ExecuteScalar("DROP PROCEDURE [dbo].[GetCustomers]") AndAlso target.ExecuteScalar("DROP PROCEDURE [dbo].[GetCustomers]"))
        Assert.True(source.ExecuteScalar("CREATE PROCEDURE dbo.GetCustomers AS SELECT [Name] FROM Customers"))
        Assert.True(target.ExecuteScalar("CREATE PROCEDURE GetCustomers AS SELECT [CustomerId] FROM Customers"))
        Dialogs(AddressOf form.ButtonRescan.PerformClick)
        ' No dialog means the update reported no failed script.
        Assert.Empty(Dialogs(AddressOf form.ButtonUpdateDB.PerformClick))
        Assert.Equal("Database has been updated", form.LabelStatus.Text)
        ' A script that ran clears its object's Tag.
        Assert.Null(Results(form)("Products").Tag)
        ' After the update the rescan finds no difference and shows nothing.
        Assert.Empty(Dialogs(AddressOf form.ButtonRescan.PerformClick))
        Assert.Equal("Database structures are the same...", form.LabelStatus.Text)
        Assert.False(form.ButtonDBPreview.Enabled OrElse form.ButtonUpdateDB.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub FailedScriptsKeepTheServersMessageInTheErrorLog()
        Dim form = OpenWizard()
        ' A default named Products takes that name on the target, so creating the Products table
        ' there fails.
        Assert.True(Operations("Target").ExecuteScalar("CREATE DEFAULT [Products] AS 0"))
        Dialogs(AddressOf form.ButtonRescan.PerformClick)
        ' Failures are shown together in one message, each entry as Object:name, Result: the
        ' server's message.
        Dim log As String = Dialogs(AddressOf form.ButtonUpdateDB.PerformClick).Single
        Assert.StartsWith("Object:Products, Result: There is already an object named 'Products' in the database.", log)
        Dim found = Results(form)
        ' Only the failed object keeps its pending scripts, while GetCustomers, which ran, has its
        ' Tag cleared.
        Assert.NotNull(found("Products").Tag)
        Assert.Null(found("GetCustomers").Tag)
        form.Close()
    End Sub

    <Fact>
    Public Sub ExitClosesTheWizard()
        Dim form = OpenWizard(choose:=False)
        form.ButtonExit.PerformClick()
        ' Exit disposes the form rather than just hiding it.
        Assert.True(form.IsDisposed)
    End Sub

End Class
