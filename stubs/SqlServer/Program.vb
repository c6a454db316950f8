' Stands in for Microsoft SQL Server: a TDS server on 127.0.0.1 for the suite's unchanged SqlClient code; each database
' (Initial Catalog) is a SQLite file in the data folder, and T-SQL is rewritten into SQLite's dialect.
' Usage: mono SqlServer.exe [port (1433)] [data folder (./data)]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports SqlServer.Engine
Imports SqlServer.Tds

Public Module Program

    Public Function Main(ByVal args() As String) As Integer
        Dim port As Integer = 1433
        Dim folder As String = IO.Path.Combine(Environment.CurrentDirectory, "data")
        Try
            If args.Length > 0 Then port = Integer.Parse(args(0))
            If args.Length > 1 Then folder = IO.Path.GetFullPath(args(1))
            IO.Directory.CreateDirectory(folder)
            Database.DataFolder = folder
            TdsConnection.Verbose = Environment.GetEnvironmentVariable("SQLSTANDIN_VERBOSE") = "1"
            TsqlFunctions.RegisterAll()

            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", databases in " & folder)
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim conn As New TdsConnection(client)
                Dim th As New Thread(AddressOf conn.Run) With {.IsBackground = True}
                th.Start()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.Message)
            Return 1
        End Try
    End Function

End Module
