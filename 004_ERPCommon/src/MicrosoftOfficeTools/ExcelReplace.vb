' Opens a workbook through Excel automation, applies each find/replace pair to every sheet, then
' saves and quits Excel. If an exception occurs, the message is shown and the Finally block closes
' the workbook without saving and quits Excel.
Imports Microsoft.Office.Interop.Excel

Namespace MicrosoftOfficeTools
Public Class ExcelReplace
    Public Sub ReplaceExcelFile(ByVal FileName_ As String, ByVal Find_() As String, ByVal Replace_() As String)
        Dim oExcel As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim oBooks As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Try

            oExcel = New Microsoft.Office.Interop.Excel.Application
            ' Turns off prompts so that Save and Close do not stop on a dialog.
            oExcel.DisplayAlerts = False

            oBooks = oExcel.Workbooks.Open(FileName_)

            ' Find_ and Replace_ are parallel arrays, so Replace_ needs at least as many elements
            ' as Find_.
            For seq As Integer = LBound(Find_) To UBound(Find_)
                For Each ws In oBooks.Sheets
                    ws.Range("A1", "AZ3000").Replace(Find_(seq), Replace_(seq))
                Next
            Next

            oBooks.Save()
            oBooks.Close()
            ' Clearing the references stops the Finally block from closing or quitting a second
            ' time.
            oBooks = Nothing
            oExcel.Quit()
            oExcel = Nothing
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            If oBooks IsNot Nothing Then oBooks.Close(False)
            If oExcel IsNot Nothing Then oExcel.Quit()
        End Try
    End Sub
    Public Sub testReplace()
        Dim oExcel As New Microsoft.Office.Interop.Excel.Application
        oExcel.DisplayAlerts = False
        Dim oBooks As Microsoft.Office.Interop.Excel.Workbook

        oBooks = oExcel.Workbooks.Open("d:\excel\excel_find_replace.xlsx")
        Dim oSheet As Microsoft.Office.Interop.Excel.Worksheet = oBooks.Sheets("Sheet1")

        For Each ws In oBooks.Sheets
            ws.Range("A1", "AZ3000").Replace("date", "alex")
            ws.Range("A1", "AZ3000").Replace("name", "smith")
        Next

        oBooks.Save()
        oBooks.Close()
        oExcel.Quit()

        MsgBox("Finish")
    End Sub
End Class
End Namespace
