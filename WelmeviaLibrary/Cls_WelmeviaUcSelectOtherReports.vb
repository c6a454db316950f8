''' <summary>
''' The "other reports" (FastReport files) of a report list, table _WelmeviaUcSelectOtherReports
''' (RowId, UniqName, RowName, Des, IsSys, SysID, ReportFile). Each function opens its own connection.
''' </summary>
Public Class Cls_WelmeviaUcSelectOtherReports

    Private Const TableName_ As String = "_WelmeviaUcSelectOtherReports"

#Region " Search_RowID "
    ' The row of RowID_ (all columns); errors are left to the caller.
    Public Shared Function Search_RowID(ByVal ConnectionString_ As String, ByVal RowID_ As Long) As DataSet
        Return Fill(ConnectionString_, "SELECT * FROM " & TableName_ & " WHERE RowId = @RowId", "@RowId", RowID_)
    End Function
#End Region

#Region " Get_UniqName_Return_OtherReportsList "
    ' The reports of one report list (UniqName_), without their files; errors are left to the caller.
    Public Shared Function Get_UniqName_Return_OtherReportsList(ByVal ConnectionString_ As String, ByVal UniqName_ As String) As DataSet
        Dim SQL_ As String = "SELECT RowId AS RowID, UniqName, RowName, Des, IsSys, SysID FROM " & TableName_ &
                             " WHERE UniqName = @UniqName ORDER BY RowId"
        Return Fill(ConnectionString_, SQL_, "@UniqName", UniqName_)
    End Function
#End Region

#Region " INSERT_And_Return_ID "
    ' Adds a user's report (not a system one) and returns its RowId; the caller then stores its file.
    Public Shared Function INSERT_And_Return_ID(ByVal ConnectionString_ As String, ByVal UniqName_ As String _
                                              , ByVal RowName_ As String, ByVal Des_ As String) As Long
        Using Cn_ As New SqlConnection(ConnectionString_)
            Using Cmd_ As New SqlCommand("INSERT INTO " & TableName_ & " (UniqName, RowName, Des, IsSys) VALUES (@UniqName, @RowName, @Des, 0); " &
                                         "SELECT CAST(SCOPE_IDENTITY() AS bigint)", Cn_)
                Cmd_.Parameters.AddWithValue("@UniqName", UniqName_)
                Cmd_.Parameters.AddWithValue("@RowName", RowName_)
                Cmd_.Parameters.AddWithValue("@Des", Des_)
                Cn_.Open()
                Return CLng(WelmeviaValidation.GetNumericValue(Cmd_.ExecuteScalar, -1))
            End Using
        End Using
    End Function
#End Region

#Region " DELETE "
    ' Deletes the report RowID_; False (after showing the error) when it fails.
    Public Shared Function DELETE(ByVal ConnectionString_ As String, ByVal RowID_ As Long) As Boolean
        Try
            Using Cn_ As New SqlConnection(ConnectionString_)
                Using Cmd_ As New SqlCommand("DELETE FROM " & TableName_ & " WHERE RowId = @RowId", Cn_)
                    Cmd_.Parameters.AddWithValue("@RowId", RowID_)
                    Cn_.Open()
                    Cmd_.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As SqlException
            Msg.ErrSql(Msg.GetFarsiException(ex))
        Catch ex As Exception
            Msg.Err(ex.Message, "خطا")
        End Try
        Return False
    End Function
#End Region

#Region " Helpers "
    Private Shared Function Fill(ByVal ConnectionString_ As String, ByVal SQL_ As String, ByVal ParamName_ As String, ByVal Value_ As Object) As DataSet
        Dim DS_ As New DataSet
        Using Cn_ As New SqlConnection(ConnectionString_)
            Using Cmd_ As New SqlCommand(SQL_, Cn_)
                Cmd_.Parameters.AddWithValue(ParamName_, Value_)
                Using DA_ As New SqlDataAdapter(Cmd_)
                    DA_.Fill(DS_, TableName_)
                End Using
            End Using
        End Using
        Return DS_
    End Function
#End Region

End Class
