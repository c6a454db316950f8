Imports System.Data.SqlClient
Imports System.IO
Imports FastReport

''' <summary>
''' Designs the report template RowID_ of _WelmeviaUcSelectOtherReports: opens its file in FastReport's Report, shows
''' the template's text beside the data it can use, shows it with that data and saves it back into the row.
''' </summary>
Public Class FrmFastReportDesiner
    ''' <summary>
    ''' Must be set before the form loads. Load reads the template with it, and Save writes it back.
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

    Public RowID_ As Double = 0
    ''' <summary>
    ''' Always registered first, even when it is only the default empty Object.
    ''' </summary>
    Public ReportData_ As Object = New Object
    Public ReportData_Caption_ As String
    ''' <summary>
    ''' Registered only when it is not Nothing.
    ''' </summary>
    Public ReportParameters_ As Object
    ''' <summary>
    ''' Matched to ReportDatas_Caption by index. A missing caption gets a numbered name.
    ''' </summary>
    Public ReportDatas As Object()         'for reports
    Public ReportDatas_Caption As String() 'for reports

#Region "Events"
    Private Sub FrmFastReportDesiner_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' This report serves only to turn the stored file into text. Later viewing and saving
            ' build new reports from txtTemplate.
            Dim report As Report = New Report()
            Dim CN As New SqlConnection(ConnectionStringValue)
            CN.Open()
            Dim CMD_GetReportFile As New SqlCommand("select ReportFile from _WelmeviaUcSelectOtherReports (nolock) where RowId = @RowID ", CN)
            CMD_GetReportFile.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar gives Nothing when no row matches and DBNull when ReportFile is null.
            ' In both cases the empty report's text is shown.
            Dim ReportFile As Object = CMD_GetReportFile.ExecuteScalar
            CN.Close()
            If (Not IsNothing(ReportFile)) AndAlso (Not IsDBNull(ReportFile)) Then
                report.Load(New MemoryStream(CType(ReportFile, Byte())))
            End If
            ' txtTemplate is the working copy: both viewing and saving read it, so edits there are
            ' what gets saved.
            Me.txtTemplate.Text = report.SaveToString()
            ' Registered here to fill TreeDataSources, so the user sees the names and columns
            ' before writing the template.
            Call RegisterData(report)
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub FrmFastReportDesiner_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    Private Sub tolSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolSave.Click
        Try
            Dim report As Report = New Report()
            ' Loading the text and saving it through Report means text that FastReport cannot read
            ' throws before the database is touched.
            report.LoadFromString(Me.txtTemplate.Text)
            Dim fsOutput As New MemoryStream
            report.Save(fsOutput)
            Dim CN As New SqlConnection(ConnectionStringValue)
            CN.Open()
            ' If RowID_ matches no row, nothing is updated, yet the saved message still appears.
            Dim CMD_UPDATE As New SqlCommand("update _WelmeviaUcSelectOtherReports set [ReportFile] = @ReportFile where RowId = @RowID ", CN)
            CMD_UPDATE.Parameters.AddWithValue("@ReportFile", fsOutput.ToArray)
            CMD_UPDATE.Parameters.AddWithValue("@RowID", RowID_)
            CMD_UPDATE.ExecuteNonQuery()
            CN.Close()
            WelmeviaLibrary.Msg.Info("قالب گزارش ذخیره شد", "توجه")
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub tolViewReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolViewReport.Click
        Try
            Dim report As Report = New Report()
            ' The data is registered on the new report before the template text is loaded into it.
            Call RegisterData(report)
            report.LoadFromString(Me.txtTemplate.Text)
            report.Show(True)
        Catch ex As Exception
            WelmeviaLibrary.Msg.Err(ex.Message, "خطا")
        End Try
    End Sub

    Private Sub tolExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tolExit.Click
        Me.Close()
    End Sub
#End Region

    ''' <summary>Registers the form's data under the names FrmTblFastReports shows them by, and lists each table
    ''' with its columns in TreeDataSources.</summary>
    Private Sub RegisterData(ByVal report As Report)
        ' Names_ and Datas_ are parallel lists. Index i of one names index i of the other.
        Dim Names_ As New List(Of String)
        Dim Datas_ As New List(Of Object)
        Dim str As String = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.ReportData_Caption_, "").Trim
        Names_.Add(If(str.Length > 0, str, "ReportData"))
        Datas_.Add(Me.ReportData_)
        If (Not IsNothing(Me.ReportDatas)) Then
            ' VB arrays start at 0, so i also indexes ReportDatas_Caption. For example, a third
            ' table with only two captions is named ReportData_3.
            For i As Integer = LBound(Me.ReportDatas) To UBound(Me.ReportDatas)
                Dim _ReportData_Caption As String = ""
                If (Not IsNothing(Me.ReportDatas_Caption)) AndAlso (Me.ReportDatas_Caption.Count > i) Then
                    _ReportData_Caption = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(Me.ReportDatas_Caption(i), "").Trim
                End If
                Names_.Add(If(_ReportData_Caption.Length > 0, _ReportData_Caption, "ReportData_" & (i + 1).ToString))
                Datas_.Add(Me.ReportDatas(i))
            Next
        End If
        If (Not IsNothing(Me.ReportParameters_)) Then
            Names_.Add("پارامترهای_گزارش")
            Datas_.Add(Me.ReportParameters_)
        End If
        Me.TreeDataSources.Nodes.Clear()
        For i As Integer = 0 To Names_.Count - 1
            report.RegisterData(Datas_(i), Names_(i))
            ' Every object is registered, but only DataTables get a node, since only they have
            ' columns to list.
            Dim DT As DataTable = TryCast(Datas_(i), DataTable)
            If IsNothing(DT) Then Continue For
            Dim Node_ As TreeNode = Me.TreeDataSources.Nodes.Add(Names_(i))
            For Each Col_ As DataColumn In DT.Columns
                ' For example, [ReportData.Price], in the bracket form used to refer to a column
                ' inside a FastReport expression.
                Node_.Nodes.Add("[" & Names_(i) & "." & Col_.ColumnName & "]")
            Next
        Next
        Me.TreeDataSources.ExpandAll()
    End Sub

End Class
