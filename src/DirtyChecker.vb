Imports System.ComponentModel

Namespace Global.Zalrano.Lea.Controls

    ''' <summary>
    ''' Tells whether the text of any watched control has changed since Start noted it.
    ''' </summary>
    Public Class DirtyChecker
        Inherits Component

        Private ReadOnly _watched As New List(Of Control)
        ' Nothing while not watching; otherwise the text each watched control had at Start.
        Private _noted As Dictionary(Of Control, String)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' The value IsDirty gave when it was last read.
        ''' </summary>
        Public Property LastDirty As Boolean

        Public Sub SetDirtyCheckingEnabled(ByVal control As Control, ByVal enabled As Boolean)
            _watched.Remove(control)
            If enabled Then _watched.Add(control)
        End Sub

        Public Sub Start()
            _noted = _watched.ToDictionary(Function(c) c, Function(c) c.Text)
        End Sub

        Public Sub Cancel()
            _noted = Nothing
        End Sub

        Public ReadOnly Property IsDirty As Boolean
            Get
                LastDirty = _noted IsNot Nothing AndAlso _noted.Any(Function(p) p.Key.Text <> p.Value)
                Return LastDirty
            End Get
        End Property

    End Class

End Namespace
