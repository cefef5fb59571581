Imports System.Text.RegularExpressions

Namespace Global.Zalrano.Lea.Controls.UIClasses

    Public Class StringFunctions

        ''' <summary>
        ''' Folds each run of white space to one space, so that texts that differ only in spacing
        ''' compare equal.
        ''' </summary>
        Public Function BeTrim(ByVal s As String) As String
            Return Regex.Replace(s, "\s+", " ")
        End Function

    End Class

End Namespace
