Imports System.Data.SqlClient

' A fresh ERP database on the SQL Server stand-in, made by the Updater (011) as a user makes one: its
' Update runs Scripts/Structure_001.txt (the tables) and Structure_002.txt (the first rows) beside the program.
' Also closes the message boxes that a test's code shows.
Public Module TestDatabase

    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")

    Public Function ConnectionString(ByVal Db_ As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & Db_ & ";User ID=sa;Password=123"
    End Function

    ' Creates the database under a fresh name starting with Prefix_ and returns its connection string.
    Public Function Create(ByVal Prefix_ As String) As String
        Dim Cn_ As String = ConnectionString(Prefix_ & Guid.NewGuid().ToString("N").Substring(0, 8))
        Using Frm_ As New Updater.FrmUpdater()
            Frm_.Show()
            Frm_.CnString = Cn_
            Frm_.chkAccept.Checked = True
            Frm_.btnUpdate.PerformClick()
            If Frm_.txtErrorResults.Text <> "همه وظایف با موفقیت انجام شدند" Then Throw New Exception(Frm_.txtErrorResults.Text)
        End Using
        Return Cn_
    End Function

    ' Closes each message box that the code shows on this thread, other than owner, and keeps its title.
    Public Function AnswerMessageBoxes(owner As Form, titles As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f IsNot owner AndAlso f.Modal Then titles.Add(f.Text) : f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Public Function Scalar(ByVal Cn_ As String, ByVal Sql_ As String) As Object
        Using c As New SqlConnection(Cn_), cmd As New SqlCommand(Sql_, c)
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
