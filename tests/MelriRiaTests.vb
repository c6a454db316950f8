Imports System.Data.SqlClient
Imports Xunit

' 005: MelriRia's controls as 003 and 008 drive them, and the report templates through the stand-in SQL Server.
Public Class MelriRiaTests

    <Fact>
    Public Sub FarsiDateTakesOnlyValidPersianDates()
        Using uc As New MelriRia.ucFarsiDate
            uc.Value = "    /  /"                       ' as 003's designer sets it
            Assert.Equal("    /  /", uc.Value)
            uc.Value = "1402/05/07"                     ' as FrmMain sets FDate_Server
            Assert.Equal("1402/05/07", uc.Value)
            uc.Value = "1403/1/5"
            Assert.Equal("1403/01/05", uc.Value)
            uc.Value = "1402/12/30"                     ' 1402 is not a leap year: refused
            Assert.Equal("1403/01/05", uc.Value)
            uc.Value = "1403/12/30"
            Assert.Equal("1403/12/30", uc.Value)
            uc.Value = "1402/13/01"
            Assert.Equal("1403/12/30", uc.Value)
            uc.Value = ""                               ' FDate_Server empty: the box is cleared
            Assert.Equal("    /  /", uc.Value)
        End Using
    End Sub

    <Fact>
    Public Sub ProgressTicksUntilTheFormStopsIt()
        ' As FrmRestoreDB: StartProgress, then each ProgressTick polls the worker and StopProgress ends it.
        Using frm As New Form, uc As New MelriRia.ucProgress With {.TimerInterval = 20, .Visible = False}
            frm.Controls.Add(uc)
            frm.Show()
            Dim ticks As Integer = 0
            AddHandler uc.ProgressTick, Sub()
                                            ticks += 1
                                            If ticks = 3 Then uc.StopProgress()
                                        End Sub
            uc.StartProgress()
            Assert.True(uc.Visible)
            Dim until As Date = Date.Now.AddSeconds(5)
            While uc.Visible AndAlso Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            End While
            Assert.False(uc.Visible)
            until = Date.Now.AddMilliseconds(200)
            While Date.Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(5)
            End While
            Assert.Equal(3, ticks)
        End Using
    End Sub

    <Fact>
    Public Sub TemplatesAreAddedListedAndDeleted()
        Dim Cn_ As String = TestDatabase.Create("MelriRia")
        Assert.Equal(0, WelmeviaLibrary.Cls_WelmeviaUcSelectOtherReports.Get_UniqName_Return_OtherReportsList(Cn_, "FrmBI_7").Tables(0).Rows.Count)
        ' New, as FrmTblFastReports opens FrmTblFastReportsNewEdit: the user types a name and saves.
        Using frm As New MelriRia.FrmTblFastReportsNewEdit With {.ConnectionString = Cn_, .EditMode_ = False, .UniqName = "FrmBI_7"}
            frm.Show()
            frm.Controls.Find("txtRowName", True)(0).Text = "فروش ماهانه"
            frm.Controls.Find("txtDes", True)(0).Text = "گزارش فروش"
            DirectCast(frm.Controls.Find("btnSave", True)(0), Button).PerformClick()
        End Using
        ' The list FrmTblFastReports shows for that UniqName.
        Dim RowID_ As Long
        Using frm As New MelriRia.FrmTblFastReports With {.ConnectionString = Cn_, .UniqName = "FrmBI_7", .isShowMaximized = False}
            frm.Show()
            Dim grid As Janus.Windows.GridEX.GridEX = DirectCast(frm.Controls.Find("GridEX_FastReports", True)(0), Janus.Windows.GridEX.GridEX)
            Assert.Equal(1, grid.RowCount)
            Assert.Equal("فروش ماهانه", grid.GetRow(0).Cells("RowName").Text)
            RowID_ = CLng(grid.GetRow(0).Cells("RowID").Value)
        End Using
        ' Delete, as FrmTblFastReports does once the user has confirmed.
        Assert.True(WelmeviaLibrary.Cls_WelmeviaUcSelectOtherReports.DELETE(Cn_, RowID_))
        Assert.Equal(0, WelmeviaLibrary.Cls_WelmeviaUcSelectOtherReports.Get_UniqName_Return_OtherReportsList(Cn_, "FrmBI_7").Tables(0).Rows.Count)
    End Sub

End Class
