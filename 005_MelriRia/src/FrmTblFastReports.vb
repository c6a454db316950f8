Imports DevComponents.DotNetBar
Imports WelmeviaLibrary
Imports System.Data.SqlClient
Imports System.Web
Imports System.IO
Imports System.Net
Imports FastReport
Imports System.Text
Imports Janus.Windows.GridEX

''' <summary>
''' Form that lists the FastReport templates kept in _WelmeviaUcSelectOtherReports for one UniqName
''' and lets the user view, design, add, edit, delete, upload them to the report server and download
''' them from it. The caller sets ConnectionString, UniqName and the public report-data fields
''' before showing the form, because Load fills the grid from them at once.
''' </summary>
Public Class FrmTblFastReports
    ''' <summary>
    ''' Connection string for every SQL call in this form; it is also handed to each child form. It
    ''' must be set before Load, or the first grid fill fails and shows an error.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return ConnectionStringValue
        End Get
        Set(ByVal value As String)
            ConnectionStringValue = value
        End Set
    End Property
    Private ConnectionStringValue As String
    ''' <summary>
    ''' Key that picks which report list the grid shows. It also goes to the add and edit dialogs
    ''' and filters the server list in the download panel.
    ''' </summary>
    Public Property UniqName() As String
        Get
            Return UniqNameValue
        End Get
        Set(ByVal value As String)
            UniqNameValue = value
        End Set
    End Property
    Private UniqNameValue As String

#Region "Enable/Disable Buttons"
    ''' <summary>
    ''' Each visibility property below keeps a backing value that starts as True. Its setter shows
    ''' or hides the matching toolbar button right away and repaints the toolbar.
    ''' </summary>
    Private tolNewVisibleValue As Boolean = True
    Public Property tolNewVisible() As Boolean
        Get
            Return tolNewVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolNewVisibleValue = value
            Me.tolNew.Visible = tolNewVisibleValue
            Me.tolNew.Refresh()
            Me.ToolBar.Refresh()
        End Set
    End Property
    Private tolEditVisibleValue As Boolean = True
    ''' <summary>
    ''' Besides hiding the Edit button, a False value here also turns off double-click editing on
    ''' the grid.
    ''' </summary>
    Public Property tolEditVisible() As Boolean
        Get
            Return tolEditVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolEditVisibleValue = value
            Me.tolEdit.Visible = tolEditVisibleValue
            Me.tolEdit.Refresh()
            Me.ToolBar.Refresh()
        End Set
    End Property
    Private tolDeleteVisibleValue As Boolean = True
    Public Property tolDeleteVisible() As Boolean
        Get
            Return tolDeleteVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolDeleteVisibleValue = value
            Me.tolDelete.Visible = tolDeleteVisibleValue
            Me.tolDelete.Refresh()
            Me.ToolBar.Refresh()
        End Set
    End Property
    Private tolDesignReportVisibleValue As Boolean = True
    Public Property tolDesignReportVisible() As Boolean
        Get
            Return tolDesignReportVisibleValue
        End Get
        Set(ByVal value As Boolean)
            tolDesignReportVisibleValue = value
            Me.tolDesignReport.Visible = tolDesignReportVisibleValue
            Me.tolDesignReport.Refresh()
            Me.ToolBar.Refresh()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Escape goes through the same handler as the Exit button, so both ways of closing behave
    ''' alike.
    ''' </summary>
    Private Sub FrmSelect_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Call Me.tolExit_Click(sender, e)
        End Select
    End Sub
    Private Sub FrmSelect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call FormLoadEvents()
    End Sub
    Private Sub tolExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolExit.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' Loads the template bytes of the current row and registers the caller's data objects under
    ''' fixed names. It then loads the template into a FastReport Report and shows it. Any failure,
    ''' including a missing row, ends in the Catch with the exception text.
    ''' </summary>
    Private Sub tolPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolViewReport.Click
        If (Me.GridEX_FastReports.RowCount = 0) Then Exit Sub
        If (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then Exit Sub
        Try
            ' The RowID cell text is converted to Double implicitly, so non-numeric text throws
            ' and is reported by the Catch.
            Dim dblRowID As Double = Me.GridEX_FastReports.CurrentRow.Cells("RowID").Text
            Dim CN As SqlConnection
            CN = New SqlConnection(ConnectionStringValue)
            CN.Open()
            Dim CMD_GetReportFile As SqlCommand
            CMD_GetReportFile = New SqlCommand("select ReportFile from _WelmeviaUcSelectOtherReports (nolock) where RowId = @RowID ", CN)
            CMD_GetReportFile.Parameters.AddWithValue("@RowID", dblRowID)
            Dim sqlDataReader As SqlDataReader = CMD_GetReportFile.ExecuteReader
            ' The return value of Read is not checked. If no row matches, reading the field throws
            ' and the error is shown.
            sqlDataReader.Read()
            ' When ReportFile is NULL, nothing is shown and no message appears.
            If (Not IsDBNull(sqlDataReader("ReportFile"))) Then
                Dim fsInput As MemoryStream = New MemoryStream(CType(sqlDataReader("ReportFile"), Byte()))
                Dim report As Report = New Report()
                With report
                    ' The main data source is named by ReportData_Caption_ when that is non-blank,
                    ' otherwise "ReportData". The designer gets the same values, so names chosen
                    ' there match the ones used here.
                    Dim str As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.ReportData_Caption_, "").Trim
                    If (str.Trim.Length > 0) Then
                        .RegisterData(Me.ReportData_, str)
                    Else
                        .RegisterData(Me.ReportData_, "ReportData")
                    End If
                    If (Not IsNothing(Me.ReportDatas)) Then
                        ' Each extra source takes the caption at the same index if
                        ' ReportDatas_Caption is long enough and non-blank, otherwise
                        ' "ReportData_" plus i+1. Example: three sources with captions {"A"}
                        ' register as A, ReportData_2 and ReportData_3.
                        For i As Integer = LBound(Me.ReportDatas) To UBound(Me.ReportDatas)
                            Dim _ReportData_Caption As String = ""
                            If (Not IsNothing(Me.ReportDatas_Caption)) Then
                                If (Me.ReportDatas_Caption.Count > i) Then
                                    _ReportData_Caption = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.ReportDatas_Caption(i), "").Trim
                                End If
                            End If
                            If (_ReportData_Caption.Trim.Length > 0) Then
                                .RegisterData(Me.ReportDatas(i), _ReportData_Caption)
                            Else
                                .RegisterData(Me.ReportDatas(i), "ReportData_" & (i + 1).ToString)
                            End If
                        Next
                    End If
                    If (Not IsNothing(Me.ReportParameters_)) Then
                        ' Parameters are registered only when supplied, always under the same
                        ' fixed name.
                        .RegisterData(Me.ReportParameters_, "پارامترهای_گزارش")
                    End If
                End With
                report.Load(fsInput)
                report.Show(False)
            End If
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the add dialog in non-edit mode with this form's key. The grid is refilled after the
    ''' modal dialog closes, so the new record appears.
    ''' </summary>
    Private Sub tolNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolNew.Click
        Dim FrmX As New FrmTblFastReportsNewEdit
        FrmX.ConnectionString = Me.ConnectionStringValue
        FrmX.EditMode_ = False
        FrmX.UniqName = Me.UniqName
        FrmX.ShowDialog()
        Call Fill_Grid_FastReports()
    End Sub
    Private Sub tolDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolDelete.Click
        Call Delete_Selected_Record()
    End Sub
    ''' <summary>
    ''' The designer receives the same data objects and captions that the viewer registers.
    ''' Templates built there can then bind to the same source names at view time.
    ''' </summary>
    Private Sub tolDesignReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolDesignReport.Click
        If (Me.GridEX_FastReports.RowCount = 0) Then Exit Sub
        If (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then Exit Sub
        Dim FrmX As New FrmFastReportDesiner
        FrmX.ConnectionString = Me.ConnectionStringValue
        FrmX.RowID_ = Me.GridEX_FastReports.CurrentRow.Cells("RowID").Text
        FrmX.ReportData_ = Me.ReportData_
        FrmX.ReportData_Caption_ = Me.ReportData_Caption_
        FrmX.ReportDatas = Me.ReportDatas
        FrmX.ReportDatas_Caption = Me.ReportDatas_Caption
        ' ReportParameters_ is passed on only when set, so the designer keeps its own default
        ' otherwise.
        If (Not IsNothing(Me.ReportParameters_)) Then
            FrmX.ReportParameters_ = Me.ReportParameters_
        End If
        FrmX.ShowDialog()
        FrmX = Nothing
    End Sub
    ''' <summary>
    ''' System-created reports (IsSys true) cannot be edited. Any error in the lookup is swallowed,
    ''' and the edit dialog then opens anyway.
    ''' </summary>
    Private Sub tolEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolEdit.Click
        If (Me.GridEX_FastReports.RowCount = 0) Then Exit Sub
        If (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then Exit Sub
        ' Read before the Try, so a non-numeric RowID cell throws out of the handler instead of
        ' being caught.
        Dim RowID As Double = Me.GridEX_FastReports.CurrentRow.Cells("RowID").Text
        Try
            Dim IsSys As Boolean = False
            Dim DT As DataTable = Cls_WelmeviaUcSelectOtherReports.Search_RowID(Me.ConnectionStringValue, RowID).Tables(0)
            If (DT.Rows.Count > 0) Then
                IsSys = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(DT.Rows(0).Item("IsSys"), False)
            End If
            If (IsSys = True) Then
                WelmeviaLibrary.Msg.Err("گزارش انتخاب شده توسط سیستم ایجاد شده است امکان ادامه عملیات وجود ندارد", "خطا")
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Dim FrmX As New FrmTblFastReportsNewEdit
        FrmX.ConnectionString = Me.ConnectionStringValue
        FrmX.EditMode_ = True
        FrmX.UniqName = Me.UniqName
        FrmX.dblRecordRowID = RowID
        FrmX.ShowDialog()
        Call Fill_Grid_FastReports()
    End Sub
    ''' <summary>
    ''' Asks for a password and posts the row's metadata to post.php. The server answers with its
    ''' own RowID as text. The local ReportFile is then written to a temp file named after that
    ''' server ID and sent to upload_01.php, so the server file matches the server row.
    ''' </summary>
    Private Sub tolUploadReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolUploadReport.Click
        Try
            If (Me.GridEX_FastReports.RowCount = 0) Then Exit Sub
            If (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then Exit Sub
            Dim dblRowID As Double = Me.GridEX_FastReports.CurrentRow.Cells("RowID").Text
            Dim Pass As String = ""
            Dim FPasswrd As New FrmInputBoxPassword
            FPasswrd.ShowDialog()
            ' Closing the password box without confirming cancels the whole upload.
            If (FPasswrd.IsSelected = True) Then
                Pass = FPasswrd.Password
            Else
                Exit Sub
            End If
            FPasswrd = Nothing
            Dim action As String = "post__WelmeviaUcSelectOtherReports_001"
            Dim UniqName As String = ""
            Dim RowName As String = ""
            Dim Des As String = ""
            ' IsSys and CreatorName keep these starting values in the request. Only UniqName,
            ' RowName, Des and SysID come from the database row.
            Dim IsSys As Integer = 0
            Dim SysID As String = ""
            Dim CreatorName As String = ""
            Dim DT As DataTable = Cls_WelmeviaUcSelectOtherReports.Search_RowID(Me.ConnectionStringValue, dblRowID).Tables(0)
            If (DT.Rows.Count > 0) Then
                UniqName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("UniqName"), "")
                RowName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("RowName"), "")
                Des = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("Des"), "")
                SysID = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("SysID"), "")
            End If
            Dim myWebClient As WebClient = New WebClient
            myWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            ' The body is URL-encoded form data with each value escaped. fileToUpload is sent
            ' empty because the file travels in the separate upload call below.
            Dim reply_data As String = String.Format("key={0}&action={1}&UniqName={2}&RowName={3}&Des={4}&IsSys={5}&SysID={6}&CreatorName={7}&fileToUpload={8}", HttpUtility.UrlEncode(Pass), HttpUtility.UrlEncode(action), HttpUtility.UrlEncode(UniqName), HttpUtility.UrlEncode(RowName), HttpUtility.UrlEncode(Des), HttpUtility.UrlEncode(IsSys), HttpUtility.UrlEncode(SysID), HttpUtility.UrlEncode(CreatorName), HttpUtility.UrlEncode(""))
            Dim reply_bytes As Byte() = myWebClient.UploadData(My.Settings.ReportsServerUrl & "/post.php", "POST", Encoding.ASCII.GetBytes(reply_data))
            ' A reply that is not a number becomes -1 through the default value, and this is
            ' treated the same as an explicit -1 denial.
            Dim RowID As Long = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Encoding.ASCII.GetString(reply_bytes).Trim, -1))
            If (RowID = -1) Then
                WelmeviaLibrary.Msg.Err("شما دسترسی ارسال گزارش به سرور را ندارید", "خطا")
                Exit Sub
            End If
            Dim CN As SqlConnection
            CN = New SqlConnection(ConnectionStringValue)
            CN.Open()
            Dim CMD_GetReportFile As SqlCommand
            CMD_GetReportFile = New SqlCommand("select ReportFile from _WelmeviaUcSelectOtherReports (nolock) where RowId = @RowID ", CN)
            CMD_GetReportFile.Parameters.AddWithValue("@RowID", dblRowID)
            Dim sqlDataReader As SqlDataReader = CMD_GetReportFile.ExecuteReader
            sqlDataReader.Read()
            ' If ReportFile is NULL, the stream stays empty and a zero-byte .frx is written and
            ' uploaded.
            Dim fsInput As MemoryStream = New MemoryStream
            If (Not IsDBNull(sqlDataReader("ReportFile"))) Then
                fsInput = New MemoryStream(CType(sqlDataReader("ReportFile"), Byte()))
            End If
            CN.Close()
            Dim SpecificDirectory As String = My.Computer.FileSystem.SpecialDirectories.Temp
            ' Example: a server reply of "57" gives the temp file 57.frx.
            Dim NewFileName As String = CType(RowID, String) & ".frx"
            System.IO.File.WriteAllBytes(SpecificDirectory & "/" & NewFileName, fsInput.ToArray)
            Dim FullPath As String = SpecificDirectory & "/" & NewFileName
            My.Computer.Network.UploadFile(FullPath, My.Settings.ReportsServerUrl & "/upload_01.php")
            WelmeviaLibrary.Msg.Info("گزارش با موفقیت به سرور ارسال شد", "توجه")
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the server's report list for this UniqName as JSON into GridEX1. It then lays
    ''' Panel_FendebexServer exactly over the main grid. The toolbar stays disabled until Cancel or
    ''' Save hides the panel again.
    ''' </summary>
    Private Sub tolDownloadReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolDownloadReport.Click
        Try
            Me.ToolBar.Enabled = False
            ' On an exception the toolbar stays disabled and the panel stays hidden.
            Dim DT As DataTable = WelmeviaLibrary.Common.Common.Json_AS_DataTable(My.Settings.ReportsServerUrl & "/index.php?key=YOUR_API_KEY&action=json__WelmeviaUcSelectOtherReports_001_1399&UniqName=" + Me.UniqNameValue)
            Me.GridEX1.DataSource = DT
            With Me.Panel_FendebexServer
                .Location = Me.GridEX_FastReports.Location
                .Size = Me.GridEX_FastReports.Size
                .Visible = True
            End With
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Hides the server panel and re-enables the toolbar. The text boxes are then refreshed,
    ''' because ShowSelectedRecordInfo reads whichever grid is now visible.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Panel_FendebexServer.Visible = False
        Me.ToolBar.Enabled = True
        Call ShowSelectedRecordInfo()
    End Sub
    ''' <summary>
    ''' For each selected server row: insert a new local record with its RowName and Des, download
    ''' the server's .frx, and store its bytes in the new record's ReportFile. Exit Try and
    ''' exceptions both fall through to the cleanup lines after End Try, which always restore the
    ''' panel, toolbar and progress bar.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            If (Me.GridEX1.RowCount = 0) Then Exit Try
            Dim SelectRowCount As Integer = Me.GridEX1.SelectedItems.Count
            If (SelectRowCount = 0) Then Exit Try
            With Me.ProgressBarX_Download
                .Visible = True
                .Maximum = SelectRowCount
                .Minimum = 0
                .Value = 0
            End With
            Dim GridEXRow As GridEXSelectedItem
            For Each GridEXRow In Me.GridEX1.SelectedItems
                ' The server RowID names the remote file, while NewRowID below is the local row
                ' that receives it.
                Dim dblRowID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(GridEXRow.GetRow().Cells("RowID").Value, -1)
                Dim RowName As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(GridEXRow.GetRow().Cells("RowName").Value, "")
                Dim Des As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(GridEXRow.GetRow().Cells("Des").Value, "")
                ' The record is inserted before the file is fetched. A failed download therefore
                ' leaves that new row without a ReportFile and stops the loop, while rows already
                ' processed stay.
                Dim NewRowID As Long = Cls_WelmeviaUcSelectOtherReports.INSERT_And_Return_ID(Me.ConnectionStringValue, Me.UniqNameValue, RowName, Des)
                Dim SpecificDirectory As String = My.Computer.FileSystem.SpecialDirectories.Temp
                Dim NewFileName As String = CType(dblRowID, String) & ".frx"
                Dim FullPath As String = SpecificDirectory & "\" & "rahkarfastreport" & NewFileName
                ' The DownloadFile overload without an overwrite flag throws if the target exists,
                ' so a leftover temp file is removed first.
                If (System.IO.File.Exists(FullPath) = True) Then
                    System.IO.File.Delete(FullPath)
                End If
                My.Computer.Network.DownloadFile(My.Settings.ReportsServerUrl & "/Files/FastReport_OtherReports/" + dblRowID.ToString + ".frx", FullPath)
                Dim binaryArray As Byte()
                Dim fs As New System.IO.FileStream(FullPath, System.IO.FileMode.Open)
                ' The array is sized to the file length, so an empty download gives a zero-length
                ' array.
                ReDim binaryArray(CInt(fs.Length) - 1)
                fs.Read(binaryArray, 0, fs.Length)
                fs.Close()
                Dim CN As SqlConnection
                CN = New SqlConnection(Me.ConnectionStringValue)
                CN.Open()
                Dim CMD_UPDATE As SqlCommand
                CMD_UPDATE = New SqlCommand("update _WelmeviaUcSelectOtherReports set [ReportFile] = @ReportFile where RowId = @RowID ", CN)
                CMD_UPDATE.Parameters.AddWithValue("@ReportFile", binaryArray)
                CMD_UPDATE.Parameters.AddWithValue("@RowID", NewRowID)
                CMD_UPDATE.ExecuteNonQuery()
                CN.Close()
                Me.ProgressBarX_Download.Value += 1
                ' DoEvents lets the progress bar repaint between files while the loop runs on the
                ' UI thread.
                System.Windows.Forms.Application.DoEvents()
            Next
            Call Fill_Grid_FastReports()
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
        Me.Panel_FendebexServer.Visible = False
        Me.ToolBar.Enabled = True
        ProgressBarX_Download.Visible = False
        Call ShowSelectedRecordInfo()
    End Sub
    ''' <summary>
    ''' End and Home jump to the last and first rows, and only when the grid has rows.
    ''' </summary>
    Private Sub GridEX1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles GridEX_FastReports.KeyDown
        If (Me.GridEX_FastReports.RowCount > 0) Then
            If (e.KeyCode = Keys.End) Then Me.GridEX_FastReports.MoveLast()
            If (e.KeyCode = Keys.Home) Then Me.GridEX_FastReports.MoveFirst()
        End If
    End Sub
    ''' <summary>
    ''' Double-click edits only while the Edit button is visible, so hiding the button also hides
    ''' this path.
    ''' </summary>
    Private Sub GridEX1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridEX_FastReports.DoubleClick
        If (tolEditVisibleValue = True) Then
            Call tolEdit_Click(sender, e)
        End If
    End Sub
    Private Sub GridEX1_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridEX1.CurrentCellChanged
        ShowSelectedRecordInfo()
    End Sub
    Private Sub GridEX_FastReports_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridEX_FastReports.CurrentCellChanged
        ShowSelectedRecordInfo()
    End Sub

    ''' <summary>
    ''' Holds the table last bound to the main grid. It is replaced on each refill.
    ''' </summary>
    Dim dt_ As New DataTable
    ''' <summary>
    ''' Remembers the current row index, reloads the list for UniqName and restores the index if it
    ''' still exists. Example: with row 5 of 6 current, a delete leaving 5 rows makes index 5 out of
    ''' range, so the grid keeps its default row.
    ''' </summary>
    Private Sub Fill_Grid_FastReports()
        Try
            Dim ListMovedIndex As Integer = 0
            If (Me.GridEX_FastReports.RowCount > 0) Then
                If Not (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then
                    ListMovedIndex = Me.GridEX_FastReports.CurrentRow.RowIndex
                End If
            End If
            dt_ = Cls_WelmeviaUcSelectOtherReports.Get_UniqName_Return_OtherReportsList(Me.ConnectionStringValue, Me.UniqNameValue).Tables(0)
            GridEX_FastReports.DataSource = dt_
            If (Me.GridEX_FastReports.RowCount > 0) Then
                If (ListMovedIndex <= (GridEX_FastReports.RowCount - 1)) Then
                    Me.GridEX_FastReports.MoveToRowIndex(ListMovedIndex)
                End If
            End If
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Applies the window state from isShowMaximized before loading data. DoEvents lets the resize
    ''' paint before the database query runs.
    ''' </summary>
    Private Sub FormLoadEvents()
        If (Me.isShowMaximized = True) Then
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Normal
        End If
        System.Windows.Forms.Application.DoEvents()
        Me.Fill_Grid_FastReports()
    End Sub
    ''' <summary>
    ''' Works in two passes over the selection. First it checks every row for IsSys, and any system
    ''' row aborts the delete with nothing removed and moves the grid to that row. After
    ''' confirmation it deletes row by row and stops at the first failed DELETE. The grid is
    ''' refilled only when every row is deleted.
    ''' </summary>
    Private Sub Delete_Selected_Record()
        Dim SelectRowCount As Integer = Me.GridEX_FastReports.SelectedItems.Count
        ' With no selection this jumps to EndSub, which only hides the progress bar.
        If (SelectRowCount = 0) Then GoTo EndSub
        Dim GridEXRow As GridEXSelectedItem
        For Each GridEXRow In Me.GridEX_FastReports.SelectedItems
            Dim dblRowID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(GridEXRow.GetRow().Cells("RowID").Value, -1)
            Try
                Dim IsSys As Boolean = False
                Dim DT As DataTable = Cls_WelmeviaUcSelectOtherReports.Search_RowID(Me.ConnectionStringValue, dblRowID).Tables(0)
                If (DT.Rows.Count > 0) Then
                    ' A lookup error is swallowed, so that row counts as not system-made.
                    IsSys = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(DT.Rows(0).Item("IsSys"), False)
                End If
                If (IsSys = True) Then
                    WelmeviaLibrary.Msg.Err("قالب انتخاب شده توسط سیستم ایجاد شده است امکان ادامه عملیات وجود ندارد", "خطا")
                    Me.GridEX_FastReports.MoveTo(GridEXRow.GetRow())
                    GoTo EndSub
                End If
            Catch ex As Exception
            End Try
        Next
        ' Answering No leaves before the progress bar is shown, so skipping EndSub leaves nothing
        ' visible.
        If (MsgBox("آیا از حذف قالب های انتخاب شده مطمئن هستید", MsgBoxStyle.YesNo + MsgBoxStyle.MsgBoxRight + MsgBoxStyle.Question, "حذف قالب چاپی") = MsgBoxResult.No) Then Exit Sub
        With ProgressBarItem1
            .Visible = True
            .Maximum = SelectRowCount
            .Minimum = 0
            .Value = 0
        End With
        For Each GridEXRow In Me.GridEX_FastReports.SelectedItems
            Dim dblRowID As Long = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(GridEXRow.GetRow().Cells("RowID").Value, -1)
            If (Cls_WelmeviaUcSelectOtherReports.DELETE(Me.ConnectionStringValue, dblRowID) = False) Then
                Me.GridEX_FastReports.MoveTo(GridEXRow.GetRow())
                ' After a failed delete the grid is not refilled, and rows already deleted stay
                ' listed until the next refill.
                GoTo EndSub
            Else
                ProgressBarItem1.Value += 1
                Me.ToolBar.Refresh()
                System.Windows.Forms.Application.DoEvents()
            End If
        Next
        Call Fill_Grid_FastReports()
EndSub:
        ProgressBarItem1.Visible = False
    End Sub
    ''' <summary>
    ''' Clears txtRowName and txtDes, then fills them from the current row of the server grid while
    ''' its panel is visible, otherwise from the main grid. With no valid current row, the boxes
    ''' stay empty.
    ''' </summary>
    Private Sub ShowSelectedRecordInfo()
        Try
            Me.txtRowName.Text = ""
            Me.txtDes.Text = ""
            If (Me.Panel_FendebexServer.Visible = True) Then
                If (Me.GridEX1.RowCount = 0) Then Exit Try
                If (IsNothing(Me.GridEX1.CurrentRow)) Then Exit Try
                If (Me.GridEX1.CurrentRow.RowIndex < 0) Then Exit Try
                Me.txtRowName.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.GridEX1.CurrentRow.Cells("RowName").Value, "")
                Me.txtDes.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.GridEX1.CurrentRow.Cells("Des").Value, "")
            Else
                If (Me.GridEX_FastReports.RowCount = 0) Then Exit Try
                If (IsNothing(Me.GridEX_FastReports.CurrentRow)) Then Exit Try
                If (Me.GridEX_FastReports.CurrentRow.RowIndex < 0) Then Exit Try
                Me.txtRowName.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.GridEX_FastReports.CurrentRow.Cells("RowName").Value, "")
                Me.txtDes.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.GridEX_FastReports.CurrentRow.Cells("Des").Value, "")
            End If
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub
    ''' <summary>
    ''' Swaps the toolbar images to match the active skin. DefaultSkin keeps the designer images,
    ''' and any resource error is ignored so the form still opens.
    ''' </summary>
    Public Sub LoadSkin()
        Try
            Select Case Skin.DefaultSkin.ActiveSkinName
                Case Skin.DefaultSkin.SkinName.ChortkehSkin
                    Me.tolNew.Image = My.Resources.ChortkehSkin_btnNewImage
                    Me.tolEdit.Image = My.Resources.ChortkehSkin_btnEditImage
                    Me.tolDelete.Image = My.Resources.ChortkehSkin_btnDeleteImage
                    Me.tolViewReport.Image = My.Resources.ChortkehSkin_btnViewImage
                    Me.tolDesignReport.Image = My.Resources.ChortkehSkin_btnGridSettingImage
                    Me.tolExit.Image = My.Resources.ChortkehSkin_btnExitImage
                Case Skin.DefaultSkin.SkinName.GraySkin
                    Me.tolNew.Image = My.Resources.GrayAdd
                    Me.tolEdit.Image = My.Resources.GrayEdit2
                    Me.tolDelete.Image = My.Resources.GrayDelete2
                    Me.tolViewReport.Image = My.Resources.GrayView
                    Me.tolDesignReport.Image = My.Resources.GrayConfig
                    Me.tolExit.Image = My.Resources.GrayExit3
                Case Skin.DefaultSkin.SkinName.DefaultSkin
            End Select
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Main data object registered with every report. It defaults to an empty Object, so
    ''' registration never receives Nothing.
    ''' </summary>
    Public ReportData_ As Object = New Object
    Public ReportData_Caption_ As String
    ''' <summary>
    ''' Optional parameter object, registered only when not Nothing.
    ''' </summary>
    Public ReportParameters_ As Object
    ''' <summary>
    ''' Read once on Load to choose between a maximized and a normal window.
    ''' </summary>
    Public isShowMaximized As Boolean = True
    ''' <summary>
    ''' Extra data sources. The caption array is matched to this one by index and may be shorter or
    ''' Nothing.
    ''' </summary>
    Public ReportDatas As Object()         'for reports
    Public ReportDatas_Caption As String() 'for reports

End Class
