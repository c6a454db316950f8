Imports System.IO
Imports Xunit

' 011: the Updater's script parsing, and one real update through the stand-in SQL Server.
Public Class UpdaterTests

    ' FrmUpdater reads Scripts\ beside the program, i.e. beside the test runner here.
    Private Shared Function ScriptsDir() As String
        Dim dir As String = Path.Combine(Application.StartupPath, "Scripts")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    <Fact>
    Public Sub ParsesCountAndScriptsBetweenMarkers()
        Dim name As String = "UpdaterTests_" & Guid.NewGuid().ToString("N")
        Dim file As String = Path.Combine(ScriptsDir(), name & ".txt")
        ' Two scripts announced, but the closing marker 0000000003 is missing.
        System.IO.File.WriteAllText(file, "####2####" & vbCrLf & "0000000001SELECT 1" & vbCrLf & "0000000002SELECT 2" & vbCrLf)
        Try
            Using frm As New Updater.FrmUpdater()
                Assert.Equal(2, frm.GetFileName_ReturnScriptCount(name))
                Assert.StartsWith("SELECT 1" & vbCrLf & "--Updated Time : ", frm.Return_Selected_Script_By_Number(1, name))
                Assert.Equal("", frm.Return_Selected_Script_By_Number(2, name))
            End Using
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub

End Class
