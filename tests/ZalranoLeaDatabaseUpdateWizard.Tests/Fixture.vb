Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the SQL Server stand-in once, on ports of its own, and gives each test fresh Source and
''' Target databases from the samples in stubs/. The wizard is driven as a user drives it.
''' </summary>
Friend Module Fixture

    Public Const ServerName As String = "localhost,14330"
    Public Const Password As String = "Secret1!"
    Private _server As Instance

    Public Sub FreshDatabases()
        If _server Is Nothing Then
            _server = New Instance("sa", Password)
            TdsConnection.Listen(_server, 14330, 14340)
            Environment.SetEnvironmentVariable("SQL_BROWSER", "localhost:14340")
        End If
        ' Pooled connections hold the databases they logged in to.
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        For Each name In {"Source", "Target"}
            _server.Databases.Remove(name)
            _server.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name & ".sql"))
        Next
    End Sub

    Public Function Operations(ByVal database As String, Optional ByVal pwd As String = Password) As DataBaseOperations
        Return New DataBaseOperations With {.Server = ServerName, .uid = "sa", .pwd = pwd, .database = database}
    End Function

    ''' <summary>Opens the wizard; with choose, fills both logins and picks Source and Target.</summary>
    Public Function OpenWizard(Optional ByVal choose As Boolean = True) As FormVerifyDatabase
        FreshDatabases()
        Dim form As New FormVerifyDatabase
        form.Show()
        If choose Then
            Login(form.srcServer, form.srcLogin, form.srcPWD)
            Login(form.trgServer, form.trgLogin, form.trgPwd)
            Enter(form.srcDatabases)
            form.srcDatabases.SelectedItem = "Source"
            Enter(form.trgDatabase)
            form.trgDatabase.SelectedItem = "Target"
        End If
        Return form
    End Function

    Public Sub Login(ByVal server As Control, ByVal login As Control, ByVal pwd As Control)
        server.Text = ServerName
        login.Text = "sa"
        pwd.Text = Password
    End Sub

    ''' <summary>Moves into a control as a click or Tab does, raising its Enter event.</summary>
    Public Sub Enter(ByVal control As Control)
        GetType(Control).GetMethod("OnEnter", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Runs work, answering each dialog it opens: a message box gives its text and is closed; a
    ''' script dialog is copied, gives what the clipboard then holds, and is closed with OK.
    ''' </summary>
    Public Function Dialogs(ByVal work As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each dialog In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
                    Dim script = TryCast(dialog, FormDBScript)
                    If script Is Nothing Then
                        shown.Add(dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog).ToString)
                        dialog.Close()
                    Else
                        script.ButtonCopy.PerformClick()
                        shown.Add(Clipboard.GetText())
                        script.OK_Button.PerformClick()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            work()
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function

    Public Function Results(ByVal form As FormVerifyDatabase) As Dictionary(Of String, ListViewItem)
        Return form.ListViewTables.Items.Cast(Of ListViewItem).ToDictionary(Function(i) i.Text)
    End Function

End Module
