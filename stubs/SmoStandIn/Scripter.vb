' SMO stand-in: Microsoft.SqlServer.Management.Smo.Scripter and ScriptingOptions. The script of an
' object is built from the server's catalog as it is now, one string a batch.
Imports System.Collections.Specialized
Imports Microsoft.SqlServer.Management.Sdk.Sfc

Namespace Microsoft.SqlServer.Management.Smo

    Public Class ScriptingOptions
        Public Property DriAll As Boolean
        Public Property DriIncludeSystemNames As Boolean
        Public Property IncludeDatabaseContext As Boolean
        Public Property PrimaryObject As Boolean = True
        Public Property [Default] As Boolean
        Public Property IncludeHeaders As Boolean
        Public Property SchemaQualify As Boolean = True
        Public Property TargetServerVersion As SqlServerVersion
        Public Property NoCommandTerminator As Boolean
        Public Property NoCollation As Boolean
        Public Property ClusteredIndexes As Boolean
        Public Property DriIndexes As Boolean
        Public Property DriClustered As Boolean
        Public Property DriPrimaryKey As Boolean
        ''' <summary>A table's script takes its other indexes.</summary>
        Public Property Indexes As Boolean
        ''' <summary>A table's script takes its triggers.</summary>
        Public Property Triggers As Boolean
    End Class

    Public Class Scripter

        Public ReadOnly Property Server As Server
        Public Property Options As New ScriptingOptions

        Public Sub New(ByVal server As Server)
            Me.Server = server
        End Sub

        ''' <summary>
        ''' A "USE [db]" batch first where IncludeDatabaseContext is set, then the object's batches,
        ''' the first behind a header comment where IncludeHeaders is set.
        ''' </summary>
        Public Function Script(ByVal urns() As Urn) As StringCollection
            Dim batches As New StringCollection
            For Each urn In urns
                Dim parts As List(Of String) = urn.Target.Script(Options)
                If Options.IncludeDatabaseContext Then batches.Add(String.Format("USE [{0}]", urn.Target.Database.Name))
                If Options.IncludeHeaders Then parts(0) = String.Format("/* {0} [dbo].[{1}] */{2}{3}", urn.Target.Kind, urn.Target.Name, vbCrLf, parts(0))
                batches.AddRange(parts.ToArray)
            Next
            Return batches
        End Function

    End Class

End Namespace
