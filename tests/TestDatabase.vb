Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

' A fresh ERP database on the SQL Server stand-in, made as the Updater (011) makes one: each numbered
' script of Scripts/Structure_001.txt (the tables) and Structure_002.txt (the first rows), in order.
Public Module TestDatabase

    Public ReadOnly Server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSTANDIN_PORT"), "14330")

    Public Function ConnectionString(ByVal Db_ As String) As String
        Return "Data Source=" & Server & ";Initial Catalog=" & Db_ & ";User ID=sa;Password=123"
    End Function

    ' Creates the database under a fresh name starting with Prefix_ and returns its connection string.
    Public Function Create(ByVal Prefix_ As String) As String
        Dim Cn_ As String = ConnectionString(Prefix_ & Guid.NewGuid().ToString("N").Substring(0, 8))
        Dim Dir_ As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(Dir_.FullName, "011_Updater/src/Scripts"))
            Dir_ = Dir_.Parent
        Loop
        Using c As New SqlConnection(Cn_)
            c.Open()
            For Each File_ In {"Structure_001.txt", "Structure_002.txt"}
                ' "####N####", then each script after its ten-digit number; the last number closes the last script.
                Dim Parts_ = Regex.Split(File.ReadAllText(Path.Combine(Dir_.FullName, "011_Updater/src/Scripts", File_)), "^\d{10}\r?$", RegexOptions.Multiline)
                For Each Script_ In Parts_.Skip(1)
                    If Script_.Trim.Length = 0 Then Continue For
                    Using cmd As New SqlCommand(Script_, c)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Return Cn_
    End Function

    Public Function Scalar(ByVal Cn_ As String, ByVal Sql_ As String) As Object
        Using c As New SqlConnection(Cn_), cmd As New SqlCommand(Sql_, c)
            c.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
