Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' 006 DirectSQL, 008 RestoreDB and 009 Troubleshooter, driven through their forms' own buttons
' (shown under Xvfb); 006 and 008 work against the SQL Server stand-in.
Public Class ToolsTests
    Implements IDisposable

    ''' <summary>
    ''' The same server address as the other tests, with the port from SQLSTANDIN_PORT or 14330.
    ''' </summary>
    Private Shared ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")
    ' The tools read and write the connection files beside the program (here the test runner).
    Private Shared ReadOnly CnFile As String = Application.StartupPath & "\CnString.txt"
    Private Shared ReadOnly MasterFile As String = Application.StartupPath & "\CnStringMasterDB.txt"
    ' Each run gets its own databases.
    Private Shared ReadOnly Run As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' xUnit disposes the class instance after each test, so both connection files are removed and
    ''' no test reads files left by another.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(CnFile) : File.Delete(MasterFile)
    End Sub

    Private Shared Function Cn(db As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & db & ";User ID=sa;Password=123"
    End Function

    ''' <summary>
    ''' Searches the form's whole control tree and takes the first control with that name; an
    ''' unknown name throws. The Object result lets the tests set Checked, Text and similar
    ''' properties late-bound, without casts.
    ''' </summary>
    Private Shared Function Ctl(frm As Form, name As String) As Object
        Return frm.Controls.Find(name, True)(0)
    End Function

    Private Shared Function Scalar(db As String, sql As String) As Object
        Using c As New SqlConnection(Cn(db)), cmd As New SqlCommand(sql, c)
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Fills the connection form for one authentication mode and saves, with the TestDatabase timer
    ''' closing message boxes. The save must show exactly one box, whose title is asserted at the
    ''' end.
    ''' </summary>
    Private Shared Sub SaveWith(windowsMode As Boolean)
        Dim frm As New Troubleshooter.FrmConnectionStringBuilder
        Dim titles As New List(Of String)
        frm.Show()
        Dim t = AnswerMessageBoxes(frm, titles)
        Try
            ' The radio button chosen here decides which connection-string template is written.
            Ctl(frm, If(windowsMode, "optWindowsAuthentication", "optSqlServerAuthentication")).Checked = True
            Ctl(frm, "cboSqlServerInstances").Text = "127.0.0.1,1433"
            Ctl(frm, "txtUserName").Text = "erp"
            Ctl(frm, "txtPassword").Text = "p@ss"
            Ctl(frm, "btnSave").PerformClick()
        Finally
            ' The timer is stopped first, so its tick no longer runs once this form is gone.
            t.Stop()
            frm.Close()
        End Try
        Assert.Equal({"اتمام عملیات"}, titles.ToArray())
    End Sub

    <Fact>
    Public Sub Troubleshooter_WritesBothFilesFromTheChosenTemplate()
        ' The second save overwrites both files. Windows mode writes Integrated Security=True, SQL
        ' mode writes the entered user and password, and the two files differ only in the catalog,
        ' ERPDB or master.
        SaveWith(windowsMode:=True)
        Assert.Equal("Data Source=127.0.0.1,1433;Initial Catalog=ERPDB;Integrated Security=True", File.ReadAllText(CnFile))
        Assert.Equal("Data Source=127.0.0.1,1433;Initial Catalog=master;Integrated Security=True", File.ReadAllText(MasterFile))

        SaveWith(windowsMode:=False)
        Assert.Equal("Data Source=127.0.0.1,1433;Initial Catalog=ERPDB;User ID=erp;Password=p@ss", File.ReadAllText(CnFile))
        Assert.Equal("Data Source=127.0.0.1,1433;Initial Catalog=master;User ID=erp;Password=p@ss", File.ReadAllText(MasterFile))
        ' The files it writes are the ones SqlClient reads.
        Assert.Equal("master", New SqlConnectionStringBuilder(File.ReadAllText(MasterFile)).InitialCatalog)
    End Sub

    <Fact>
    Public Sub DirectSQL_ExecutesThenSelects()
        ' Run keeps the database name distinct from other runs of the suite.
        ERP_Common.PublicVariables.CnString = Cn("ToolsDirectSQL" & Run)
        Dim frm As New DirectSQL.FrmQuery
        frm.Show()   ' never closed: closing ends the program
        Try
            Dim mode = Ctl(frm, "cboExecuteOrSelect"), query = Ctl(frm, "txtQuery"), messages = Ctl(frm, "txtMessages")
            ' Index 1 runs the text as a command and reports affected rows; index 0, further down,
            ' runs it as a query into the grid.
            mode.SelectedIndex = 1
            query.Text = "CREATE TABLE T1 (ID int, Name nvarchar(50))"
            Ctl(frm, "btnRun").PerformClick()
            ' Three rows in one multi-row VALUES clause, hence the count of 3 in the message.
            query.Text = "INSERT INTO T1 (ID, Name) VALUES (1, N'a'), (2, N'b'), (3, N'c')"
            Ctl(frm, "btnRun").PerformClick()
            Assert.Equal("Count Afected Rows : 3", messages.Text)

            mode.SelectedIndex = 0
            query.Text = "SELECT * FROM T1"
            Ctl(frm, "btnRun").PerformClick()
            Assert.Equal(" Count : 3", Ctl(frm, "lblRowCounts").Text)
            Assert.Equal("TabGrid", Ctl(frm, "TabControl1").SelectedTab.Name)

            ' Only the selection runs when there is one.
            query.Text = "SELECT Name FROM T1 WHERE ID = 2" & vbCrLf & "this line is not run"
            ' Only the first line is selected. The second line is not valid SQL, so a count of 1
            ' and the value b show that the selection alone ran.
            query.Select(0, query.Text.IndexOf(vbCrLf))
            Ctl(frm, "btnRun").PerformClick()
            Assert.Equal(" Count : 1", Ctl(frm, "lblRowCounts").Text)
            Assert.Equal("b", Ctl(frm, "DataGridView1").Rows(0).Cells(0).Value)

            ' The server's error goes to the Messages tab.
            query.Text = "SELECT * FROM NoSuchTable"
            Ctl(frm, "btnRun").PerformClick()
            ' On a server error the message text is non-empty, the Messages tab comes forward and
            ' the row count drops to 0.
            Assert.NotEqual("", messages.Text)
            Assert.Equal("TabMessage", Ctl(frm, "TabControl1").SelectedTab.Name)
            Assert.Equal(" Count : 0", Ctl(frm, "lblRowCounts").Text)
        Finally
            frm.Hide()
        End Try
    End Sub

    ''' <summary>
    ''' Writes both connection files before the form is created, since the tool reads them from
    ''' beside the program. Returns the titles of the boxes it showed.
    ''' </summary>
    Private Shared Function Restore(db As String, backupPath As String) As List(Of String)
        File.WriteAllText(CnFile, Cn(db))
        File.WriteAllText(MasterFile, Cn("master"))
        Dim frm As New RestoreDB.FrmRestoreDB
        Dim titles As New List(Of String)
        frm.Show()   ' never closed: closing ends the program
        Dim t = AnswerMessageBoxes(frm, titles)
        Try
            Ctl(frm, "txtBackupPath_1").Text = backupPath
            Dim ok = Ctl(frm, "cmdOk")
            ok.PerformClick()
            ' The worker's message comes back to this thread; the buttons come back when it ends.
            Dim until = Now.AddSeconds(60)
            ' Waits up to 60 seconds for both a message box and the re-enabled OK button. DoEvents
            ' pumps messages so the worker's result and the closing timer can run on this thread.
            ' On timeout the loop ends with whatever titles were caught.
            Do Until (titles.Count > 0 AndAlso ok.Enabled) OrElse Now > until
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop
        Finally
            t.Stop()
            frm.Hide()
        End Try
        Return titles
    End Function

    <Fact>
    Public Sub RestoreDB_RestoresABackupOntoTheDatabaseOfCnString()
        Dim db = "ToolsRestoreDB" & Run, bak = Path.Combine(Path.GetTempPath(), db & ".bak")
        Scalar(db, "CREATE TABLE Kept (ID int)")
        Scalar(db, "INSERT INTO Kept (ID) VALUES (1)")
        ' The backup runs over a master connection with the path passed as a parameter; at this
        ' point only the row with ID 1 exists.
        Using c As New SqlConnection(Cn("master")), cmd As New SqlCommand("BACKUP DATABASE " & db & " TO DISK = @p", c)
            cmd.Parameters.AddWithValue("@p", bak)
            c.Open()
            cmd.ExecuteNonQuery()
        End Using
        ' This row is added after the backup, so a count of 1 afterwards shows the restore
        ' replaced the data.
        Scalar(db, "INSERT INTO Kept (ID) VALUES (2)")

        Assert.Equal({"اتمام عملیات"}, Restore(db, bak).ToArray())
        Assert.Equal(1, CInt(Scalar(db, "SELECT COUNT(*) FROM Kept")))

        ' A missing backup is reported and the database stays as it was.
        Assert.Equal({"عملیات با شکست مواجه شد"}, Restore(db, bak & ".missing").ToArray())
        Assert.Equal(1, CInt(Scalar(db, "SELECT COUNT(*) FROM Kept")))
        ' The backup file in the temp folder is removed only when every assert above has passed.
        File.Delete(bak)
    End Sub

End Class
