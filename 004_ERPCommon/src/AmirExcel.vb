' Exports a DataTable to a new Excel workbook through COM interop and leaves Excel open for the
' user to work in. Callers set DataSource, and optionally StartCell, which defaults to A1, and
' then call OpenExcelFile. If no data source is set, the call does nothing. Every cell value is
' turned into text and written to the sheet in one block assignment.
Imports WelmeviaLibrary

Public Class AmirExcel

    Private StartCell_ As String = "A1"
    Public Property StartCell() As String
        Get
            Return StartCell_
        End Get
        Set(ByVal value As String)
            StartCell_ = value
        End Set
    End Property
    Private DataSource_ As DataTable = Nothing
    Public Property DataSource() As DataTable
        Get
            Return DataSource_
        End Get
        Set(ByVal value As DataTable)
            DataSource_ = value
        End Set
    End Property

    Public Sub OpenExcelFile()

        If DataSource_ IsNot Nothing Then
            ' The previous culture is saved here so the Finally block can put it back whether the
            ' export succeeds or fails.
            Dim OldCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Dim EXL As Microsoft.Office.Interop.Excel.Application = Nothing
            Try
                ' Sets the culture of the calling thread for the duration of this export; it is
                ' restored afterwards.
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
                EXL = New Microsoft.Office.Interop.Excel.ApplicationClass
                Dim Rg As Microsoft.Office.Interop.Excel.Range
                Rg = EXL.Workbooks.Add.Worksheets(1).Range(StartCell_)
                Rg = Rg.Resize(DataSource_.Rows.Count, DataSource_.Columns.Count)

                ' VB array bounds are upper indexes, so this array is one row and one column
                ' larger than the data, and the loops leave those extra slots empty.
                Dim VA(DataSource_.Rows.Count, DataSource_.Columns.Count) As String
                For I As Int32 = 0 To DataSource_.Rows.Count - 1
                    For J As Int32 = 0 To DataSource_.Columns.Count - 1
                        VA(I, J) = DataSource_.Rows(I).Item(J).ToString
                    Next
                Next

                Rg.Value() = VA
                ' Visible and UserControl hand the Excel instance to the user, so it stays open
                ' after this method returns.
                EXL.Visible = True
                EXL.UserControl = True
                Rg = Nothing
            Catch ex As Exception
                If EXL IsNot Nothing Then
                    Try
                        ' Alerts are turned off so Quit does not prompt about the unsaved
                        ' workbook. Any failure during this cleanup is swallowed so that the
                        ' original error message is still shown.
                        EXL.DisplayAlerts = False
                        EXL.Quit()
                    Catch
                    End Try
                End If
                MsgBox(ex.Message)
            Finally
                Threading.Thread.CurrentThread.CurrentCulture = OldCulture
            End Try

        End If

    End Sub


End Class
