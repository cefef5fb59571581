' A Windows Forms wizard that compares the schema of a source and a target SQL Server database and
' sends scripts for the differences to the target. Server names come from an SMO network scan.
' Database names come from an SMO connection opened when a database combo is entered. The
' comparison and every later script run go through two DataBaseOperations objects, one per side,
' whose connection settings CompareDatabases copies from the form. The scan adds one row per
' object to ListViewTables and stores in each row's Tag the script, a String or a String array,
' that would bring the target in line. Preview and update only read those rows, so a scan must
' come first, and each row's status text and Tag decide what they act on.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Threading
Imports System.Text
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Zalrano.Lea.Controls
Imports Zalrano.Lea.Controls.UIClasses

Public Class FormVerifyDatabase

    ''' <summary>
    ''' Both database-combo Enter handlers share these. Each builds a fresh connection and Server
    ''' here, then sets both back to Nothing in its Finally block, so neither keeps a value between
    ''' calls.
    ''' </summary>
    Private m_sqlServer As Server = Nothing
    Private m_sqlServerConn As ServerConnection = Nothing
    Private m_dbList As ArrayList = New ArrayList

    ''' <summary>
    ''' There is one operations object per side. CompareDatabases sets their server, login, password
    ''' and database from the form, and LoadObjectScript and ButtonUpdateDB_Click reuse those
    ''' settings. An update therefore runs against the databases chosen at the last scan, even if
    ''' the text boxes have changed since.
    ''' </summary>
    Private wsSource As DataBaseOperations = New DataBaseOperations
    Private wsTarget As DataBaseOperations = New DataBaseOperations
    Private CookieSource As New System.Net.CookieContainer
    Private CookieTarget As New System.Net.CookieContainer

    Delegate Sub SetStatusTextCallback(ByVal text As String, ByVal reset As Boolean)
    Delegate Sub SetPercentCallback(ByVal text As String, ByVal reset As Boolean)
    Delegate Sub ScriptDoneCallback()
    Delegate Sub ScriptErrorCallback()


    ''' <summary>
    ''' This runs on the UI thread through UpdateStatus, and the reset flag is ignored. Refresh
    ''' repaints the label at once, and the 100 ms sleep holds each message on screen briefly. Every
    ''' status update therefore costs at least that long, which slows the scan loops by that much
    ''' per object.
    ''' </summary>
    Private Sub SetStatusText(ByVal text As String, ByVal reset As Boolean)
        Me.LabelStatus.Text = text
        Me.LabelStatus.Refresh()
        System.Threading.Thread.Sleep(100)
    End Sub

    Private Sub UpdateStatus(ByVal mssg As String)
        UpdateStatus(mssg, False)
    End Sub

    ''' <summary>
    ''' The call goes through Invoke with the SetStatusTextCallback delegate; all callers here are
    ''' on the UI thread, where Invoke runs SetStatusText directly. DoEvents afterwards lets pending
    ''' paint and input messages run, which is why the buttons are disabled around long operations.
    ''' </summary>
    Private Sub UpdateStatus(ByVal mssg As String, ByVal reset As Boolean)
        Dim d As New SetStatusTextCallback(AddressOf SetStatusText)
        Me.Invoke(d, New Object() {mssg, reset})
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' obj is late-bound, so any control whose Items collection offers Clear and Add works; every
    ''' caller passes a server combo. SmoApplication.EnumAvailableSqlServers searches the network
    ''' and returns a DataTable whose Name column holds the instance names. The call blocks the UI
    ''' until it returns, and an empty result leaves the list empty.
    ''' </summary>
    Private Sub GetServersForList(ByRef obj As Object)
        Dim datrw As DataRow
        Me.UpdateStatus("Getting list of servers ....")
        obj.Items.Clear()
        For Each datrw In SmoApplication.EnumAvailableSqlServers().Rows
            obj.Items.Add(datrw("Name"))
        Next
        Me.UpdateStatus("Ready...")
    End Sub

    ''' <summary>
    ''' Scripts one source object by its sys.objects type code. An unknown code, like a failed
    ''' Script call, yields Nothing.
    ''' </summary>
    Private Function LoadObjectScript(ByVal objname As String, ByVal objtype As String, ByVal objadd As String) As String()
        Dim result() As String = Nothing
        Dim scrpt As String = ""

        Try

            ' sys.objects type codes are char(2), so single-letter codes such as P, U and V arrive
            ' padded with a space, and Trim lets them match the cases. IF shares the function path
            ' with FN and TF. Any other code leaves scrpt empty, which the check below turns into
            ' an exception.
            Select Case objtype.Trim
                Case "FN", "IF", "TF"
                    scrpt = wsSource.ScriptUDF(objname)
                Case "P"
                    scrpt = wsSource.ScriptStoredProcedure(objname)
                Case "TR"
                    ' objname and objadd are passed on exactly as the caller gives them. For
                    ' triggers, CompareDatabases puts the parent object's name first and the
                    ' trigger's own name third.
                    scrpt = wsSource.ScriptTrigger(objname, objadd)
                Case "U"
                    scrpt = wsSource.ScriptTable(objname)
                Case "V"
                    scrpt = wsSource.ScriptView(objname)
            End Select

            ' The script is cut into batches at each newline followed by GO, using a form feed as
            ' a temporary separator. For example, "CREATE TABLE t ...\nGO\nCREATE INDEX i ..."
            ' gives two entries, the second still starting with a newline. If a Script call
            ' fails, giving an empty script with the reason in wsSource.Error, that reason is
            ' shown and Nothing is returned.
            If scrpt.Length = 0 Then Throw New Exception(wsSource.Error)
            result = scrpt.Replace(vbLf & "GO", vbFormFeed).Split(New Char() {vbFormFeed})

        Catch ex As Exception
            ' Errors are shown here instead of being raised, so CompareDatabases keeps scanning
            ' and the row's Tag ends up Nothing. ButtonUpdateDB_Click later reports such rows as
            ' having no script.
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        Return result

    End Function


    ''' <summary>
    ''' Returns False when either database is not selected, or as soon as either server cannot be
    ''' queried, leaving the list partly filled.
    ''' Returns True once every object has been compared. The whole scan runs on the UI thread.
    ''' </summary>
    Private Function CompareDatabases() As Boolean

        '******************************************************************
        'Retrieve Table Collection from each database for comparison
        '******************************************************************

        Dim dsSourceObjects As DataSet = Nothing
        Dim dsTargetObjects As DataSet = Nothing
        Dim cols(1) As DataColumn
        ' The query returns one row per object with four columns: the name cut to 48 characters,
        ' the parent object's name (the table for a trigger, empty for top-level objects), the
        ' type code and a sort key. Rows are ordered tables, triggers, scalar functions, table
        ' functions, views, procedures, then inline functions with sort 6. DISTINCT covers all
        ' four columns, so names can still repeat. In LIKE, _ matches any single character, so
        ' 'dt_%' excludes any name starting with dt followed by at least one character, such as
        ' dtx.
        Dim strSQL As String = "select distinct * from (select 'Name'   = substring(o.name,1,48), " &
                                                      "[obj_owner] = ISNULL(OBJECT_NAME(o.parent_object_id),''), " &
                                                       "o.type, " &
                                                       "sort= (case o.type when 'U' then 0 " &
                                                                            "when 'TR' then 1  " &
                                                                            "when 'FN' then 2 " &
                                                                            "when 'TF' then 3 " &
                                                                            "when 'V' then 4 " &
                                                                            "when 'P' then 5 else 6 end) " &
                                                       "from sys.objects o " &
                                                       "where o.type in ('FN','P','IF','TF','TR','U','V') " &
                                                             "and not o.name like 'dt_%' " &
                                                             "and not o.name like 'dtpr%' " &
                                                             "and not o.name like 'msmerge%' " &
                                                             "and not rtrim(o.name) in ('sysconstraints','syssegments')) oo " &
                              "order by oo.sort, oo.name"
        ' This flag is set whenever a row is found missing or different. It alone decides whether
        ' the preview and update buttons are enabled at the end.
        Dim ChangesExist As Boolean = False
        Dim sqlCompare As New StringFunctions()


        ' The list is rebuilt from scratch, so every row's Tag starts as Nothing. If the function
        ' returns early, the action buttons stay disabled; only a completed scan can enable them
        ' again.
        Me.ListViewTables.Items.Clear()
        Me.ButtonUpdateDB.Enabled = False
        Me.ButtonDBPreview.Enabled = False

        ' A database must be selected in both combos before the settings are copied.
        If Me.srcDatabases.SelectedItem Is Nothing OrElse Me.trgDatabase.SelectedItem Is Nothing Then
            MessageBox.Show("Please select a source and a target database.", Application.ProductName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        wsSource.Server = Me.srcServer.Text
        wsSource.uid = Me.srcLogin.Text
        wsSource.pwd = Me.srcPWD.Text
        wsSource.database = Me.srcDatabases.SelectedItem.ToString()

        wsTarget.Server = Me.trgServer.Text
        wsTarget.uid = Me.trgLogin.Text
        wsTarget.pwd = Me.trgPwd.Text
        wsTarget.database = Me.trgDatabase.SelectedItem.ToString()

        '******************************************************************
        'Get a list from the 2 web services. 
        '******************************************************************
        Try
            ' ExecuteQuery signals failure by returning Nothing, with the reason in Error. That
            ' case is turned into an exception so both kinds of failure share one message path. A
            ' failure on either side ends the scan before any row is added.
            Me.UpdateStatus("Retrieving list of tables from source...")
            dsSourceObjects = wsSource.ExecuteQuery(strSQL)
            If dsSourceObjects Is Nothing Then Throw New Exception(wsSource.Error)
        Catch ex As Exception
            Me.UpdateStatus(ex.Message)
            MessageBox.Show(ex.Message, Application.ProductName, _
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        Try
            Me.UpdateStatus("Retrieving list of tables from target...")
            dsTargetObjects = wsTarget.ExecuteQuery(strSQL)
            If dsTargetObjects Is Nothing Then Throw New Exception(wsTarget.Error)
        Catch ex As Exception
            Me.UpdateStatus(ex.Message)
            MessageBox.Show(ex.Message, Application.ProductName, _
                           MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End Try

        '******************************************************************
        ' Set the primary key for easy find
        '******************************************************************
        cols(0) = dsTargetObjects.Tables(0).Columns(0)
        ' Keying the target table on the Name column lets Rows.Find look up each source object by
        ' name. DataTable comparisons ignore case by default, so lookups do too. Setting the key
        ' throws a ConstraintException, which nothing here catches, if two target rows share a
        ' name. Examples are same-named objects in different schemas, names equal in their first
        ' 48 characters, and names differing only in case.
        dsTargetObjects.Tables(0).PrimaryKey = cols

        '******************************************************************
        ' Loop thru every table in the Source DB and compare it to the 
        ' respective table in the Target DB 
        '******************************************************************
        For Each sdr1 As DataRow In dsSourceObjects.Tables(0).Rows
            'Ignore any objects that makeup part of sql maintenance plans
            If sdr1(0).ToString.Trim.ToUpper.IndexOf("DIAGRAM") < 0 AndAlso _
               sdr1(0).ToString.Trim.ToUpper.IndexOf("LOAD_") < 0 AndAlso _
               sdr1(0).ToString.Trim.ToUpper.IndexOf("DAT_") < 0 AndAlso _
               sdr1(0).ToString.Trim.ToUpper.IndexOf("FENNOREX_") < 0 AndAlso _
               sdr1(0).ToString.Trim.ToUpper.IndexOf("DEP_") < 0 Then

                ' Each kept source object becomes a row: Text holds the name, subitem 1 the status
                ' text, subitem 2 the type code still padded, and subitem 3 the parent name. Image
                ' 0 means not yet checked, 1 in progress, 2 matched, and 3 different or failed.
                ' The name filter above matches anywhere in the upper-cased name, so ORDERDAT_X is
                ' skipped because it contains DAT_.
                Dim lvi As ListViewItem = Me.ListViewTables.Items.Add(sdr1(0).ToString.Trim)
                lvi.SubItems.Add("")
                lvi.SubItems.Add(sdr1("type"))
                lvi.SubItems.Add(sdr1("obj_owner"))
                lvi.StateImageIndex = 0
                ' A source object missing from the target is scripted in full at once and flagged.
                ' Its non-blank status text makes the second loop skip it and makes the update and
                ' preview act on it.
                If dsTargetObjects.Tables(0).Rows.Find(sdr1("Name")) Is Nothing Then
                    lvi.SubItems(1).Text = "Not Found"
                    lvi.SubItems(1).ForeColor = Color.Red
                    ' Comparing with "TR" needs no trimming because trigger codes fill both
                    ' characters. For triggers, the parent name is passed first and the trigger
                    ' name third; every other type passes its own name first.
                    If sdr1("type").Equals("TR") Then
                        lvi.Tag = LoadObjectScript(lvi.SubItems(3).Text.Trim, lvi.SubItems(2).Text.Trim, lvi.Text)
                    Else
                        lvi.Tag = LoadObjectScript(lvi.Text, lvi.SubItems(2).Text.Trim, lvi.SubItems(3).Text.Trim)
                    End If
                    lvi.StateImageIndex = 3
                    ChangesExist = True
                End If

                ' Repainting and calling DoEvents keeps the list visible while the long scan runs
                ' on the UI thread.
                Me.ListViewTables.Refresh()
                Application.DoEvents()
            End If
        Next


        '******************************************************************
        'Generate the scripts to make the target the same as the source.
        'the basic process is to compare the definitions of tables in both 
        'databases and script the required changes to the target.
        '******************************************************************
        For Each li As ListViewItem In Me.ListViewTables.Items
            ' Only rows whose status is still blank, meaning objects present in both databases,
            ' get the detailed comparison.
            If li.SubItems(1).Text.Trim.Length = 0 Then
                Me.UpdateStatus(String.Format("Comparing: {0}...", li.Text))
                li.StateImageIndex = 1
                li.EnsureVisible()
                Me.ListViewTables.Refresh()
                ' Tables are compared column by column and then index by index; every other type
                ' is compared by its definition text.
                Select Case li.SubItems(2).Text.Trim.ToUpper
                    Case "U"    'User Table - Tou have to compare columns and indexes
                        'If the DB is down ... a .Net exception is triggered
                        Try
                            ' The rows are read below by col_name, col_typename, col_len and
                            ' col_dridefname. Quotes in the name are doubled so it stays one
                            ' string literal. Only WebException is caught here; any other
                            ' exception leaves the function.
                            dsSourceObjects = wsSource.ExecuteQuery(String.Format("sp_MShelpcolumns '{0}'", li.Text.Replace("'", "''")))
                        Catch ex As System.Net.WebException
                            Me.UpdateStatus(ex.Message)
                            MessageBox.Show(ex.Message, Application.ProductName, _
                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End Try
                        Try
                            dsTargetObjects = wsTarget.ExecuteQuery(String.Format("sp_MShelpcolumns '{0}'", li.Text.Replace("'", "''")))
                        Catch ex As System.Net.WebException
                            Me.UpdateStatus(ex.Message)
                            MessageBox.Show(ex.Message, Application.ProductName, _
                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End Try

                        ' fields stays True only while every source column exists in the target
                        ' with the same type name, length and default-constraint name. x collects
                        ' one script per mismatch.
                        Dim fields As Boolean = True
                        cols(0) = dsTargetObjects.Tables(0).Columns(0)
                        ' dsTargetObjects now holds a new dataset, so the key set earlier no
                        ' longer applies; it is set again on the first column so Find looks up
                        ' columns by name.
                        dsTargetObjects.Tables(0).PrimaryKey = cols
                        Dim x As New System.Text.StringBuilder()

                        For Each sdr1 As DataRow In dsSourceObjects.Tables(0).Rows
                            If dsTargetObjects.Tables(0).Rows.Find(sdr1("col_name")) Is Nothing Then
                                x.Append(Library.GetNewColumnScript(li.Text, sdr1))
                                fields = False
                            Else
                                Dim sdr2 As DataRow = dsTargetObjects.Tables(0).Rows.Find(sdr1("col_name"))
                                ' For example, an nvarchar column of length 100 in the source
                                ' against length 50 in the target produces an update-column
                                ' script. Columns that exist only in the target are never
                                ' examined, since the loop walks source rows only. The first two
                                ' tests compare Object values late-bound.
                                If sdr1("col_typename") <> sdr2("col_typename") OrElse _
                                   sdr1("col_len") <> sdr2("col_len") OrElse _
                                   sdr1("col_dridefname").ToString() <> sdr2("col_dridefname").ToString Then
                                    x.Append(Library.GetUpdateColumnScript(li.Text, sdr1))
                                    fields = False
                                End If
                            End If
                        Next
                        ' Indexes are checked only when the columns already match; otherwise the
                        ' Else branch rebuilds all of them anyway.
                        If fields = True Then
                            li.SubItems(1).Text = "Checking Indexes..."
                            Me.ListViewTables.Refresh()
                            'Check Indexes
                            'Get the list of Standard Index DDL
                            Try
                                dsSourceObjects = Library.GetIndexScripts(wsSource, li.Text)
                            Catch ex As System.Net.WebException
                                Me.UpdateStatus(ex.Message)
                                MessageBox.Show(ex.Message, Application.ProductName, _
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End Try

                            Try
                                dsTargetObjects = Library.GetIndexScripts(wsTarget, li.Text)
                            Catch ex As System.Net.WebException
                                Me.UpdateStatus(ex.Message)
                                MessageBox.Show(ex.Message, Application.ProductName, _
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End Try

                            Try
                                ' x is empty at this point anyway, since no column differed. The
                                ' target's index rows are keyed on their second column. Each
                                ' source row whose second-column value is absent from the target
                                ' adds its first-column text to x, with no separator.
                                x = New System.Text.StringBuilder()
                                cols(0) = dsTargetObjects.Tables(0).Columns(1)
                                dsTargetObjects.Tables(0).PrimaryKey = cols

                                For Each dr As DataRow In dsSourceObjects.Tables(0).Rows
                                    If dsTargetObjects.Tables(0).Rows.Find(dr(1)) Is Nothing Then
                                        x.AppendFormat("{0}", dr(0))
                                        fields = False
                                    End If
                                Next
                            Catch ex As Exception
                                ' Unlike the other blocks, this one catches every exception,
                                ' including a ConstraintException from a duplicate key in the
                                ' target's index list.
                                Me.UpdateStatus(ex.Message)
                                MessageBox.Show(ex.Message, Application.ProductName, _
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End Try
                            ' fields can become False here only because an index is missing.
                            If fields = True Then
                                li.StateImageIndex = 2
                                li.SubItems(1).Text = ""
                            Else
                                li.SubItems(1).Text = "Indexes do not match"
                                li.SubItems(1).ForeColor = Color.Red
                                li.StateImageIndex = 3
                                ' Rows found in the target start with Tag Nothing, and & treats
                                ' Nothing as an empty string, so Tag becomes exactly the
                                ' missing-index text, as a String.
                                li.Tag &= x.ToString()
                                ChangesExist = True
                            End If
                        Else
                            ' When columns differ, the target's indexes are dropped, the columns
                            ' changed and the source's indexes recreated. x still holds the column
                            ' scripts from the loop above. Tag therefore ends up as the drop text,
                            ' then the column scripts, then each source index script followed by a
                            ' semicolon and line break, which the update splits into separate
                            ' commands.
                            li.SubItems(1).Text = "Table structures do not match"
                            li.SubItems(1).ForeColor = Color.Red
                            li.StateImageIndex = 3
                            ChangesExist = True
                            Try
                                ' The drop scripts are read from the first column of each returned
                                ' row and joined with no separator.
                                dsTargetObjects = Library.GetIndexDropScript(wsTarget, li.Text)
                            Catch ex As System.Net.WebException
                                Me.UpdateStatus(ex.Message)
                                MessageBox.Show(ex.Message, Application.ProductName, _
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End Try

                            Dim strDropScript As New System.Text.StringBuilder()
                            For Each dr As DataRow In dsTargetObjects.Tables(0).Rows
                                strDropScript.AppendFormat("{0}", dr(0))
                            Next

                            Try
                                dsSourceObjects = Library.GetIndexScripts(wsSource, li.Text)
                            Catch ex As System.Net.WebException
                                Me.UpdateStatus(ex.Message)
                                MessageBox.Show(ex.Message, Application.ProductName, _
                                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End Try

                            For Each dr As DataRow In dsSourceObjects.Tables(0).Rows
                                x.AppendFormat("{0}", dr(0))
                                x.AppendFormat(";{0}", vbCrLf)
                            Next
                            li.Tag = strDropScript.ToString() & x.ToString()
                        End If
                    ' Every non-table object is compared by its sp_helptext output, whose rows
                    ' hold the stored definition text in order.
                    Case Else
                        Try
                            dsSourceObjects = wsSource.ExecuteQuery(String.Format("sp_helptext '{0}'", li.Text.Replace("'", "''")))
                        Catch ex As System.Net.WebException
                            Me.UpdateStatus(ex.Message)
                            MessageBox.Show(ex.Message, Application.ProductName, _
                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End Try
                        Try
                            dsTargetObjects = wsTarget.ExecuteQuery(String.Format("sp_helptext '{0}'", li.Text.Replace("'", "''")))
                            ' If the target returns Nothing, the row turns red with image 3, but
                            ' its status text stays blank and its Tag unset. The comparison below
                            ' is then skipped, and the update and preview pass over the row.
                            If dsTargetObjects Is Nothing Then
                                li.SubItems(1).ForeColor = Color.Red
                                li.StateImageIndex = 3
                            End If
                        Catch ex As System.Net.WebException
                            Me.UpdateStatus(ex.Message)
                            MessageBox.Show(ex.Message, Application.ProductName, _
                                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            Return False
                        End Try

                        Dim strArraySource As New System.Text.StringBuilder()
                        Dim strArrayTarget As New System.Text.StringBuilder()

                        ' Both texts are normalised the same way: a line feed before a leading
                        ' CREATE is dropped, CRLF becomes LF, and each tab becomes three spaces.
                        ' If the source returned Nothing, the row keeps blank status and stays at
                        ' image 1.
                        If Not dsSourceObjects Is Nothing Then
                            For Each sdr1 As DataRow In dsSourceObjects.Tables(0).Rows
                                If (sdr1(0).ToString.StartsWith(vbLf & "CREATE ")) Then
                                    strArraySource.Append(sdr1(0).ToString.Replace(vbLf & "CREATE ", "CREATE ").Replace(vbCrLf, vbLf).Replace(vbTab, "   "))
                                Else
                                    strArraySource.Append(sdr1(0).ToString.Replace(vbCrLf, vbLf).Replace(vbTab, "   "))
                                End If
                            Next

                            If Not dsTargetObjects Is Nothing Then
                                For Each sdr1 As DataRow In dsTargetObjects.Tables(0).Rows
                                    If (sdr1(0).ToString.StartsWith(vbLf & "CREATE ")) Then
                                        strArrayTarget.Append(sdr1(0).ToString.Replace(vbLf & "CREATE ", "CREATE ").Replace(vbCrLf, vbLf).Replace(vbTab, "   "))
                                    Else
                                        strArrayTarget.Append(sdr1(0).ToString.Replace(vbCrLf, vbLf).Replace(vbTab, "   "))
                                    End If
                                Next
                                ' Both sides are upper-cased, CR and LF become spaces, and the
                                ' result goes through BeTrim and Trim before comparing. For
                                ' example, "\nCREATE PROC p\r\n\tAS" becomes "CREATE PROC p\n
                                ' AS" above and "CREATE PROC P    AS" here: one space from the
                                ' line feed and three from the tab.
                                If sqlCompare.BeTrim(strArraySource.ToString.ToUpper.Replace(vbLf, " ").Replace(vbCr, " ")).Trim.Equals(sqlCompare.BeTrim(strArrayTarget.ToString.ToUpper.Replace(vbLf, " ").Replace(vbCr, " ")).Trim) Then
                                    li.StateImageIndex = 2
                                Else
                                    li.SubItems(1).Text = "Different scripts"
                                    li.SubItems(1).ForeColor = Color.Red
                                    li.StateImageIndex = 3
                                    ' There are three slots, but only slot 0 (the drop) and slot 1
                                    ' (the create) are filled. Slot 2 stays Nothing, and both the
                                    ' update and the preview skip it.
                                    Dim strTypeGenericScript(2) As String

                                    ' The existence test escapes the name twice: ] is doubled for
                                    ' the bracketed identifier and ' for the N'' literal, so a]b'c
                                    ' appears as [a]]b''c]. The drop statements below double only
                                    ' ], since they hold no string literal. Every statement here
                                    ' names the dbo schema.
                                    strTypeGenericScript(0) = String.Format("if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[{0}]')) {1} ", li.Text.Replace("]", "]]").Replace("'", "''"), vbCrLf)
                                    ' Trim is needed again because type codes are padded. An
                                    ' unmatched code leaves only the existence test, with no
                                    ' statement after it.
                                    Select Case li.SubItems(2).Text.Trim
                                        Case "FN", "IF", "TF"
                                            strTypeGenericScript(0) += String.Format("drop function dbo.[{0}]", li.Text.Replace("]", "]]"))
                                        Case "P"
                                            strTypeGenericScript(0) += String.Format("drop procedure dbo.[{0}]", li.Text.Replace("]", "]]"))
                                        Case "TR"
                                            strTypeGenericScript(0) += String.Format("drop trigger dbo.[{0}]", li.Text.Replace("]", "]]"))
                                        Case "V"
                                            strTypeGenericScript(0) += String.Format("drop view dbo.[{0}]", li.Text.Replace("]", "]]"))
                                    End Select
                                    strTypeGenericScript(0) += vbCrLf

                                    ' When no dbo. qualifier is found after CREATE in the source
                                    ' text, every case-sensitive occurrence of the name in it is
                                    ' replaced by dbo.[name]. Otherwise the text is kept as it is.
                                    If strArraySource.ToString.ToUpper.IndexOf("DBO.", strArraySource.ToString.ToUpper.IndexOf("CREATE")) < 0 AndAlso strArraySource.ToString.ToUpper.IndexOf("[DBO].", strArraySource.ToString.ToUpper.IndexOf("CREATE")) < 0 Then
                                        ' For example, "CREATE PROCEDURE GetX AS SELECT 1" becomes
                                        ' "CREATE PROCEDURE dbo.[GetX] AS SELECT 1". The name is
                                        ' also replaced where it appears inside a longer word,
                                        ' such as GetXY.
                                        strTypeGenericScript(1) = strArraySource.ToString.Replace(li.Text, String.Format("dbo.[{0}]", li.Text))
                                    Else
                                        strTypeGenericScript(1) = strArraySource.ToString
                                    End If

                                    ' This Tag is a String array, unlike the String tags of the
                                    ' table path, so the update runs each slot as its own command.
                                    li.Tag = strTypeGenericScript
                                    ChangesExist = True
                                End If
                            End If
                        End If
                End Select
                Me.ListViewTables.Refresh()
            End If
            Application.DoEvents()
        Next
        '******************************************************************
        'Finished
        '******************************************************************
        Me.ButtonDBPreview.Enabled = ChangesExist
        ' Preview and update are enabled only when something differs.
        Me.ButtonUpdateDB.Enabled = ChangesExist
        If ChangesExist Then
            MessageBox.Show("Database structures are different!", Application.ProductName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.UpdateStatus("Database structures are different...")
        Else
            Me.UpdateStatus("Database structures are the same...")
        End If

        ' Reaching this point means both object lists were read, and True is returned even when
        ' differences were found.
        Return True
    End Function

    Private Sub ButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both server lists are filled by network scan, then DirtyChecker1 is started. The database
    ''' combos' Enter handlers check its IsDirty before reloading.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me.Text = String.Format("{0} Version {1} - Database Structure Update Wizard", Application.ProductName, Application.ProductVersion)

        GetServersForList(Me.srcServer)
        GetServersForList(Me.trgServer)
        Me.UpdateStatus("Ready...")

        Me.DirtyChecker1.Start()

    End Sub

    ''' <summary>
    ''' Runs the scripts from the last scan against the target through wsTarget, one row at a time.
    ''' Only rows with non-blank status text are touched, and rows without a usable Tag are marked
    ''' as having no script. All four buttons are disabled during the run because DoEvents would
    ''' otherwise let clicks re-enter.
    ''' </summary>
    Private Sub ButtonUpdateDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUpdateDB.Click
        Dim HasErrors As Boolean = False

        Me.ButtonExit.Enabled = False
        Me.ButtonRescan.Enabled = False
        Me.ButtonDBPreview.Enabled = False
        Me.ButtonUpdateDB.Enabled = False

        For Each li As ListViewItem In Me.ListViewTables.Items
            If li.SubItems(1).Text.Trim.Length > 0 Then
                ' ToString on a String array returns its type name, which is never blank, so array
                ' tags always pass this test. A String tag passes only if it holds non-blank text.
                If Not li.Tag Is Nothing AndAlso li.Tag.ToString.Trim.Length > 0 Then
                    Dim ObjectSuccessful As Boolean = True
                    Me.UpdateStatus(String.Format("Updating: {0}", li.Text))
                    li.StateImageIndex = 1
                    li.EnsureVisible()
                    Me.ListViewTables.Refresh()
                    ' String tags come from the table path. Their status text is cleared first, so
                    ' a fully successful run leaves it blank. The Tag and image are not reset, but
                    ' the blank status keeps the row out of the error log and out of later
                    ' updates.
                    If TypeOf li.Tag Is String Then
                        li.SubItems(1).Text = ""
                        ' Each line feed followed by GO becomes a semicolon, then the text is
                        ' split at every semicolon, wherever it occurs, and each non-blank piece
                        ' is sent separately. For example, "ALTER TABLE t ADD c int;\r\nCREATE
                        ' INDEX i ON t(c);\r\n" yields two commands plus a blank piece, which is
                        ' skipped.
                        Dim ScriptAry As String() = li.Tag.ToString.Replace(vbLf & "GO", ";").Split(New Char() {";"c})
                        For Each strSQL As String In ScriptAry
                            If strSQL.Trim.Length > 0 Then
                                Try
                                    'This creates a new object
                                    If Not wsTarget.ExecuteScalar(strSQL.Replace(vbLf & "GO", ";")) Then
                                        ObjectSuccessful = False
                                        li.StateImageIndex = 3
                                        li.SubItems(1).Text += " " & wsTarget.Error
                                        HasErrors = True
                                    End If
                                Catch ex As Exception
                                    ObjectSuccessful = False
                                    li.SubItems(1).Text += " " & ex.Message
                                    li.StateImageIndex = 3
                                    HasErrors = True
                                End Try
                            End If
                        Next
                    Else
                        li.SubItems(1).Text = ""
                        ' Array tags come from LoadObjectScript or from the drop-and-create pair.
                        ' Iterating the Tag, typed as Object, relies on late binding.
                        For Each strSQL As String In li.Tag
                            ' This skips Nothing slots and pieces with two or fewer non-space
                            ' characters, such as the line break left after the last GO.
                            If Not strSQL Is Nothing AndAlso strSQL.Trim.Length > 2 Then
                                Try
                                    'This creates a new object
                                    If Not wsTarget.ExecuteScalar(strSQL.Replace(vbLf & "GO", ";")) Then
                                        ObjectSuccessful = False
                                        li.StateImageIndex = 3
                                        HasErrors = True
                                        li.SubItems(1).Text += " " & wsTarget.Error
                                    End If
                                Catch ex As Exception
                                    ObjectSuccessful = False
                                    li.StateImageIndex = 3
                                    HasErrors = True
                                    li.SubItems(1).Text += " " & ex.Message
                                End Try
                            End If
                        Next
                        ' Only when every piece succeeded is the row reset to matched and its Tag
                        ' dropped. That keeps it out of a repeat update and out of the error log.
                        If ObjectSuccessful Then
                            li.SubItems(1).Text = ""
                            li.Tag = Nothing
                            li.StateImageIndex = 2
                        End If
                    End If
                Else
                    ' This is reached for differing rows whose Tag is Nothing or blank, such as
                    ' objects LoadObjectScript could not script.
                    li.SubItems(1).Text = "There is no script available for this object"
                    li.StateImageIndex = 3
                End If
            End If
            Application.DoEvents()
        Next

        If Not HasErrors Then
            Me.UpdateStatus("Database has been updated")
            Me.ButtonUpdateDB.Enabled = False
            Me.ButtonDBPreview.Enabled = False
        Else
            ' The error log lists rows that still have both status text and a Tag, meaning rows
            ' with at least one failed command. Rows with no script have no Tag and are left out.
            Dim sb As New System.Text.StringBuilder()
            Me.UpdateStatus("Process failed on at least one object")
            Me.ButtonUpdateDB.Enabled = True
            Me.ButtonDBPreview.Enabled = True
            For Each li As ListViewItem In Me.ListViewTables.Items
                If li.SubItems(1).Text.Trim.Length > 0 Then
                    If Not li.Tag Is Nothing AndAlso li.Tag.ToString.Trim.Length > 0 Then
                        Me.UpdateStatus(String.Format("Generating Error Log: {0}", li.Text))
                        li.StateImageIndex = 1
                        li.EnsureVisible()
                        Me.ListViewTables.Refresh()
                        sb.AppendFormat("Object:{0}, Result: {1}", li.Text, li.SubItems(1).Text.Trim)
                        sb.Append(vbCrLf)
                        sb.Append(vbCrLf)
                        li.StateImageIndex = 3
                    End If
                End If
                Application.DoEvents()
            Next
            If sb.ToString.Length > 0 Then
                Dim display As New FormDBScript
                display.Text = String.Format("{0} - Database Upgrade Error Log {1}", Application.ProductName, Now())
                display.ScriptData = sb.ToString
                display.ShowDialog()
            End If
        End If
        ' Whichever branch ran, preview ends disabled, and rescan and exit are enabled again.
        Me.ButtonDBPreview.Enabled = False
        Me.ButtonRescan.Enabled = True
        Me.ButtonExit.Enabled = True
    End Sub

    ''' <summary>
    ''' Builds one script from every pending row and shows it, without touching either database.
    ''' String tags are appended as they are. Each array slot with more than two non-space
    ''' characters is followed by a line feed, GO and a line feed, and every object gets one more
    ''' such separator. For example, {"CREATE VIEW v ...", Nothing} gives "CREATE VIEW v
    ''' ...\nGO\n\nGO\n". Rows are left at image 3, and all four buttons are enabled again
    ''' afterwards.
    ''' </summary>
    Private Sub ButtonDBPreview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDBPreview.Click
        Dim sb As New System.Text.StringBuilder()
        Me.ButtonExit.Enabled = False
        Me.ButtonRescan.Enabled = False
        Me.ButtonDBPreview.Enabled = False
        Me.ButtonUpdateDB.Enabled = False

        For Each li As ListViewItem In Me.ListViewTables.Items
            If li.SubItems(1).Text.Trim.Length > 0 Then
                If Not li.Tag Is Nothing AndAlso li.Tag.ToString.Trim.Length > 0 Then
                    Me.UpdateStatus(String.Format("Scripting: {0}", li.Text))
                    li.StateImageIndex = 1
                    li.EnsureVisible()
                    Me.ListViewTables.Refresh()
                    If TypeOf li.Tag Is String Then
                        sb.Append(li.Tag)
                    Else
                        For Each strSQL As String In li.Tag
                            If Not strSQL Is Nothing AndAlso strSQL.Trim.Length > 2 Then
                                sb.Append(strSQL)
                                sb.AppendFormat("{0}GO{0}", vbLf)
                            End If
                        Next
                    End If
                    sb.AppendFormat("{0}GO{0}", vbLf)
                    li.StateImageIndex = 3
                End If
            End If
            Application.DoEvents()
        Next

        If sb.ToString.Length > 0 Then
            Dim display As New FormDBScript
            display.Text = String.Format("{0} - Database Upgrade Strips {1}", Application.ProductName, Now())
            display.ScriptData = sb.ToString
            display.ShowDialog()
        End If
        Me.ButtonUpdateDB.Enabled = True
        Me.ButtonDBPreview.Enabled = True
        Me.ButtonRescan.Enabled = True
        Me.ButtonExit.Enabled = True
    End Sub

    ''' <summary>
    ''' This rescans the network for the source server list only; ButtonSrv does the same for the
    ''' target.
    ''' </summary>
    Private Sub BtnServers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnServers.Click
        GetServersForList(Me.srcServer)
    End Sub

    Private Sub ButtonRescan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRescan.Click
        ' As in the update, DoEvents in the scan would otherwise let these clicks re-enter it.
        Me.ButtonExit.Enabled = False
        Me.ButtonRescan.Enabled = False
        Try
            CompareDatabases()
        Finally
            Me.ButtonRescan.Enabled = True
            Me.ButtonExit.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The source database list is reloaded only when DirtyChecker1 reports a change or the list is
    ''' empty, and only when server, login and password are all non-blank. The checker is cancelled
    ''' first and started again afterwards, whether or not a load ran.
    ''' </summary>
    Private Sub srcDatabases_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles srcDatabases.Enter
        If Me.DirtyChecker1.IsDirty OrElse Me.srcDatabases.Items.Count = 0 Then

            Me.DirtyChecker1.Cancel()

            If (Me.srcServer.Text.Trim.Length > 0 AndAlso Me.srcLogin.Text.Trim.Length > 0 AndAlso _
                Me.srcPWD.Text.Trim.Length > 0) Then

                Try
                    Me.UpdateStatus("Retrieving list of databases...")

                    Me.srcDatabases.Items.Clear()
                    ' SQL Server authentication is used, with the typed login and password.
                    ' Enumerating m_sqlServer.Databases opens the connection, and databases
                    ' flagged IsSystemObject, such as master, are left out. Any failure is shown
                    ' in a message box and leaves the list only partly filled.
                    m_sqlServerConn = New ServerConnection()
                    m_sqlServerConn.ServerInstance = Me.srcServer.Text
                    m_sqlServerConn.LoginSecure = False
                    m_sqlServerConn.Login = Me.srcLogin.Text
                    m_sqlServerConn.Password = Me.srcPWD.Text

                    m_sqlServer = New Server(m_sqlServerConn)

                    Dim db As Microsoft.SqlServer.Management.Smo.Database

                    For Each db In m_sqlServer.Databases
                        If Not db.IsSystemObject Then
                            Me.srcDatabases.Items.Add(db.Name)
                        End If
                    Next
                    m_sqlServerConn.Disconnect()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    ' The connection is closed here too, because the Disconnect above is skipped
                    ' when enumeration throws.
                    If m_sqlServerConn.IsOpen Then
                        m_sqlServerConn.Disconnect()
                    End If
                    m_sqlServerConn = Nothing
                    m_sqlServer = Nothing
                    Me.UpdateStatus("Ready...")
                End Try


            End If

            Me.DirtyChecker1.Start()

        End If
    End Sub

    ''' <summary>
    ''' This does the same as the source handler, for the target combo and its text boxes, and
    ''' shares m_sqlServerConn and m_sqlServer with it.
    ''' </summary>
    Private Sub trgDatabase_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trgDatabase.Enter
        If Me.DirtyChecker1.IsDirty OrElse Me.trgDatabase.Items.Count = 0 Then

            Me.DirtyChecker1.Cancel()

            If (Me.trgServer.Text.Trim.Length > 0 AndAlso Me.trgLogin.Text.Trim.Length > 0 AndAlso Me.trgPwd.Text.Trim.Length > 0) Then
                Try
                    Me.UpdateStatus("Retrieving list of databases...")

                    Me.trgDatabase.Items.Clear()
                    m_sqlServerConn = New ServerConnection()
                    m_sqlServerConn.ServerInstance = Me.trgServer.Text
                    m_sqlServerConn.LoginSecure = False
                    m_sqlServerConn.Login = Me.trgLogin.Text
                    m_sqlServerConn.Password = Me.trgPwd.Text

                    m_sqlServer = New Server(m_sqlServerConn)

                    Dim db As Microsoft.SqlServer.Management.Smo.Database

                    For Each db In m_sqlServer.Databases
                        If Not db.IsSystemObject Then
                            Me.trgDatabase.Items.Add(db.Name)
                        End If
                    Next
                    m_sqlServerConn.Disconnect()
                Catch ex As Exception
                    MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    If m_sqlServerConn.IsOpen Then
                        m_sqlServerConn.Disconnect()
                    End If
                    m_sqlServerConn = Nothing
                    m_sqlServer = Nothing
                    Me.UpdateStatus("Ready...")
                End Try


            End If

            Me.DirtyChecker1.Start()

        End If
    End Sub

    Private Sub FormVerifyDatabase_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub ButtonSrv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSrv.Click
        GetServersForList(Me.trgServer)
    End Sub
End Class
