Imports System.Data.SqlClient
Imports WelmeviaLibrary

''' <summary>
''' Adds a report template of UniqName to _WelmeviaUcSelectOtherReports (EditMode_ False) or edits the template
''' dblRecordRowID (EditMode_ True): its name, its description and, when the user picks one, its file (.frx).
''' </summary>
Public Class FrmTblFastReportsNewEdit
    ''' <summary>
    ''' Must be set before the form is shown. Loading, inserting and every update use it.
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
    ''' Used only when a row is added, as the key the new template is stored under.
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

    ''' <summary>
    ''' True edits row dblRecordRowID; False adds a new row under UniqName.
    ''' </summary>
    Public EditMode_ As Boolean = False
    Public dblRecordRowID As Double = 0
    ''' <summary>The template file the user picked; Nothing keeps the file the row holds.</summary>
    Private ReportFile_ As Byte() = Nothing

#Region "Events"
    Private Sub FrmTblFastReportsNewEdit_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            If (EditMode_ = True) Then
                Me.Text = "ویرایش قالب چاپی"
                ' When no row matches, the name and description stay empty. The stored file is not
                ' read, so txtFileName stays blank in edit mode.
                Dim DT As DataTable = Cls_WelmeviaUcSelectOtherReports.Search_RowID(Me.ConnectionStringValue, CLng(dblRecordRowID)).Tables(0)
                If (DT.Rows.Count > 0) Then
                    Me.txtRowName.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("RowName"), "")
                    Me.txtDes.Text = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(DT.Rows(0).Item("Des"), "")
                End If
            Else
                Me.Text = "افزودن قالب چاپی"
            End If
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub FrmTblFastReportsNewEdit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub btnSelectFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectFile.Click
        Try
            Using Dlg_ As New OpenFileDialog
                Dlg_.Filter = "FastReport (*.frx)|*.frx|All files (*.*)|*.*"
                ' Cancelling keeps any file picked earlier, along with its name.
                If Dlg_.ShowDialog() <> DialogResult.OK Then Exit Try
                ' The whole file is read when it is picked, so later changes to it on disk are not
                ' saved.
                ReportFile_ = System.IO.File.ReadAllBytes(Dlg_.FileName)
                Me.txtFileName.Text = Dlg_.FileName
            End Using
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Only the name is required, and it is stored trimmed. The description may be empty and is
        ' stored as typed.
        If (Me.txtRowName.Text.Trim.Length = 0) Then
            WelmeviaLibrary.Msg.Err("نام گزارش وارد نشده است", "خطا")
            Me.txtRowName.Focus()
            Exit Sub
        End If
        Try
            ' In edit mode this is the row being edited. In add mode it is replaced by the new
            ' row's ID, so the file update below reaches the right row in both modes.
            Dim RowID As Long = CLng(dblRecordRowID)
            If (EditMode_ = True) Then
                Call ExecuteOnRow("update _WelmeviaUcSelectOtherReports set RowName = @RowName, Des = @Des where RowId = @RowID", RowID,
                                  New SqlParameter("@RowName", Me.txtRowName.Text.Trim), New SqlParameter("@Des", Me.txtDes.Text))
            Else
                RowID = Cls_WelmeviaUcSelectOtherReports.INSERT_And_Return_ID(Me.ConnectionStringValue, Me.UniqNameValue, Me.txtRowName.Text.Trim, Me.txtDes.Text)
            End If
            ' Runs as a separate command after the row is written. If it fails, the name and
            ' description are already saved and the form stays open.
            If (Not IsNothing(ReportFile_)) Then
                ' A size of -1 makes the parameter varbinary(max), so the whole file is sent.
                Call ExecuteOnRow("update _WelmeviaUcSelectOtherReports set [ReportFile] = @ReportFile where RowId = @RowID ", RowID,
                                  New SqlParameter("@ReportFile", SqlDbType.VarBinary, -1) With {.Value = ReportFile_})
            End If
            ' The form closes only when every step succeeded. Any error keeps it open with its
            ' entries.
            Me.Close()
        Catch ex As SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
#End Region

    ''' <summary>Runs SQL_ with @RowID and Params_ on the table.</summary>
    Private Sub ExecuteOnRow(ByVal SQL_ As String, ByVal RowID_ As Long, ByVal ParamArray Params_() As SqlParameter)
        ' The connection is closed in Finally even when the command throws. The exception then
        ' reaches btnSave's handlers.
        Dim CN As New SqlConnection(Me.ConnectionStringValue)
        Try
            CN.Open()
            Dim CMD As New SqlCommand(SQL_, CN)
            ' SQL_ must use @RowID. Params_ supplies the other parameters it names.
            CMD.Parameters.AddWithValue("@RowID", RowID_)
            CMD.Parameters.AddRange(Params_)
            CMD.ExecuteNonQuery()
        Finally
            CN.Close()
        End Try
    End Sub

End Class
