Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL

Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace CommodityManagement
Partial Public Class CM_MeasureUnit

#Region "Modify"
    ''' <summary>
    ''' Adds one measure unit row for the current company and user, and stamps it with
    ''' Farsi-calendar date and time strings from the library. It runs on the shared Connection_ and
    ''' Transaction_, so one of them must be set first, and nothing is committed here. It returns
    ''' True only when ExecuteNonQuery finishes without an exception. Any failure is recorded in
    ''' Err_ rather than thrown, and the function returns False.
    ''' </summary>
    Public Function Insert_( _
                ByVal CM_MeasureGroup_ID_ As Int64, _
                ByVal RowName_ As String, _
                ByVal CodeInTaxSystem_ As String, _
                ByVal NameInTaxSystem_ As String, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

        ' Stays False unless every step up to the execute succeeds, so a caught exception always
        ' gives False.
        Dim Result_ As Boolean = False
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            ' The company and user come from the session state, not from the parameters, so a
            ' caller cannot insert a row for another company.
            Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
            Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' The names here and the values in ColumnValues_ are matched by position, so they must
            ' keep the same order and length. Adding a column means adding an entry at the same
            ' index in both arrays.
            Dim ColumnList_ As Object() = New Object() { _
                            GN_Company_ID, _
                            CM_MeasureGroup_ID, _
                            RowName, _
                            RowDesc, _
                            UniqueIdentifierValue, _
                            CodeInTaxSystem, _
                            NameInTaxSystem, _
                            InsertedBy, _
                            FDateInsert, _
                            FTimeInsert _
                         }
            Dim ColumnValues_ As Object() = New Object() { _
                            _GN_Company_ID, _
                            CM_MeasureGroup_ID_, _
                            RowName_, _
                            RowDesc_, _
                            UniqueIdentifierValue_, _
                            CodeInTaxSystem_, _
                            NameInTaxSystem_, _
                            _InsertedBy, _
                            _FDateInsert, _
                            _FTimeInsert _
                        }


            ' The built command replaces the one created above, and only this one is disposed in
            ' Finally.
            SqlComm = SQL_Builder.Build_Insert_Command(TableName_, ColumnList_, ColumnValues_)
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_

            ' Allows 300 seconds for the write. The read methods below allow 2000.
            SqlComm.CommandTimeout = 300
            SqlComm.ExecuteNonQuery()

            Result_ = True

        Catch SqlExp As SqlException
            ' The VB Err object carries the number of the exception being handled. It is joined
            ' with the SqlException ErrorCode as "Number/ErrorCode".
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                ' ClassFullName_ ends with a dot, so this gives "...CM_MeasureUnit.Insert_".
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            ' Runs on success and on failure alike. The connection and transaction belong to the
            ' caller and are left open.
            SqlComm.Dispose()

        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Rewrites the editable fields of the row with the given RowID, records who changed it and
    ''' when, and raises its version. Like Insert_, it needs Connection_ and Transaction_ and
    ''' reports failure by returning False with the details in Err_. A RowID that matches no row
    ''' still returns True, because the affected-row count is not checked.
    ''' </summary>
    Public Function Update_( _
                ByVal RowID_ As Int64, _
                ByVal RowName_ As String, _
                ByVal CodeInTaxSystem_ As String, _
                ByVal NameInTaxSystem_ As String, _
                ByVal RowDesc_ As String, _
                ByVal IsActive_ As Boolean _
        ) As Boolean

        Dim Result_ As Boolean = False
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
            Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' Unlike the other values, these two strings hold SQL expressions behind a marker
            ' prefix rather than literal data. They are the server clock and the row's current
            ' version plus one, for example 4 becomes 5.
            Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnList_ As Object() = New Object() { _
                            RowName, _
                            IsActive, _
                            RowDesc, _
                            CodeInTaxSystem, _
                            NameInTaxSystem, _
                            UpdatedBy, _
                            FDateUpdate, _
                            FTimeUpdate, _
                            UpdateServerDateTime, _
                            RowUpdateVersion _
                         }
            Dim ColumnValues_ As Object() = New Object() { _
                            RowName_, _
                            IsActive_, _
                            RowDesc_, _
                            CodeInTaxSystem_, _
                            NameInTaxSystem_, _
                            _UpdatedBy, _
                            _FDateUpdate, _
                            _FTimeUpdate, _
                            _UpdateServerDateTime, _
                            _RowUpdateVersion _
                        }

            ' The filter text names @RowID, so the parameter added below must use exactly that
            ' name.
            SqlComm = SQL_Builder.Build_Update_Command(TableName_, ColumnList_, ColumnValues_, "(RowID = @RowID)")
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_

            SqlComm.CommandTimeout = 300
            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            SqlComm.ExecuteNonQuery()

            Result_ = True

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally
            SqlComm.Dispose()

        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Removes the row whose RowID matches, on the shared connection and transaction. It returns
    ''' True when the statement runs even if no row matched, and False with Err_ filled on an
    ''' exception.
    ''' </summary>
    Public Function Delete_( _
                ByVal RowID_ As Int64 _
        ) As Boolean

        Dim Result_ As Boolean = False
        Dim SqlComm As New SqlClient.SqlCommand

        Try

            ' RowID here is the column-name constant, paired with the RowID_ argument as the value
            ' to match.
            Dim ColumnList_ As Object() = New Object() {RowID}
            Dim ColumnValues_ As Object() = New Object() {RowID_}

            SqlComm = SQL_Builder.Build_Delete_Command(TableName_, ColumnList_, ColumnValues_)
            SqlComm.Connection = Connection_
            SqlComm.Transaction = Transaction_

            SqlComm.CommandTimeout = 300
            SqlComm.ExecuteNonQuery()

            Result_ = True

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            SqlComm.Dispose()

        End Try

        Return Result_

    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Reads one row by RowID on a private connection that opens and closes here, outside any
    ''' transaction held by the class. It is not filtered by company.
    ''' </summary>
    Public Function Select_By_RowID( _
                ByVal RowID_ As Int64 _
        ) As DataTable
        Dim Ds As DataSet = New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            Cn.Open()

            ' The filter names @RowID, which is supplied by the parameter added two lines below.
            SqlComm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlComm.Connection = Cn
            SqlComm.CommandTimeout = 2000

            SqlComm.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = SqlComm
            Da.Fill(Ds)

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            SqlComm.Dispose()
            Da.Dispose()
            ' The connection is closed only if Open succeeded.
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        ' If Fill never ran, for example because Open failed, the result is an empty DataTable. A
        ' caller can only tell an error from "no row" by checking Err_.
        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)

    End Function
    ''' <summary>
    ''' Lists the current company's units with their group name and the names of the inserting and
    ''' updating users. Passing -1 for the group skips the group filter. IsActive_ chooses all,
    ''' active or inactive rows. Where_ and SortFileds_ are caller text added to an outer query. For
    ''' example, group 5 with Active gives an inner WHERE on company, CM_MeasureGroup_ID = 5 and
    ''' IsActive=1.
    ''' </summary>
    Public Function Select_All( _
                ByVal CM_MeasureGroup_ID_ As Int64, _
                ByVal IsActive_ As Enums.IsActive, _
                ByVal Where_ As String, _
                ByVal SortFileds_ As String _
        ) As DataTable

        Dim Ds As DataSet = New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            ' An IsActive_ value that matches no Case leaves this empty, which is the same as All.
            Dim IsActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    IsActiveWhere_ = ""
                Case Enums.IsActive.Active
                    IsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.DActive
                    IsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            Dim StrSql As String

            StrSql = ""
            StrSql &= "SELECT A.*" & vbNewLine
            StrSql &= ",MG.RowName AS CM_MeasureGroup_ID_N" & vbNewLine
            StrSql &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            StrSql &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
            StrSql &= "FROM CM_MeasureUnit A " & vbNewLine
            ' LEFT JOINs keep units whose group or users have no matching row. The _N name columns
            ' are then NULL.
            StrSql &= "LEFT JOIN CM_MeasureGroup MG ON A.CM_MeasureGroup_ID = MG.RowID" & vbNewLine
            StrSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            StrSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' -1 means "every group". The @CM_MeasureGroup_ID parameter is added anyway and is
            ' simply unused.
            If CM_MeasureGroup_ID_ <> -1 Then
                StrSql &= "AND (A.CM_MeasureGroup_ID = @CM_MeasureGroup_ID)" & vbNewLine
            End If
            StrSql &= IsActiveWhere_ & vbNewLine

            Dim SqlStr As String
            SqlStr = ""
            ' Dirty reads: rows written by transactions that are not yet committed can appear in
            ' the result.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT * FROM " & vbNewLine
            ' Wrapping the join in derived table Q lets Where_ and SortFileds_ refer to the alias
            ' columns, for example InsertedBy_N, as plain names.
            SqlStr &= "(" & StrSql & ")Q" & vbNewLine
            SqlStr &= "WHERE (1=1) " & vbNewLine
            ' Where_ is appended after "WHERE (1=1)" exactly as given. A non-empty value must
            ' therefore start with a connector such as AND.
            SqlStr &= Where_ & vbNewLine

            ' An empty or blank SortFileds_ leaves the order unspecified.
            If SortFileds_.Trim.Length > 0 Then
                SqlStr &= "ORDER BY " & SortFileds_ & vbNewLine
            End If
            SqlStr &= vbNewLine

            Cn.Open()
            SqlComm.Connection = Cn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = SqlStr

            With SqlComm

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_MeasureGroup_ID", CM_MeasureGroup_ID_)
            End With

            Da.SelectCommand = SqlComm
            Da.Fill(Ds)

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally
            SqlComm.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        If Ds.Tables.Count = 0 Then Return New DataTable
        Return Ds.Tables(0)

    End Function
#End Region

#Region "Other"
    ''' <summary>
    ''' Returns True when no other unit in the same company and group has this name, whether typed
    ''' as given or in its GetFarsi or GetArabic form. On an exception it returns False, so a
    ''' failure reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName( _
                ByVal CM_MeasureGroup_ID_ As Int64, _
                ByVal RowName_ As String, _
                ByVal RowID_ As Int64 _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            Dim SqlStr As String

            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT COUNT(*) " & vbNewLine
            SqlStr &= "FROM CM_MeasureUnit A" & vbNewLine
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            SqlStr &= "AND (A.CM_MeasureGroup_ID = @CM_MeasureGroup_ID)" & vbNewLine
            ' The three comparisons let names that differ only in the character forms produced by
            ' GetFarsi and GetArabic count as duplicates.
            SqlStr &= "AND ((A.RowName = @RowName)" & vbNewLine
            SqlStr &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlStr &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            ' Leaves out the row being edited, so saving a row under its own current name does not
            ' count as a clash.
            SqlStr &= "AND (A.RowID <> @RowID)" & vbNewLine
            SqlStr &= vbNewLine

            Cn.Open()
            SqlComm.Connection = Cn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = SqlStr

            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@CM_MeasureGroup_ID", CM_MeasureGroup_ID_)

                Dim Count_ As Int64 = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, 0), Int64)

                ' Any count above zero, not just one, means the name is taken.
                If Count_ = 0 Then
                    Result_ = True
                Else
                    Result_ = False
                End If
            End With

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With

        Finally
            ' The command is released by dropping the reference. Only the connection is closed
            ' explicitly.
            SqlComm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Looks up a unit's RowID by name across the whole company, using the same three name forms as
    ''' IsUnique_RowName but with no group filter.
    ''' </summary>
    Public Function Get_RowID( _
                ByVal RowName_ As String _
        ) As Int64

        ' -1 remains the result if the query throws, and it is also the value handed to
        ' GetNumericValue with the scalar.
        Dim Result_ As Int64 = -1
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            Dim SqlStr As String

            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT RowID " & vbNewLine
            SqlStr &= "FROM CM_MeasureUnit A" & vbNewLine
            SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' If the same name exists in two groups, ExecuteScalar takes the first row returned.
            ' With no ORDER BY, which of those rows comes first is not fixed.
            SqlStr &= "AND ((A.RowName = @RowName)" & vbNewLine
            SqlStr &= "OR (A.RowName = @RowName_Farsi)" & vbNewLine
            SqlStr &= "OR (A.RowName = @RowName_Arabic))" & vbNewLine
            SqlStr &= vbNewLine

            Cn.Open()
            SqlComm.Connection = Cn
            ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies.
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = SqlStr

            With SqlComm
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))

                Result_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlComm.ExecuteScalar, -1), Int64)
            End With

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Finally
            SqlComm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Returns the RowName for a RowID, not filtered by company, and returns "" on an error.
    ''' </summary>
    Public Function Get_RowName( _
                ByVal RowID_ As Int64 _
        ) As String

        Dim Result_ As String = ""
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim SqlComm As New SqlClient.SqlCommand

        Try
            Dim SqlStr As String

            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlStr &= "SELECT RowName " & vbNewLine
            SqlStr &= "FROM CM_MeasureUnit A" & vbNewLine
            SqlStr &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlStr &= vbNewLine

            Cn.Open()
            SqlComm.Connection = Cn
            SqlComm.CommandTimeout = 2000
            SqlComm.CommandType = CommandType.Text
            SqlComm.CommandText = SqlStr

            SqlComm.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar gives the first column of the first row, and GetStringValue is handed
            ' "" along with it.
            Result_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(SqlComm.ExecuteScalar, "")

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With

        Catch Exp As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With

        Finally
            SqlComm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()

        End Try

        Return Result_

    End Function
#End Region
    
End Class
End Namespace
