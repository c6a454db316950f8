' Asks the user to pick a workbook and loads each table the ACE OLE DB provider lists into one
' DataSet, one DataTable per sheet name, with the first row read as headers. A sheet that fails is
' written to the console and skipped. Connection errors are shown through Msg.Err, and the partly
' filled DataSet is still returned.
Option Strict Off

Imports System.Data.OleDb
Imports WelmeviaLibrary
Namespace MicrosoftOfficeTools
Public Class Excel_Read

    Public Function GetDataFromExcel() As DataSet
        Dim FileExcel As String = ""
        Dim OpenF As New System.Windows.Forms.OpenFileDialog
        OpenF.Filter = "Excel Files|*.xlsx|Old versions of Excel|*.xls|All Files|*.*"
        OpenF.ShowDialog()
        FileExcel = OpenF.FileName

        ' Cancelling the dialog leaves FileName empty, so Nothing is returned instead of an empty
        ' DataSet.
        If FileExcel.Trim = "" Then
            Return Nothing
        End If

        Dim dtExcel As New DataSet

        Dim oleExcel As OleDbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + FileExcel + ";Extended Properties=""Excel 12.0 Xml;HDR=YES""")

        Try

            oleExcel.Open()
            Dim dtSheets As New DataTable
            ' Each schema row's table_name is the sheet or range name that the provider accepts in
            ' a FROM clause.
            dtSheets = oleExcel.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)

            If Not dtSheets Is Nothing OrElse dtSheets.Rows.Count > 0 Then
                Dim sheetNo As Integer
                For sheetNo = 0 To dtSheets.Rows.Count - 1
                    Try
                        Dim SheetName As String = dtSheets.Rows(sheetNo)("table_name").ToString()
                        Dim oleCommand As OleDbDataAdapter
                        ' Brackets let names that contain spaces or a dollar sign be queried as
                        ' they are.
                        oleCommand = New OleDbDataAdapter("SELECT * FROM [" + SheetName + "]", oleExcel)
                        ' The name passed to Fill becomes the DataTable name in dtExcel.
                        oleCommand.Fill(dtExcel, SheetName)
                    Catch ex As DataException
                        Console.WriteLine(ex.Message)
                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                    End Try

                Next
            End If

        Catch ex As OleDbException
            Call Msg.Err(ex.Message, "خطا در خواندن فایل اکسل")
        Catch ex As Exception
            Call Msg.Err(ex.Message, "خطا در خواندن فایل اکسل")
        Finally
            ' Open may have thrown, so the connection is closed only if it actually opened.
            If oleExcel.State = ConnectionState.Open Then
                oleExcel.Close()
            End If
        End Try
        Return dtExcel


    End Function

End Class
End Namespace
