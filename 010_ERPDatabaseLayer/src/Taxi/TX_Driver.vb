Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Taxi
Public Class TX_Driver

    ''' <summary>
    ''' Prefix joined with each method's name to fill ErrRutine in the shared Err_ record, so a
    ''' logged error names the routine that raised it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Taxi.TX_Driver."

#Region "Table Columns"

    ''' <summary>
    ''' Table and column names used both by the SQL_Builder calls and by the hand-written SQL in
    ''' Select_All and Get_GN_Person_ID.
    ''' </summary>
    Public Const TableName_ = "TX_Driver"

    Public Const RowID = "RowID"
    Public Const GN_Company_ID = "GN_Company_ID"
    Public Const GN_Person_ID = "GN_Person_ID"
    Public Const DrivingLicenseType = "DrivingLicenseType"
    Public Const DrivingLicenseValidFDate = "DrivingLicenseValidFDate"
    Public Const DrivingLicenseNo = "DrivingLicenseNo"
    Public Const IsActive = "IsActive"
    Public Const RowDesc = "RowDesc"

    Public Const InsertedBy = "InsertedBy"
    Public Const UpdatedBy = "UpdatedBy"
    Public Const FDateInsert = "FDateInsert"
    Public Const FDateUpdate = "FDateUpdate"
    Public Const FTimeInsert = "FTimeInsert"
    Public Const FTimeUpdate = "FTimeUpdate"
    Public Const InsertServerDateTime = "InsertServerDateTime"
    Public Const UpdateServerDateTime = "UpdateServerDateTime"
    Public Const RowUpdateVersion = "RowUpdateVersion"
    Public Const UniqueIdentifierValue = "UniqueIdentifierValue"

#End Region

#Region "Shared Variables"

    ''' <summary>
    ''' Insert_, Update_ and Delete_ run on this transaction and on Connection_, so both must be set
    ''' before those calls, through the constructor or the properties. The read methods do not use
    ''' either one.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' The connection must already be open when Insert_, Update_ or Delete_ runs, because none of
    ''' them opens it.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Wires the class into a caller-owned connection and transaction, so several writes can commit
    ''' or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, _
    ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the read methods because
    ''' each opens its own connection from CnString.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Adds one driver row and returns True once the command runs without an exception. Company,
    ''' inserting user and insert date and time come from shared session state and library helpers
    ''' rather than from the caller. IsActive is not written here, so the table's own default
    ''' applies. Failures are recorded in the shared Err_ and the method returns False without
    ''' throwing.
    ''' </summary>
    Public Function Insert_( _
   ByVal GN_Person_ID_ As Int64, _
         ByVal DrivingLicenseType_ As String, ByVal DrivingLicenseValidFDate_ As String, _
         ByVal DrivingLicenseNo_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Insert_"

        Dim RetBln As Boolean = False

        Dim Cmd As SqlCommand = Nothing

        Try

            Dim LocalGN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim LocalInsertedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID

            Dim LocalFDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim LocalFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' FieldsName_ and FieldsValue_ are parallel arrays, so the item at each index is a
            ' column and its value. Adding or reordering a column means changing both arrays at
            ' the same position.
            Dim FieldsName_() As Object = {GN_Person_ID, DrivingLicenseType, DrivingLicenseValidFDate, _
         DrivingLicenseNo, RowDesc, GN_Company_ID, _
         InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            Dim FieldsValue_() As Object = {GN_Person_ID_, DrivingLicenseType_, DrivingLicenseValidFDate_, _
            DrivingLicenseNo_, RowDesc_, LocalGN_Company_ID_, _
            LocalInsertedBy, LocalFDateInsert, LocalFTimeInsert, UniqueIdentifierValue_}

            ' SQL_Builder produces the INSERT text and its values. This method only attaches the
            ' connection and transaction and then runs it.
            Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldsName_, FieldsValue_)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Cmd.ExecuteNonQuery()

            ' The affected row count is not checked here, unlike Update_ and Delete_.
            RetBln = True

        Catch ex As SqlException

            ' For SQL errors, ErrNumber joins the VB Err.Number and the SqlException ErrorCode
            ' with " / ", so callers get a text value, not a single number.
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & " / " & ex.ErrorCode
                .ErrRutine = MethodName_
            End With

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            ' Cmd stays Nothing if building the command throws, so the check avoids a second
            ' exception inside Finally.
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try

        Return RetBln

    End Function

    ''' <summary>
    ''' Rewrites the editable fields of the row with RowID_ and stamps the updating user and time.
    ''' GN_Person_ID and GN_Company_ID cannot be changed through this method. It returns True only
    ''' if at least one row changed. A missing RowID gives False with nothing written to Err_, and
    ''' Err_ is not cleared first, so it may still hold an earlier error.
    ''' </summary>
    Public Function Update_( _
   ByVal RowID_ As Int64, _
  ByVal DrivingLicenseType_ As String, ByVal DrivingLicenseValidFDate_ As String, _
   ByVal DrivingLicenseNo_ As String, ByVal IsActive_ As Boolean, ByVal RowDesc_ As String) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Update_"
        Dim RetBln As Boolean = False

        Dim Cmd As SqlCommand = Nothing

        Try

            Dim LocalUpdatedBy As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim LocalFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim LocalFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are strings that begin with a marker, not plain data. They go to
            ' SQL_Builder in the same arrays as the real values, in the UpdateServerDateTime and
            ' RowUpdateVersion slots.
            Dim LocalUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim LocalRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsName_() As Object = {DrivingLicenseType, DrivingLicenseValidFDate, _
          DrivingLicenseNo, IsActive, RowDesc, _
          UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim FieldsValue_() As Object = {DrivingLicenseType_, DrivingLicenseValidFDate_, _
             DrivingLicenseNo_, IsActive_, RowDesc_, _
             LocalUpdatedBy, LocalFDateUpdate, LocalFTimeUpdate, LocalUpdateServerDateTime, LocalRowUpdateVersion}

            ' The filter text refers to @RowID, which is added below after the builder returns.
            ' The name in this string and in AddWithValue must match.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldsName_, FieldsValue_, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Zero affected rows leaves RetBln False, which is how a stale or deleted RowID shows
            ' up to the caller.
            If Cmd.ExecuteNonQuery() > 0 Then
                RetBln = True
            End If

        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & " / " & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
        End Try

        Return RetBln

    End Function

    ''' <summary>
    ''' Removes the row whose RowID equals RowID_. It returns True only when at least one row was
    ''' deleted. A missing row returns False with no Err_ entry, and exceptions are recorded in Err_
    ''' rather than thrown.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Delete_"
        Dim RetBln As Boolean = False

        Dim Cmd As New SqlCommand

        Try

            Dim FieldsName_() As Object = {RowID}

            Dim FieldValue_() As Object = {RowID_}

            ' The builder gets the key column and value as one-item parallel arrays, the same
            ' shape Insert_ and Update_ use.
            Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldsName_, FieldValue_)

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_

            Dim RowsAffected As Integer = Cmd.ExecuteNonQuery()

            If RowsAffected > 0 Then
                RetBln = True
            End If

        Catch ex As SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            Cmd.Dispose()

        End Try

        Return RetBln

    End Function

    ''' <summary>
    ''' Reads the full row for RowID_ on a new connection that does not join Transaction_, using the
    ''' connection's default isolation. It returns an empty table when no row matches. Unlike the
    ''' write methods, it records the error in Err_ and then rethrows.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Const MethodName_ As String = ClassFullName_ & "Select_By_RowID"

        Dim ds As New DataSet
        Dim sda As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Cn.Open()
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            sda.SelectCommand = Cmd
            sda.Fill(ds)
        Catch ex As SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
            Throw

        Catch ex As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
            Throw
        Finally
            Cmd.Dispose()
            sda.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        ' Fill always produces at least one table for a SELECT, so Tables(0) is present even when
        ' no row matched.
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the current company's drivers joined with person, education, sex and user names. Empty
    ''' strings and -1 values turn off their filters. Where_ is plain SQL text added to the outer
    ''' query, so it must start with AND or OR and must use column names from the result, for
    ''' example GN_Education_ID_N or RowName, not the A. or P. aliases.
    ''' </summary>
    Public Function Select_All( _
       ByVal IsActive_ As ERP_Common.Enums.IsActive, _
      ByVal DrivingLicenseType_ As String, ByVal PlaceOfBirth_ As String, _
      ByVal GN_Education_ID_ As Int64, ByVal GN_Fix_Sex_ID_ As Int64, _
      ByVal Where_ As String) As DataTable

        Const MethodName_ As String = ClassFullName_ & "Select_All"

        Dim ds As New DataSet
        Dim sda As New SqlDataAdapter
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            ' IsActive.All adds no condition. Yes and No add a test on A.IsActive inside the inner
            ' query.
            Dim StrWhereActive_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All

                    StrWhereActive_ = ""

                Case ERP_Common.Enums.IsActive.Yes

                    StrWhereActive_ = "and (A.IsActive=1)"

                Case ERP_Common.Enums.IsActive.No

                    StrWhereActive_ = "and (A.IsActive=0)"

            End Select


            ' The inner query builds every output column and the fixed filters. The outer SELECT
            ' over the derived table Q exists so Where_ can refer to joined names such as
            ' InsertedBy_N.
            Dim SqlText_ As String = ""

            SqlText_ &= "SELECT A.*" & vbNewLine

            SqlText_ &= ",P.RowCode" & vbNewLine
            SqlText_ &= ",P.RowName" & vbNewLine
            SqlText_ &= ",P.FatherName" & vbNewLine
            SqlText_ &= ",P.DateOfBirth" & vbNewLine
            SqlText_ &= ",P.PlaceOfBirth" & vbNewLine
            SqlText_ &= ",P.IdNumber" & vbNewLine
            SqlText_ &= ",P.NationalNumber" & vbNewLine
            SqlText_ &= ",P.WorkMobileNumber" & vbNewLine

            SqlText_ &= ",E.RowName AS GN_Education_ID_N" & vbNewLine

            SqlText_ &= ",FS.RowName AS GN_Fix_Sex_ID_N" & vbNewLine

            SqlText_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
            SqlText_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine

            SqlText_ &= "FROM TX_Driver A " & vbNewLine
            SqlText_ &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbNewLine
            SqlText_ &= "LEFT JOIN GN_Education E ON P.GN_Education_ID = E.RowID" & vbNewLine
            SqlText_ &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbNewLine
            SqlText_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            SqlText_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine
            SqlText_ &= "WHERE (1=1)" & vbNewLine
            SqlText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            ' Trim is called directly on the value, so callers pass an empty string, not Nothing,
            ' to skip this filter. "  " is treated the same as "".
            If DrivingLicenseType_.Trim.Length > 0 Then
                SqlText_ &= "AND (A.DrivingLicenseType = @DrivingLicenseType)" & vbNewLine
            End If

            If PlaceOfBirth_.Trim.Length > 0 Then
                SqlText_ &= "AND (P.PlaceOfBirth = @PlaceOfBirth)" & vbNewLine
            End If

            ' -1 means no filter. For example, GN_Education_ID_ = 3 adds the P.GN_Education_ID
            ' condition bound to 3, and -1 adds nothing. Any value of 0 or more filters.
            If GN_Education_ID_ > -1 Then
                SqlText_ &= "AND (P.GN_Education_ID = @GN_Education_ID)" & vbNewLine
            End If

            If GN_Fix_Sex_ID_ > -1 Then
                SqlText_ &= "AND (P.GN_Fix_Sex_ID = @GN_Fix_Sex_ID)" & vbNewLine

            End If

            SqlText_ &= StrWhereActive_ & vbNewLine

            ' Setting READ UNCOMMITTED at the start of the batch lets this read run without
            ' waiting on locks held by open write transactions, but it may return rows that are
            ' not yet committed.
            Dim FinalQuery_ As String = ""
            FinalQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            FinalQuery_ &= "SELECT * FROM " & vbNewLine
            FinalQuery_ &= "(" & SqlText_ & ")Q" & vbNewLine
            FinalQuery_ &= "WHERE (1=1) " & vbNewLine
            FinalQuery_ &= Where_ & vbNewLine
            FinalQuery_ &= "" & vbNewLine

            Cn.Open()
            With Cmd

                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = FinalQuery_

                ' All five parameters are added whether or not their conditions were appended.
                ' Parameters the text never mentions do not affect the result.
                With Cmd.Parameters
                    .AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@DrivingLicenseType", DrivingLicenseType_)
                    .AddWithValue("@PlaceOfBirth", PlaceOfBirth_)
                    .AddWithValue("@GN_Education_ID", GN_Education_ID_)
                    .AddWithValue("@GN_Fix_Sex_ID", GN_Fix_Sex_ID_)

                End With

            End With

            sda.SelectCommand = Cmd
            sda.Fill(ds)
        Catch ex As SqlException
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With
            Throw
        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
            Throw
        Finally
            Cmd.Dispose()
            sda.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Looks up the person linked to driver RowID_ with an uncommitted read on its own connection.
    ''' -1 is the fallback passed to GetNumericValue and the starting value, so the method returns
    ''' -1 on error, since exceptions go to Err_ and are not thrown.
    ''' </summary>
    Public Function Get_GN_Person_ID(ByVal RowID_ As Int64) As Int64

        Const MethodName_ As String = ClassFullName_ & "Get_GN_Person_ID"

        Dim RetVal As Int64 = -1
        Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try

            Dim SqlText_ As String = ""

            SqlText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            SqlText_ &= "SELECT A.GN_Person_ID" & vbNewLine
            SqlText_ &= "FROM TX_Driver A" & vbNewLine
            SqlText_ &= "WHERE (A.RowID = @RowID)" & vbNewLine
            SqlText_ &= "" & vbNewLine

            Cn.Open()

            With Cmd

                .Connection = Cn
                ' CommandTimeout is in seconds, so this allows up to 2000 seconds before the
                ' scalar query is abandoned.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlText_

                .Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing when no row matches. GetNumericValue gets -1 as
                ' the fallback for that case, and the result is then converted to Int64.
                RetVal = System.Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1D))

            End With

        Catch ex As SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = MethodName_
            End With

        Catch ex As Exception

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With

        Finally

            Cmd = Nothing

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        Return RetVal

    End Function

    ''' <summary>
    ''' Only checks that the row still exists. Err_ is cleared first so that, on False, its
    ''' description is this method's not-found message. Any exception from Select_By_RowID passes
    ''' through to the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Const MethodName_ As String = ClassFullName_ & "CanEdit"
        Dim RetBln As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then

            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

        Else

            RetBln = True

        End If

        ' The message is shown only when asked for. With IsShowErrMsg_ False, the caller reads the
        ' text from Err_.ErrDesc instead.
        If RetBln = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

        Return RetBln

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a deletion-specific message. No checks for rows in
    ''' other tables that refer to this driver happen here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Const MethodName_ As String = ClassFullName_ & "CanDelete"
        Dim RetBln As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()

        ' Any result with zero rows counts as not found, so a RowID deleted since the grid was
        ' loaded is blocked here before Delete_ runs.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then

            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

        Else

            RetBln = True

        End If

        If RetBln = False And IsShowErrMsg_ = True Then
            ERP_Common.PublicVariables.Err_.MsgErr()
        End If

        Return RetBln

    End Function

#End Region

End Class
End Namespace
