Imports Janus.Windows.GridEX

''' <summary>
''' A toolbar for a grid (Grid_EX): saves its rows to a file, prints it, opens the report templates of UniqName with
''' the toolbar's data, shows DataTableChart in a chart and closes the owner form. OwenerForm, ConnectionString and
''' UniqName are set before UserControl_Load runs.
''' </summary>
Public Class ucGridToolBar

#Region "Properties"
    ''' <summary>
    ''' Backing field of Grid_EX. While it is Nothing, the Save and Print grid buttons return at
    ''' once without a message, and printing reads its CurrentTable, RowCount and rows page by page.
    ''' </summary>
    Private Grid_EXValue As Janus.Windows.GridEX.GridEX
    ''' <summary>The grid the toolbar serves (saved to a file, printed).</summary>
    Public Property Grid_EX() As Janus.Windows.GridEX.GridEX
        Get
            Return Grid_EXValue
        End Get
        Set(ByVal value As Janus.Windows.GridEX.GridEX)
            Grid_EXValue = value
        End Set
    End Property
    ''' <summary>
    ''' Backing field of OwenerForm. btnExit_Click closes this form, and the button does nothing
    ''' while it is Nothing.
    ''' </summary>
    Private OwenerFormValue As Form
    ''' <summary>The form the toolbar stands on; Exit closes it.</summary>
    Public Property OwenerForm() As Form
        Get
            Return OwenerFormValue
        End Get
        Set(ByVal value As Form)
            OwenerFormValue = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to FrmTblFastReports each time Print reports is clicked. This toolbar never
    ''' opens a connection with it.
    ''' </summary>
    Private ConnectionStringValue As String
    ''' <summary>The database of the report templates (FrmTblFastReports).</summary>
    Public Property ConnectionString() As String
        Get
            Return ConnectionStringValue
        End Get
        Set(ByVal value As String)
            ConnectionStringValue = value
        End Set
    End Property
    ''' <summary>
    ''' Given to FrmTblFastReports as its UniqName when Print reports is clicked.
    ''' </summary>
    Private UniqNameValue As String
    ''' <summary>The name the report templates of this grid are kept under.</summary>
    Public Property UniqName() As String
        Get
            Return UniqNameValue
        End Get
        Set(ByVal value As String)
            UniqNameValue = value
        End Set
    End Property
    ''' <summary>
    ''' Only stored and returned here. No button of this toolbar reads it.
    ''' </summary>
    Private UniqNameReportValue As String
    ''' <summary>The name of the grid's report, kept for the owner form.</summary>
    Public Property UniqNameReport() As String
        Get
            Return UniqNameReportValue
        End Get
        Set(ByVal value As String)
            UniqNameReportValue = value
        End Set
    End Property
    ''' <summary>
    ''' Checked by btnChart_Click. A table that is Nothing or has no rows shows an information
    ''' message instead of the chart form.
    ''' </summary>
    Private DataTableChartValue As DataTable
    ''' <summary>The data the Chart button shows.</summary>
    Public Property DataTableChart() As DataTable
        Get
            Return DataTableChartValue
        End Get
        Set(ByVal value As DataTable)
            DataTableChartValue = value
        End Set
    End Property
    ''' <summary>
    ''' Given to FrmTblFastReports.ReportData_ only when it is not Nothing, so with no table the
    ''' form keeps whatever ReportData_ it already holds.
    ''' </summary>
    Private DataTableFastReportValue As DataTable
    ''' <summary>The main data of the report templates (ReportData).</summary>
    Public Property DataTableFastReport() As DataTable
        Get
            Return DataTableFastReportValue
        End Get
        Set(ByVal value As DataTable)
            DataTableFastReportValue = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike DataTableFastReport, this is handed to the report form even when it is Nothing.
    ''' </summary>
    Private DataTableFastReportParamsValue As DataTable
    ''' <summary>The parameters of the report templates.</summary>
    Public Property DataTableFastReportParams() As DataTable
        Get
            Return DataTableFastReportParamsValue
        End Get
        Set(ByVal value As DataTable)
            DataTableFastReportParamsValue = value
        End Set
    End Property
    ''' <summary>
    ''' Assigned to FrmTblFastReports.ReportDatas as the same array, Nothing included.
    ''' </summary>
    Private DataTableFastReportsValue As DataTable()
    ''' <summary>More data of the report templates (ReportData_1, ReportData_2, ...).</summary>
    Public Property DataTableFastReports() As DataTable()
        Get
            Return DataTableFastReportsValue
        End Get
        Set(ByVal value As DataTable())
            DataTableFastReportsValue = value
        End Set
    End Property
    ''' <summary>
    ''' Only English switches the captions; every other value, Persian included, gets the Persian
    ''' captions in UserControl_Load.
    ''' </summary>
    Private CurrentLanguageValue As Enums.Language = Enums.Language.Persian
    ''' <summary>The language of the buttons' captions (applied by UserControl_Load).</summary>
    Public Property CurrentLanguage() As Enums.Language
        Get
            Return CurrentLanguageValue
        End Get
        Set(ByVal value As Enums.Language)
            CurrentLanguageValue = value
        End Set
    End Property
#End Region

#Region "Buttons Visible / Image"
    ''' <summary>
    ''' Each Visible/Image pair below reads and writes the button itself and keeps no field. A value
    ''' set here therefore holds at once and is what the getter returns later.
    ''' </summary>
    Public Property btnNew_Visible() As Boolean
        Get
            Return Me.btnNew.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnNew.Visible = value
        End Set
    End Property
    Public Property btnNewImage() As Image
        Get
            Return Me.btnNew.Image
        End Get
        Set(ByVal value As Image)
            Me.btnNew.Image = value
        End Set
    End Property
    Public Property btnEdit_Visible() As Boolean
        Get
            Return Me.btnEdit.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnEdit.Visible = value
        End Set
    End Property
    Public Property btnEditImage() As Image
        Get
            Return Me.btnEdit.Image
        End Get
        Set(ByVal value As Image)
            Me.btnEdit.Image = value
        End Set
    End Property
    Public Property btnDelete_Visible() As Boolean
        Get
            Return Me.btnDelete.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnDelete.Visible = value
        End Set
    End Property
    Public Property btnDeleteImage() As Image
        Get
            Return Me.btnDelete.Image
        End Get
        Set(ByVal value As Image)
            Me.btnDelete.Image = value
        End Set
    End Property
    Public Property btnView_Visible() As Boolean
        Get
            Return Me.btnView.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnView.Visible = value
        End Set
    End Property
    Public Property btnViewImage() As Image
        Get
            Return Me.btnView.Image
        End Get
        Set(ByVal value As Image)
            Me.btnView.Image = value
        End Set
    End Property
    Public Property btnSearch_Visible() As Boolean
        Get
            Return Me.btnSearch.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnSearch.Visible = value
        End Set
    End Property
    Public Property btnSearchImage() As Image
        Get
            Return Me.btnSearch.Image
        End Get
        Set(ByVal value As Image)
            Me.btnSearch.Image = value
        End Set
    End Property
    Public Property btnGridSettings_Visible() As Boolean
        Get
            Return Me.btnGridSettings.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnGridSettings.Visible = value
        End Set
    End Property
    Public Property btnGridSettingsImage() As Image
        Get
            Return Me.btnGridSettings.Image
        End Get
        Set(ByVal value As Image)
            Me.btnGridSettings.Image = value
        End Set
    End Property
    Public Property btnSaveXls_Visible() As Boolean
        Get
            Return Me.btnSaveXls.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnSaveXls.Visible = value
        End Set
    End Property
    Public Property btnSaveXLSImage() As Image
        Get
            Return Me.btnSaveXls.Image
        End Get
        Set(ByVal value As Image)
            Me.btnSaveXls.Image = value
        End Set
    End Property
    Public Property btnPrintGrid_Visible() As Boolean
        Get
            Return Me.btnPrintGrid.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnPrintGrid.Visible = value
        End Set
    End Property
    Public Property btnPrintGridImage() As Image
        Get
            Return Me.btnPrintGrid.Image
        End Get
        Set(ByVal value As Image)
            Me.btnPrintGrid.Image = value
        End Set
    End Property
    Public Property btnFastReports_Visible() As Boolean
        Get
            Return Me.btnFastReports.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnFastReports.Visible = value
        End Set
    End Property
    Public Property btnFastReportsImage() As Image
        Get
            Return Me.btnFastReports.Image
        End Get
        Set(ByVal value As Image)
            Me.btnFastReports.Image = value
        End Set
    End Property
    Public Property btnChart_Visible() As Boolean
        Get
            Return Me.btnChart.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnChart.Visible = value
        End Set
    End Property
    Public Property btnChartImage() As Image
        Get
            Return Me.btnChart.Image
        End Get
        Set(ByVal value As Image)
            Me.btnChart.Image = value
        End Set
    End Property
    Public Property btnExit_Visible() As Boolean
        Get
            Return Me.btnExit.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btnExit.Visible = value
        End Set
    End Property
    Public Property btnExitImage() As Image
        Get
            Return Me.btnExit.Image
        End Get
        Set(ByVal value As Image)
            Me.btnExit.Image = value
        End Set
    End Property
#End Region

#Region "Buttons of FrmTblFastReports"
    ''' <summary>
    ''' The four tol values are kept here and copied into a new FrmTblFastReports on each Print
    ''' reports click. Setting them while that dialog is open does not change it.
    ''' </summary>
    Private tolNewVisibleValue As Boolean = True
    Public Property tolNewVisible() As Boolean
        Get
            Return tolNewVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolNewVisibleValue = value
        End Set
    End Property
    Private tolEditVisibleValue As Boolean = True
    Public Property tolEditVisible() As Boolean
        Get
            Return tolEditVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolEditVisibleValue = value
        End Set
    End Property
    Private tolDeleteVisibleValue As Boolean = True
    Public Property tolDeleteVisible() As Boolean
        Get
            Return tolDeleteVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolDeleteVisibleValue = value
        End Set
    End Property
    Private tolDesignReportVisibleValue As Boolean = True
    Public Property tolDesignReportVisible() As Boolean
        Get
            Return tolDesignReportVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolDesignReportVisibleValue = value
        End Set
    End Property
#End Region

#Region "Load"
    ''' <summary>Gives the buttons their captions in CurrentLanguage; runs on Load and again when the owner calls it
    ''' after setting the toolbar's properties.</summary>
    Public Sub UserControl_Load() Handles Me.Load
        ' Captions_ and Buttons_ are paired by index, so both arrays must list the buttons in the
        ' same order. Captions_ must have at least as many entries as Buttons_, or the loop
        ' throws.
        Dim Captions_ As String()
        If CurrentLanguageValue = Enums.Language.English Then
            Captions_ = {"New", "Edit", "Delete", "View", "Search", "Grid settings", "Save to file", "Print grid", "Print reports", "Chart", "Exit"}
        Else
            Captions_ = {"افزودن", "ویرایش", "حذف", "مشاهده", "جستجو", "تنظیمات جدول", "ذخیره در فایل", "چاپ جدول", "گزارشهای چاپی", "نمودار", "خروج"}
        End If
        Dim Buttons_ As DevComponents.DotNetBar.ButtonItem() = {btnNew, btnEdit, btnDelete, btnView, btnSearch, btnGridSettings, btnSaveXls, btnPrintGrid, btnFastReports, btnChart, btnExit}
        ' Text and Tooltip get the same caption. Calling this again after CurrentLanguage changes
        ' rewrites all eleven buttons.
        For i As Integer = 0 To Buttons_.Length - 1
            Buttons_(i).Text = Captions_(i)
            Buttons_(i).Tooltip = Captions_(i)
        Next
    End Sub
#End Region

#Region "Buttons"
    Private Sub btnSaveXls_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveXls.Click
        ' With no grid there is nothing to export, so the button quietly does nothing.
        If IsNothing(Grid_EXValue) Then Exit Sub
        Try
            Using Dlg_ As New SaveFileDialog
                Dlg_.Filter = "CSV (*.csv)|*.csv"
                Dlg_.DefaultExt = "csv"
                ' Exit Try leaves the Using block first, so the dialog is disposed whether or not
                ' a file was chosen.
                If Dlg_.ShowDialog() <> DialogResult.OK Then Exit Try
                ' The file is written only after the user confirms a name. The exporter's failures
                ' land in the Catch and are shown as an error message.
                ERP_Common.Common.Common.ExportGridToCSV(Grid_EXValue, Dlg_.FileName)
            End Using
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Printing goes through PrintDocumentGrid. The preview raises its BeginPrint and PrintPage
    ''' events, which reset PrintRow_ and draw each page.
    ''' </summary>
    Private Sub btnPrintGrid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrintGrid.Click
        If IsNothing(Grid_EXValue) Then Exit Sub
        Try
            Using Preview_ As New PrintPreviewDialog
                ' The preview renders the document itself, so each preview starts a new print job
                ' from row 0.
                Preview_.Document = Me.PrintDocumentGrid
                Preview_.ShowDialog()
            End Using
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' Every click builds a new report form from the toolbar's current properties, shows it modally
    ''' and disposes it after it closes.
    ''' </summary>
    Private Sub btnFastReports_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFastReports.Click
        Try
            Dim FrmX As New FrmTblFastReports
            FrmX.ConnectionString = ConnectionStringValue
            FrmX.UniqName = UniqNameValue
            ' Only the main table is guarded. A Nothing DataTableFastReport leaves the form's own
            ' ReportData_ in place.
            If Not IsNothing(DataTableFastReportValue) Then FrmX.ReportData_ = DataTableFastReportValue
            FrmX.ReportParameters_ = DataTableFastReportParamsValue
            FrmX.ReportDatas = DataTableFastReportsValue
            FrmX.tolNewVisible = tolNewVisibleValue
            FrmX.tolEditVisible = tolEditVisibleValue
            FrmX.tolDeleteVisible = tolDeleteVisibleValue
            FrmX.tolDesignReportVisible = tolDesignReportVisibleValue
            FrmX.ShowDialog()
            FrmX.Dispose()
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub btnChart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChart.Click
        ' The empty case is checked before any form is created, so no chart window opens for
        ' missing data.
        If IsNothing(DataTableChartValue) OrElse DataTableChartValue.Rows.Count = 0 Then
            WelmeviaLibrary.Msg.Info("اطلاعاتی برای نمایش نمودار وجود ندارد", "توجه")
            Exit Sub
        End If
        Try
            ' FrmChart receives the same DataTable object that DataTableChart holds.
            Dim FrmX As New FrmChart
            FrmX.DataTable_ = DataTableChartValue
            FrmX.ShowDialog()
            FrmX.Dispose()
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    ''' <summary>
    ''' The toolbar only closes its owner form. Whatever the form does on closing is up to the form.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        If Not IsNothing(OwenerFormValue) Then OwenerFormValue.Close()
    End Sub
#End Region

#Region "Print Grid"
    ''' <summary>
    ''' Position of the next grid row to print. It carries over between PrintPage calls of one job
    ''' so that each page continues where the last one stopped.
    ''' </summary>
    Private PrintRow_ As Integer = 0

    ''' <summary>
    ''' Reset at the start of every print job. Without it, a second preview would begin after the
    ''' rows already printed and show only headers.
    ''' </summary>
    Private Sub PrintDocumentGrid_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles PrintDocumentGrid.BeginPrint
        PrintRow_ = 0
    End Sub

    ''' <summary>One page of the grid: the captions of its visible columns, then as many rows as fit, columns as wide
    ''' as in the grid (scaled to the page) and laid out from the right when the grid reads right to left.</summary>
    Private Sub PrintDocumentGrid_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocumentGrid.PrintPage
        ' Only visible columns of the grid's current table are printed, in their order in the
        ' Columns collection.
        Dim Cols_ As New List(Of GridEXColumn)
        For Each Col_ As GridEXColumn In Grid_EXValue.CurrentTable.Columns
            If Col_.Visible Then Cols_.Add(Col_)
        Next
        ' With no visible column the page ends here, and HasMorePages keeps its default False, so
        ' the job stops after one empty page.
        If Cols_.Count = 0 Then Exit Sub
        Dim Bounds_ As Rectangle = e.MarginBounds
        ' Every column counts at least 60 units, and the widths are then scaled to fill the margin
        ' width. For grid widths 40, 100 and 200 the total is 60+100+200=360, so on a 720-wide
        ' margin they print 120, 200 and 400 wide.
        Dim Total_ As Single = Cols_.Sum(Function(c) CSng(Math.Max(c.Width, 60)))
        Dim Widths_ As Single() = Cols_.Select(Function(c) Math.Max(c.Width, 60) * Bounds_.Width / Total_).ToArray
        Dim RTL_ As Boolean = (Grid_EXValue.RightToLeft = RightToLeft.Yes)
        Dim Font_ As Font = Grid_EXValue.Font
        ' Row height is the font's line height on the printer's Graphics plus 6 units of padding,
        ' used alike for the header and the data rows.
        Dim RowHeight_ As Single = Font_.GetHeight(e.Graphics) + 6
        Dim Format_ As New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap, .LineAlignment = StringAlignment.Center}
        ' Text is drawn right to left only when the grid itself is RightToLeft.Yes.
        If RTL_ Then Format_.FormatFlags = Format_.FormatFlags Or StringFormatFlags.DirectionRightToLeft
        Using HeaderFont_ As New Font(Font_, FontStyle.Bold)
            ' Y_ starts at the top margin on every page, so the header row is repeated on each
            ' page.
            Dim Y_ As Single = Bounds_.Top
            ' The first pass of the loop draws the column captions. Every later pass draws the
            ' grid row whose texts were loaded at its end.
            Dim Cells_ As String() = Cols_.Select(Function(c) c.Caption).ToArray
            Do
                ' Right to left, X_ starts at the right margin and the width is taken off before
                ' drawing, so the first column becomes the rightmost.
                Dim X_ As Single = If(RTL_, Bounds_.Right, Bounds_.Left)
                For i As Integer = 0 To Cols_.Count - 1
                    If RTL_ Then X_ -= Widths_(i)
                    Dim Cell_ As New RectangleF(X_, Y_, Widths_(i), RowHeight_)
                    ' Only the row at the top margin, which is always the header, gets the gray
                    ' fill and the bold font.
                    If Y_ = Bounds_.Top Then e.Graphics.FillRectangle(Brushes.Gainsboro, Cell_)
                    e.Graphics.DrawRectangle(Pens.Gray, Cell_.X, Cell_.Y, Cell_.Width, Cell_.Height)
                    ' The cell is narrowed by 2 units on each side so the text keeps clear of the
                    ' borders. Long text is cut with an ellipsis, since NoWrap is set.
                    e.Graphics.DrawString(Cells_(i), If(Y_ = Bounds_.Top, HeaderFont_, Font_), Brushes.Black, RectangleF.Inflate(Cell_, -2, 0), Format_)
                    If Not RTL_ Then X_ += Widths_(i)
                Next
                Y_ += RowHeight_
                ' The loop stops when every row has been printed or the next row would cross the
                ' bottom margin. With a top margin of 0, a bottom of 1000 and 20-unit rows, the
                ' header sits at 0 and 49 data rows print at 20 to 980.
                If (PrintRow_ >= Grid_EXValue.RowCount) OrElse (Y_ + RowHeight_ > Bounds_.Bottom) Then Exit Do
                ' Rows are fetched by position in the grid, and each cell's display text is read
                ' by the column's key.
                Dim Row_ As GridEXRow = Grid_EXValue.GetRow(PrintRow_)
                Cells_ = Cols_.Select(Function(c) Row_.Cells(c.Key).Text).ToArray
                ' The counter moves on as soon as the row's texts are taken, so the row just
                ' loaded is drawn by the next pass and never printed twice.
                PrintRow_ += 1
            Loop
        End Using
        ' Another page is requested only while rows are left. It then starts from PrintRow_ with a
        ' fresh header.
        e.HasMorePages = (PrintRow_ < Grid_EXValue.RowCount)
    End Sub
#End Region

End Class
