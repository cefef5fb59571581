''' <summary>
''' Shows a database script in a scrollable text box, offers a button to copy it to the clipboard,
''' and closes with OK.
''' </summary>
Public Class FormDBScript

    Public WriteOnly Property ScriptData() As String
        Set(ByVal Value As String)
            ' Line endings are unified to LF so that each semicolon ending a line becomes a
            ' separate GO line, as "a;\r\nb" becomes "a\r\nGO\r\nb"; LF then goes back to CRLF.
            Me.TextBoxScript.Text = Value.Replace(vbCrLf, vbLf).Replace(";" & vbLf, String.Format("{0}GO{0}", vbLf)).Replace(vbLf, vbCrLf)
        End Set
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub FormDBScript_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TextBoxScript.ScrollBars = System.Windows.Forms.ScrollBars.Both
    End Sub

    Private Sub ButtonCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCopy.Click
        Clipboard.SetText(Me.TextBoxScript.Text)

    End Sub

End Class
