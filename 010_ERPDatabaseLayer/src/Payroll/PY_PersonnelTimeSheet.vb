Imports ERP_Common.PublicVariables

Namespace Payroll
Public Class PY_PersonnelTimeSheet
    ''' <summary>
    ''' Prefix recorded in Err_.ErrRutine, so a logged failure reads as this class's full name
    ''' followed by the method name.
    ''' </summary>
    Const ClassFullName_ = "ERP_DatabaseLayer.Payroll.PY_PersonnelTimeSheet."
    ''' <summary>
    ''' Table name handed to the SQL builder by Insert_, Delete_, Delete_2 and Select_By_RowID; the
    ''' hand-written queries in the Select_All family spell the table name out and do not use this
    ''' constant.
    ''' </summary>
    Public Const TableName_ = "PY_PersonnelTimeSheet"
    ''' <summary>
    ''' These constants are column names passed as field names to the SQL builder, so each must
    ''' match a column of the table exactly; Insert_ pairs them by position with its value array.
    ''' </summary>
    Public Const RowID = "RowID"
    Public Const GN_Company_ID = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID = "GN_Person_GN_Fix_PersonType_ID"
    Public Const PY_TimeSheetType_ID = "PY_TimeSheetType_ID"
    Public Const TimeSheetYear = "TimeSheetYear"
    Public Const TimeSheetMonth = "TimeSheetMonth"
    Public Const DaysCount = "DaysCount"
    Public Const HoursCount = "HoursCount"
    Public Const MinutesCount = "MinutesCount"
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
    ''' <summary>
    ''' Transaction and connection used only by Insert_, Delete_ and Delete_2; the select methods
    ''' ignore both and open their own connection from the shared connection string.
    ''' </summary>
    Public Property Transaction() As System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As System.Data.SqlClient.SqlTransaction
    Public Property Connection() As System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Pass the transaction together with the connection it was begun on: an ADO.NET command run on
    ''' a connection that has an open transaction fails unless that transaction is also set on the
    ''' command.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, so the writes fail and return False until
    ''' the properties are assigned; the select and CanEdit/CanDelete methods still work because
    ''' they build their own connection.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Inserts one timesheet row for a person, timesheet type, year and month and returns True only
    ''' if ExecuteNonQuery completes; any exception is caught, recorded in Err_ and turned into
    ''' False instead of propagating, so callers must check the result.
    ''' </summary>
    Public Overloads Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal PY_TimeSheetType_ID_ As Long, ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer, ByVal DaysCount_ As Integer, ByVal HoursCount_ As Integer, ByVal MinutesCount_ As Integer, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim InsertFlag As Boolean = False
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            ' Company, user, insert date and insert time are not parameters but are taken from the
            ' current session and the clock, so every row is stamped with whoever is logged in
            ' when it is written.
            Dim CurrentCompanyID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Fields_ and Values_ are matched by index and both hold 13 entries; adding a column
            ' means adding to both at the same position. IsActive, UpdatedBy and the update stamps
            ' are not written here, so they take whatever the table defaults to.
            Dim Fields_() As Object = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID, PY_TimeSheetType_ID, TimeSheetYear, TimeSheetMonth, DaysCount, HoursCount, MinutesCount, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Values_() As Object = {CurrentCompanyID_, GN_Person_GN_Fix_PersonType_ID_, PY_TimeSheetType_ID_, TimeSheetYear_, TimeSheetMonth_, DaysCount_, HoursCount_, MinutesCount_, RowDesc_, UniqueIdentifierValue_, CurrentUserID_, FDateInsert_, FTimeInsert_}
            ' The builder returns a new command that replaces cmdTmp, and it is that command which
            ' the Finally block disposes.
            cmdTmp = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            ' Connection and transaction are attached after the command is built, so the insert
            ' runs inside the caller's transaction and is undone if the caller rolls back.
            cmdTmp.Connection = Connection_
            cmdTmp.Transaction = Transaction_
            ' The affected-row count is discarded; success means only that no exception was
            ' thrown.
            cmdTmp.ExecuteNonQuery()
            InsertFlag = True
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on success and failure alike; the connection itself is owned by the caller and
            ' is not closed here.
            cmdTmp.Dispose()
        End Try
        Return InsertFlag
    End Function
    ''' <summary>
    ''' Deletes by primary key with the same error contract as Insert_: False with Err_ filled on
    ''' any exception. A RowID that matches no row still executes without error and returns True.
    ''' </summary>
    Public Overloads Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim DeleteFlag As Boolean = False
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            Dim Where_Fields_() As Object = {RowID}
            Dim Where_Values_() As Object = {RowID_}
            cmdTmp = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Where_Fields_, Where_Values_)
            cmdTmp.Connection = Connection_
            cmdTmp.Transaction = Transaction_
            cmdTmp.ExecuteNonQuery()
            DeleteFlag = True
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmdTmp.Dispose()
        End Try
        Return DeleteFlag
    End Function
    ''' <summary>
    ''' Deletes every row for one person in one year and month, across all timesheet types, in a
    ''' single statement; clearing a person's month before inserting it again is the kind of call
    ''' sequence this supports.
    ''' </summary>
    Public Overloads Function Delete_2(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal TimeSheetYear_ As Integer, ByVal TimeSheetMonth_ As Integer) As Boolean
        Dim DeleteFlag As Boolean = False
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            ' All three conditions go to the builder as where-fields, so a row must match the
            ' person, the year and the month to be removed.
            Dim Where_Fields_() As Object = {GN_Person_GN_Fix_PersonType_ID, TimeSheetYear, TimeSheetMonth}
            Dim Where_Values_() As Object = {GN_Person_GN_Fix_PersonType_ID_, TimeSheetYear_, TimeSheetMonth_}
            cmdTmp = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Where_Fields_, Where_Values_)
            cmdTmp.Connection = Connection_
            cmdTmp.Transaction = Transaction_
            cmdTmp.ExecuteNonQuery()
            DeleteFlag = True
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmdTmp.Dispose()
        End Try
        Return DeleteFlag
    End Function
    ''' <summary>
    ''' Reads one row by RowID on a fresh connection, not on Connection_ or Transaction_; an empty
    ''' table means no such row. Unlike the write methods, errors are recorded and then rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As System.Data.DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            cnLocal.Open()
            ' The filter text names the parameter, and its value is added two lines below, so the
            ' two names must stay identical.
            cmdTmp = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmdTmp.Connection = cnLocal
            cmdTmp.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmdTmp
            da.Fill(ds)
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Throw keeps the original exception and stack, so callers see the failure while Err_
            ' still holds the description.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            ' The local connection is closed here whether Fill succeeded or not; the DataSet lives
            ' on, so the returned table stays usable after the connection is closed.
            cmdTmp.Dispose() : da.Dispose()
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try
        ' Fill creates a table whenever the query returns a result set, so Tables(0) exists even
        ' when zero rows match.
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns one person's timesheet rows for a year and month in the current company, joined to
    ''' the timesheet type name and the inserting and updating user names. Where_ is appended to the
    ''' outer query, so it can filter on the joined columns such as PY_TimeSheetType_ID_N.
    ''' </summary>
    Public Overloads Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                         , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                         , ByVal TimeSheetYear_ As Integer _
                                         , ByVal TimeSheetMonth_ As Integer _
                                         , ByVal Where_ As String _
                                         ) As System.Data.DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            Dim WhereIsActive = ""

            ' Each clause begins with "and" so it can follow the fixed WHERE conditions; an
            ' IsActive value outside these three cases leaves the string empty and behaves like
            ' All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WhereIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    WhereIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive
                    WhereIsActive = "and (A.IsActive=0)"
            End Select
            ' LEFT JOINs keep a timesheet row even when its type or user row is missing; the added
            ' name columns are then NULL.
            Dim LocalSQL_ = "" _
                            & "SELECT A.*" & vbCrLf _
                            & ",TST.RowName AS PY_TimeSheetType_ID_N" & vbCrLf _
                            & ",U1.RowName AS InsertedBy_N" & vbCrLf _
                            & ",U2.RowName AS UpdatedBy_N" & vbCrLf _
                            & "FROM PY_PersonnelTimeSheet A " & vbCrLf _
                            & "LEFT JOIN PY_TimeSheetType TST ON A.PY_TimeSheetType_ID = TST.RowID" & vbCrLf _
                            & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf _
                            & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf _
                            & "AND (A.TimeSheetYear = @TimeSheetYear)" & vbCrLf _
                            & "AND (A.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf _
                            & WhereIsActive & vbCrLf
            ' The statement sets READ UNCOMMITTED for the session, so rows written by transactions
            ' that have not yet committed can appear in the result. Wrapping the query as Q and
            ' starting with WHERE (1=1) lets Where_ be empty or begin with AND; Nothing
            ' concatenates as an empty string.
            Dim SqlStr = "" _
                           & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf _
                           & "SELECT * FROM " & vbCrLf _
                           & "(" & LocalSQL_ & ")Q" & vbCrLf _
                           & "WHERE (1=1) " & vbCrLf _
                           & Where_ & vbCrLf _
                           & vbCrLf
            cnLocal.Open()
            cmdTmp.Connection = cnLocal
            cmdTmp.CommandType = CommandType.Text
            cmdTmp.CommandText = SqlStr
            With cmdTmp
                ' Company comes from the session, not from a parameter, so no caller can read
                ' another company's rows through this method.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            da.SelectCommand = cmdTmp
            da.Fill(ds)
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmdTmp.Dispose() : da.Dispose()
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try
        ' The SET statement returns no result set, so Tables(0) is the SELECT result.
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Builds a full grid of timesheet types for one person and month: every type of the current
    ''' company appears once, joined to that person's row if one exists. With 3 types and an entry
    ''' for only 1, three rows come back, and two of them have zero counts and a NULL
    ''' PY_PersonnelTimeSheet_ID.
    ''' </summary>
    Public Overloads Function Select_All_2(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                        , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                        , ByVal TimeSheetYear_ As Integer _
                                        , ByVal TimeSheetMonth_ As Integer _
                                        , ByVal Where_ As String _
                                        ) As System.Data.DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            Dim WhereIsActive = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WhereIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    WhereIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive
                    WhereIsActive = "and (A.IsActive=0)"
            End Select
            ' The person, year and month conditions sit in the LEFT JOIN's ON clause rather than
            ' in WHERE, which is what keeps types without an entry; ISNULL turns their counts into
            ' 0. Here A is PY_TimeSheetType, so the IsActive filter below applies to the types,
            ' not to the timesheet rows.
            Dim LocalSQL_ = "" _
                            & "SELECT A.RowID" & vbCrLf _
                            & ",A.RowName" & vbCrLf _
                            & ",PTS.RowID AS PY_PersonnelTimeSheet_ID" & vbCrLf _
                            & ",ISNULL(PTS.DaysCount,0) AS DaysCount" & vbCrLf _
                            & ",ISNULL(PTS.HoursCount,0) AS HoursCount" & vbCrLf _
                            & ",ISNULL(PTS.MinutesCount,0) AS MinutesCount" & vbCrLf _
                            & ",PTS.RowDesc   " & vbCrLf _
                            & "FROM PY_TimeSheetType A" & vbCrLf _
                            & "LEFT JOIN PY_PersonnelTimeSheet PTS ON A.RowID = PTS.PY_TimeSheetType_ID AND PTS.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID AND PTS.TimeSheetYear = @TimeSheetYear AND PTS.TimeSheetMonth = @TimeSheetMonth" & vbCrLf _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & WhereIsActive & vbCrLf
            ' Same wrapping as Select_All: Where_ filters on the projected columns of Q, such as
            ' RowName or DaysCount.
            Dim SqlStr = "" _
                           & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf _
                           & "SELECT * FROM " & vbCrLf _
                           & "(" & LocalSQL_ & ")Q" & vbCrLf _
                           & "WHERE (1=1) " & vbCrLf _
                           & Where_ & vbCrLf _
                           & " " & vbCrLf
            cnLocal.Open()
            cmdTmp.Connection = cnLocal
            cmdTmp.CommandType = CommandType.Text
            cmdTmp.CommandText = SqlStr
            With cmdTmp
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            da.SelectCommand = cmdTmp
            da.Fill(ds)
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All_2"
            Throw
        Finally
            cmdTmp.Dispose() : da.Dispose()
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Reads whole timesheet rows for a year and month in the current company, either for one
    ''' person or, when -1 is passed as the person, for every person in that month.
    ''' </summary>
    Public Overloads Function Select_For_Copy(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                        , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                        , ByVal TimeSheetYear_ As Integer _
                                        , ByVal TimeSheetMonth_ As Integer _
                                        , ByVal Where_ As String _
                                        ) As System.Data.DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cnLocal As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmdTmp As New SqlClient.SqlCommand
        Try
            Dim WhereIsActive = ""

            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WhereIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    WhereIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.DeActive
                    WhereIsActive = "and (A.IsActive=0)"
            End Select
            ' With a person ID of -1 the person condition is left out of the text, so person -1
            ' with a given year and month returns all persons' rows for that month; otherwise only
            ' that person's rows.
            Dim LocalSQL_ = "" _
                            & "SELECT A.*" & vbCrLf _
                            & "FROM PY_PersonnelTimeSheet A " & vbCrLf _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf _
                            & "AND (A.TimeSheetYear = @TimeSheetYear)" & vbCrLf _
                            & "AND (A.TimeSheetMonth = @TimeSheetMonth)" & vbCrLf _
                            & If(GN_Person_GN_Fix_PersonType_ID_ <> -1, "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf, "") _
                            & WhereIsActive & vbCrLf
            Dim SqlStr = "" _
                           & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf _
                           & "SELECT * FROM " & vbCrLf _
                           & "(" & LocalSQL_ & ")Q" & vbCrLf _
                           & "WHERE (1=1) " & vbCrLf _
                           & Where_ & vbCrLf _
                           & vbCrLf
            cnLocal.Open()
            cmdTmp.Connection = cnLocal
            cmdTmp.CommandType = CommandType.Text
            cmdTmp.CommandText = SqlStr
            With cmdTmp
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                ' Added even when the person condition was omitted; a parameter that the text
                ' never references does not change the result.
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                .Parameters.AddWithValue("@TimeSheetYear", TimeSheetYear_)
                .Parameters.AddWithValue("@TimeSheetMonth", TimeSheetMonth_)
            End With
            da.SelectCommand = cmdTmp
            da.Fill(ds)
        Catch SqlExp As System.Data.SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_For_Copy"
            Throw
        Finally
            cmdTmp.Dispose() : da.Dispose()
            If cnLocal.State = ConnectionState.Open Then cnLocal.Close()
        End Try
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Returns True only when the row still exists; Err_ is cleared first so that a message from an
    ''' earlier call cannot be shown. Database errors from Select_By_RowID propagate out of this
    ''' method rather than yielding False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False : Err_.ClearErr()
        ' On a missing row a Persian message is set in ErrDesc and GoTo skips the assignment of
        ' True, leaving the function result False.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد" : GoTo Final
        CanEdit = True
Final:
        ' The message is shown only on failure and only when the caller asks for it; with
        ' IsShowErrMsg_ False the caller can read Err_.ErrDesc itself.
        If Not CanEdit And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If
    End Function
    ''' <summary>
    ''' Same existence check as CanEdit, with its own message text; it does not look for dependent
    ''' rows, so True means only that the RowID is present.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False : Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد" : GoTo Final
        CanDelete = True
Final:
        If Not CanDelete And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If
    End Function
End Class
End Namespace
