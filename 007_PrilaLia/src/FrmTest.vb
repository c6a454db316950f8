' Lets Panel1 accept drops and copies the dropped text into the form's caption, showing any
' exception's message in an error box.
Imports WelmeviaLibrary
Imports DevComponents.DotNetBar.Controls
Public Class FrmTest

    Private Sub Panel1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Panel1.DragDrop
        Try
            ' Only the Text format is requested, and no check is made that the drop actually
            ' carries text.
            Me.Text = e.Data.GetData(DataFormats.Text)
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")


        End Try
    End Sub

    Private Sub Panel1_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Panel1.DragEnter
        Try
            ' Every drag is accepted as Copy, whatever its data format.
            e.Effect = DragDropEffects.Copy
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try

    End Sub
End Class
