''' <summary>
''' Tells how to find a SQL Server's name by hand when the list of servers misses it.
''' </summary>
Public Class FrmHelpFindServerNameManually

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
