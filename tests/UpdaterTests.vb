Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' 011: the Updater's script parsing, and one real update through the stand-in SQL Server.
Public Class UpdaterTests

    ' FrmUpdater reads Scripts\ beside the program, i.e. beside the test runner here.
    Private Shared Function ScriptsDir() As String
        ' Creates the folder if it is missing, so a test can write a script file there before any
        ' form runs.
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
                ' The count comes from the ####2#### header, not from the markers actually found.
                Assert.Equal(2, frm.GetFileName_ReturnScriptCount(name))
                ' Script 1 runs from its marker up to marker 0000000002, and the text comes back
                ' with an update-time comment line appended.
                Assert.StartsWith("SELECT 1" & vbCrLf & "--Updated Time : ", frm.Return_Selected_Script_By_Number(1, name))
                ' Script 2 has no closing marker 0000000003, so it comes back empty.
                Assert.Equal("", frm.Return_Selected_Script_By_Number(2, name))
            End Using
        Finally
            System.IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateCreatesEveryTableAndRunsAgainWithoutHarm()
        ' A fresh database made by the Updater (TestDatabase.Create), then the Update once more.
        Dim CnString As String = TestDatabase.Create("Updater")
        ' The second update runs against the database the first one already built, so the success
        ' text shows the scripts can run again over existing tables.
        Using frm As New Updater.FrmUpdater()
            frm.Show()
            frm.CnString = CnString
            frm.chkAccept.Checked = True
            frm.btnUpdate.PerformClick()
            Assert.Equal("همه وظایف با موفقیت انجام شدند", frm.txtErrorResults.Text)
        End Using
        Using cn As New SqlConnection(CnString)
            cn.Open()
            ' Each OBJECT_ID('name') in the structure script names a table. Counting its rows
            ' throws for any table the update did not create.
            For Each m As Match In Regex.Matches(System.IO.File.ReadAllText(Path.Combine(ScriptsDir(), "Structure_001.txt")), "OBJECT_ID\('(\w+)'")
                Using cmd As New SqlCommand("SELECT COUNT(*) FROM " & m.Groups(1).Value, cn)
                    cmd.ExecuteScalar()
                End Using
            Next
            ' The first-rows script leaves exactly one company.
            Using cmd As New SqlCommand("SELECT COUNT(*) FROM GN_Company", cn)
                Assert.Equal(1, CInt(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpdateReportsAnUnreachableServer()
        Using frm As New Updater.FrmUpdater()
            frm.Show()
            ' Port 1 with a two-second connect timeout makes the connection fail fast. The result
            ' box must then hold an error, rather than the success text or nothing.
            frm.CnString = "Data Source=127.0.0.1,1;Initial Catalog=Updater;User ID=sa;Password=123;Connect Timeout=2;"
            frm.chkAccept.Checked = True
            frm.btnUpdate.PerformClick()
            Assert.NotEqual("همه وظایف با موفقیت انجام شدند", frm.txtErrorResults.Text)
            Assert.NotEqual("", frm.txtErrorResults.Text.Trim())
        End Using
    End Sub

End Class
