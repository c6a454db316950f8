Imports System.Data.SqlClient
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace Taxi

''' <summary>
''' Data access for TX_CarDriverAuxiliary rows, each linking a car (TX_Car_ID) to a driver
''' (TX_Driver_ID) over a start and end date, with an IsCurrent flag. The write methods (Insert_,
''' Update_, Update_IsCurrent, Update_IsCurrentToFalse, Delete_) run on the caller's Connection and
''' Transaction. When a write fails, it records the error in Err_ and returns False instead of
''' throwing. The readers open their own connection from CnString, so they stay outside that
''' transaction, and the two DataTable readers rethrow after recording the error.
''' </summary>
Public Class TX_CarDriverAuxiliary

    ''' <summary>
    ''' Prefix joined to a method name to fill Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary."

    ''' <summary>
    ''' Table used by every SQL_Builder call; the name is also hard-coded in the SQL text of
    ''' Select_All and Get_TX_Driver_ID, so a rename must change both places.
    ''' </summary>
    Public Const TableName_ As String = "TX_CarDriverAuxiliary"

    ''' <summary>
    ''' Column-name constants; the write methods put them in field arrays, and each field is matched
    ''' to its value by position.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TX_Car_ID As String = "TX_Car_ID"
    Public Const TX_Driver_ID As String = "TX_Driver_ID"
    Public Const FDateStartAuxiliary As String = "FDateStartAuxiliary"
    Public Const FDateEndAuxiliary As String = "FDateEndAuxiliary"
    Public Const IsCurrent As String = "IsCurrent"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Caller-supplied transaction attached to each write command; this class never begins, commits
    ''' or rolls it back.
    ''' </summary>
    Private Transaction_ As System.Data.SqlClient.SqlTransaction

    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Connection used only by the write methods; the class neither opens nor closes it, so it must
    ''' already be open when a write is called.
    ''' </summary>
    Private Connection_ As System.Data.SqlClient.SqlConnection

    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes an open connection and, optionally, a transaction on it, so that several writes can
    ''' commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Only the readers, CanEdit and CanDelete work
    ''' until Connection is set; a write with no connection fails in ExecuteNonQuery, is caught, and
    ''' returns False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one pairing row. The company and inserting user come from CurrentCompanyInfo_ and
    ''' CurrentUserInfo_, and the insert date and time are taken in .NET by strFarsiDate and
    ''' MyFormatTime, not from the server. Returns True once ExecuteNonQuery completes, or False
    ''' after any exception, with the details left in Err_.
    ''' </summary>
    Public Function Insert_(ByVal TX_Car_ID_ As Int64, ByVal TX_Driver_ID_ As Int64, ByVal FDateStartAuxiliary_ As String _
                            , ByVal FDateEndAuxiliary_ As String, ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Result_ As Boolean = False

        Dim Sql_Command_ As SqlCommand = Nothing

        Try

            ' New rows always start with IsCurrent False; to mark a row current, call
            ' Update_IsCurrent after the insert.
            Dim IsCurrent_ As Boolean = False
            Dim GN_Company_ID_ As Int32 = CInt(CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Eleven column names; the unqualified and fully qualified names both resolve to this
            ' class's constants. Columns not listed here, such as IsActive, RowID and
            ' RowUpdateVersion, are left to whatever the table supplies.
            Dim FieldsArray_() As Object = {TX_Car_ID, TX_Driver_ID, FDateStartAuxiliary, FDateEndAuxiliary _
                                            , ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.IsCurrent _
                                            , ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.RowDesc _
                                            , ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.GN_Company_ID _
                                            , ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.InsertedBy, FDateInsert, FTimeInsert _
                                            , ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.UniqueIdentifierValue}

            ' Must keep the same length and order as FieldsArray_, because the Nth value goes into
            ' the Nth column; adding an entry to only one array shifts every later value into the
            ' wrong column.
            Dim ValuesArray_() As Object = {TX_Car_ID_, TX_Driver_ID_, FDateStartAuxiliary_, FDateEndAuxiliary_ _
                                            , IsCurrent_, RowDesc_, GN_Company_ID_, InsertedBy_, FDateInsert_, FTimeInsert_ _
                                            , UniqueIdentifierValue_}

            Sql_Command_ = SQL_Builder.Build_Insert_Command(TableName_, FieldsArray_, ValuesArray_)

            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_
            ' The row count is not checked; success means only that no exception was raised.
            Sql_Command_.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                ' Records both VB's Err.Number and the SqlException ErrorCode, joined as "number /
                ' code"; Delete_ and the readers join them without spaces.
                .ErrNumber = CStr(Err.Number) + " / " + CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Finally
            ' The command is still Nothing if SQL_Builder failed, hence the check before Dispose.
            If Sql_Command_ IsNot Nothing Then Sql_Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row with the given RowID, stamps the updating user,
    ''' date and time, and bumps RowUpdateVersion. Returns True only when at least one row changed,
    ''' so a RowID that no longer exists gives False with no error recorded in Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal TX_Car_ID_ As Int64, ByVal TX_Driver_ID_ As Int64 _
                            , ByVal FDateStartAuxiliary_ As String, ByVal FDateEndAuxiliary_ As String _
                            , ByVal IsCurrent_ As Boolean, ByVal IsActive_ As Boolean, ByVal RowDesc_ As String) As Boolean

        Dim Result_ As Boolean = False

        Dim Sql_Command_ As SqlCommand = Nothing

        Try

            Dim UpdatedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' Both values are SQL expression text marked with the <<Sql_Keyword>> prefix rather
            ' than plain data: GETDATE() refers to the server clock, and RowUpdateVersion + 1 to
            ' the row's currently stored version.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' IsActive comes before IsCurrent here, and ValuesArray_ keeps the same order;
            ' swapping one array without the other would store each flag in the other's column.
            Dim FieldsArray_() As Object = {TX_Car_ID, TX_Driver_ID, FDateStartAuxiliary, FDateEndAuxiliary, IsActive, ERP_DatabaseLayer.Taxi.TX_CarDriverAuxiliary.IsCurrent, _
                                            RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesArray_() As Object = {TX_Car_ID_, TX_Driver_ID_, FDateStartAuxiliary_, FDateEndAuxiliary_, IsActive_, IsCurrent_, _
                                            RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The @RowID placeholder in this condition is filled only after the command is built,
            ' by the AddWithValue call below.
            Dim WConditions_ As String = "(RowID = @RowID)"

            Sql_Command_ = SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, WConditions_)

            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_

            Sql_Command_.Parameters.AddWithValue("@RowID", RowID_)

            ' Any row count above zero counts as success; zero leaves Result_ False.
            If Sql_Command_.ExecuteNonQuery() > 0 Then
                Result_ = True
            End If

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) + " / " + CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Finally
            If Sql_Command_ IsNot Nothing Then Sql_Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Sets IsCurrent on one row and stamps the audit columns the same way as Update_. Unlike
    ''' Update_, it returns True whenever the statement runs, even when no row has that RowID.
    ''' </summary>
    Public Function Update_IsCurrent(ByVal RowID_ As Int64, ByVal IsCurrent_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        Dim Sql_Command_ As SqlCommand = Nothing

        Try

            Dim UpdatedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsArray_() As Object = {IsCurrent, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesArray_() As Object = {IsCurrent_, _
                                            UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            Dim WConditions_ As String = "(RowID = @RowID)"

            Sql_Command_ = SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, WConditions_)

            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_

            Sql_Command_.Parameters.AddWithValue("@RowID", RowID_)

            Sql_Command_.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) + " / " + CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_IsCurrent"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_IsCurrent"
            End With

        Finally
            If Sql_Command_ IsNot Nothing Then Sql_Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Clears IsCurrent on every row of the given car, not just one. For example, car 7 with three
    ''' pairing rows gets all three set to False, and each row's RowUpdateVersion rises by one.
    ''' Calling this and then Update_IsCurrent(RowID, True) in one transaction leaves that row as
    ''' the car's only current row. Returns True even if the car has no rows.
    ''' </summary>
    Public Function Update_IsCurrentToFalse(ByVal TX_Car_ID_ As Int64) As Boolean

        Dim Result_ As Boolean = False

        Dim Sql_Command_ As SqlCommand = Nothing

        Try

            Dim IsCurrent_ As Boolean = False
            Dim UpdatedBy_ As Int32 = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim FieldsArray_() As Object = {IsCurrent, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

            Dim ValuesArray_() As Object = {IsCurrent_, _
                                            UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' Filtering by car instead of RowID is what widens this update to all of the car's
            ' rows.
            Dim WConditions_ As String = "(TX_Car_ID = @TX_Car_ID)"

            Sql_Command_ = SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, WConditions_)

            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_

            Sql_Command_.Parameters.AddWithValue("@TX_Car_ID", TX_Car_ID_)

            Sql_Command_.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number) + " / " + CStr(ex.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_IsCurrentToFalse"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_IsCurrentToFalse"
            End With

        Finally
            If Sql_Command_ IsNot Nothing Then Sql_Command_.Dispose()

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Removes one row by RowID through SQL_Builder's delete command, using the caller's connection
    ''' and transaction; returns True only when a row was actually deleted.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Result_ As Boolean = False
        ' Created up front so the Finally block can dispose it unconditionally. If SQL_Builder
        ' throws, this empty command is the one disposed; otherwise the builder's command replaces
        ' it.
        Dim Sql_Command_ As New SqlCommand
        Try
            Dim FieldsArray_() As Object = {RowID}
            Dim ValuesArray_() As Object = {RowID_}
            Sql_Command_ = SQL_Builder.Build_Delete_Command(TableName_, FieldsArray_, ValuesArray_)
            Sql_Command_.Connection = Connection_
            Sql_Command_.Transaction = Transaction_
            If Sql_Command_.ExecuteNonQuery > 0 Then
                Result_ = True
            End If
        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Catch ex As Exception
            With Err_
                ' Err.Description is read from VB's Err object, which the Catch fills from the
                ' caught exception.
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Delete_"
            End With
        Finally
            Sql_Command_.Dispose()
        End Try
        Return Result_
    End Function

    ''' <summary>
    ''' Fetches all columns of one row into a DataTable, which is empty when the RowID does not
    ''' exist. It opens a fresh connection from CnString and ignores Connection_ and Transaction_,
    ''' so it does not see changes still pending in this instance's transaction. Errors are recorded
    ''' in Err_ and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim MyConnection_ As New System.Data.SqlClient.SqlConnection(CnString)
        Dim Comm_ As New SqlCommand

        Try

            MyConnection_.Open()

            Comm_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Comm_.Connection = MyConnection_

            Comm_.Parameters.AddWithValue("@RowID", RowID_)

            DA_.SelectCommand = Comm_
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            ' Throw without an argument keeps the original stack trace, and the exception reaches
            ' the caller, including CanEdit and CanDelete.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With
            Throw
        Finally
            Comm_.Dispose()
            DA_.Dispose()
            ' Closes the connection only if Open succeeded, so a failed Open does not raise a
            ' second error here.
            If MyConnection_.State = ConnectionState.Open Then
                MyConnection_.Close()
            End If
        End Try

        ' Table 0 is the single result set of the select.
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists one car's pairing rows for the current company. Each row is joined to the driver's
    ''' licence fields, person details, education and sex names, and the names of the inserting and
    ''' updating users. LEFT JOINs keep a pairing row even when its driver or person is missing,
    ''' returning the joined columns as nulls.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal TX_Car_ID_ As Int64, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim MyConnection_ As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlCommand

        Try

            Dim IsActiveWhere_ As String = ""
            ' Enums.IsActive.All adds no filter, while Yes and No restrict A.IsActive to 1 or 0;
            ' any other value also leaves the filter string empty.
            Select Case IsActive_
                Case Enums.IsActive.All : IsActiveWhere_ = ""
                Case Enums.IsActive.Yes : IsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.No : IsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            Dim WSqlGridData_ As String = ""
            WSqlGridData_ += "SELECT A.*" & vbCrLf
            WSqlGridData_ += ",D.DrivingLicenseType" & vbCrLf
            WSqlGridData_ += ",D.DrivingLicenseValidFDate" & vbCrLf
            WSqlGridData_ += ",D.DrivingLicenseNo" & vbCrLf
            WSqlGridData_ += ",P.RowCode" & vbCrLf
            WSqlGridData_ += ",P.RowName" & vbCrLf
            WSqlGridData_ += ",P.FatherName" & vbCrLf
            WSqlGridData_ += ",P.DateOfBirth" & vbCrLf
            WSqlGridData_ += ",P.PlaceOfBirth" & vbCrLf
            WSqlGridData_ += ",P.IdNumber" & vbCrLf
            WSqlGridData_ += ",P.NationalNumber" & vbCrLf
            WSqlGridData_ += ",P.WorkMobileNumber" & vbCrLf
            WSqlGridData_ += ",E.RowName AS GN_Education_ID_N" & vbCrLf
            WSqlGridData_ += ",FS.RowName AS GN_Fix_Sex_ID_N" & vbCrLf
            WSqlGridData_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            WSqlGridData_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            WSqlGridData_ += "FROM TX_CarDriverAuxiliary A " & vbCrLf
            WSqlGridData_ += "LEFT JOIN TX_Driver D ON A.TX_Driver_ID = D.RowID" & vbCrLf
            WSqlGridData_ += "LEFT JOIN GN_Person P ON D.GN_Person_ID = P.RowID" & vbCrLf
            WSqlGridData_ += "LEFT JOIN GN_Education E ON P.GN_Education_ID = E.RowID" & vbCrLf
            WSqlGridData_ += "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & vbCrLf
            WSqlGridData_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            WSqlGridData_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every following clause start with AND without checking whether it
            ' comes first.
            WSqlGridData_ += "WHERE (1=1)" & vbCrLf
            WSqlGridData_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            WSqlGridData_ += "AND (A.TX_Car_ID = @TX_Car_ID)" & vbCrLf
            WSqlGridData_ += IsActiveWhere_ & vbCrLf

            Dim SqlStr_ As String = ""

            ' READ UNCOMMITTED applies to this connection's session, so the grid can show rows
            ' that other transactions have not yet committed.
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            SqlStr_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the query as the derived table Q lets Where_ filter on alias columns such
            ' as GN_Education_ID_N or InsertedBy_N.
            SqlStr_ += "(" + WSqlGridData_ + ")Q" & vbCrLf
            SqlStr_ += "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw SQL text, so it must be empty or begin with AND or OR, for
            ' example "AND (Q.IsCurrent = 1)"; only @GN_Company_ID and @TX_Car_ID are supplied as
            ' parameters.
            SqlStr_ += Where_ & vbCrLf
            SqlStr_ += "" & vbCrLf

            MyConnection_.Open()

            Comm_.Connection = MyConnection_
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlStr_

            With Comm_

                ' The company filter comes from CurrentCompanyInfo_, not from the caller.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@TX_Car_ID", TX_Car_ID_)

            End With

            DA_.SelectCommand = Comm_
            DA_.Fill(DS_)

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
            Throw
        Finally
            Comm_.Dispose()
            DA_.Dispose()
            If MyConnection_.State = ConnectionState.Open Then
                MyConnection_.Close()
            End If
        End Try

        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Reads one row's TX_Driver_ID. Result_ starts at -1 and stays -1 when the query fails;
    ''' failures are recorded in Err_ and not rethrown, so a caller cannot tell a failure from a
    ''' missing value by the result alone.
    ''' </summary>
    Public Function Get_TX_Driver_ID(ByVal RowID_ As Int64) As Int64

        Dim Result_ As Int64 = -1

        Dim MyConnection_ As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Comm_ As New SqlCommand

        Try
            Dim SqlStr_ As String
            SqlStr_ = ""
            SqlStr_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ += "SELECT A.TX_Driver_ID" & vbCrLf
            SqlStr_ += "FROM TX_CarDriverAuxiliary A" & vbCrLf
            SqlStr_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlStr_ += "" & vbCrLf

            MyConnection_.Open()

            Comm_.Connection = MyConnection_
            ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds before
            ' timing out.
            Comm_.CommandTimeout = 2000
            Comm_.CommandType = CommandType.Text
            Comm_.CommandText = SqlStr_

            With Comm_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar yields Nothing when no row matches, and Validating.GetNumericValue is
            ' given -1 as the fallback to convert.
            Result_ = Convert.ToInt64(Validating.GetNumericValue(Comm_.ExecuteScalar, -1))

        Catch SqlExp As SqlException
            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(SqlExp.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_TX_Driver_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_TX_Driver_ID"
            End With
        Finally
            Comm_ = Nothing
            If MyConnection_.State = ConnectionState.Open Then
                MyConnection_.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Checks through Select_By_RowID that the row still exists before it is edited. Err_ is
    ''' cleared first so that a leftover error from an earlier call is not shown. When the row is
    ''' missing, Err_.ErrDesc gets a Persian message saying the record was not found and cannot be
    ''' edited. A database error is not turned into False; it propagates from Select_By_RowID.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Result_ = True
        End If

        ' Err_.MsgErr is called only when the check fails and the caller passed IsShowErrMsg_ as
        ' True.
        If Not Result_ And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a message saying the record cannot be deleted; no
    ''' other condition, such as rows that reference this one, is checked before Delete_.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False

        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Result_ = True
        End If

        If Not Result_ And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

End Class

End Namespace
