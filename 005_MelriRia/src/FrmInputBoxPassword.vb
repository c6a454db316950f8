''' <summary>
''' Prompts for a password; the return button stores the typed text and sets IsSelected before
''' closing, so callers check IsSelected once the form has closed.
''' </summary>
Public Class FrmInputBoxPassword
    Private Password_ As String = ""
    Private IsSelected_ As Boolean = False

    Public ReadOnly Property Password() As String
        Get
            Return Password_
        End Get
    End Property

    Public ReadOnly Property IsSelected() As Boolean
        Get
            Return IsSelected_
        End Get
    End Property

    Private Sub btnReturn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReturn.Click
        Password_ = txtPassword.Text
        IsSelected_ = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing here leaves Password empty and IsSelected False, which marks the prompt as
    ''' cancelled.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
End Class
