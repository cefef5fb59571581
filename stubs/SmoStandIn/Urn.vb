' SMO stand-in: Microsoft.SqlServer.Management.Sdk.Sfc.Urn, the address of an object that the
' Scripter scripts.
Imports Microsoft.SqlServer.Management.Smo

Namespace Microsoft.SqlServer.Management.Sdk.Sfc

    Public Class Urn

        Friend ReadOnly Target As SmoObject

        Friend Sub New(ByVal target As SmoObject)
            Me.Target = target
        End Sub

        Public ReadOnly Property Value As String
            Get
                ' Without SMO's Server step and Schema attribute.
                Return String.Format("Database[@Name='{0}']/{1}[@Name='{2}']", Target.Database.Name, Target.Kind, Target.Name)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Value
        End Function

    End Class

End Namespace
