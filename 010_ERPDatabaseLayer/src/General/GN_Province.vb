Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common.Common
Namespace General
Public Class GN_Province
    'Database Class for table GN_Province

#Region "Members"
    ''' <summary>
    ''' Prefix for the routine name written to Err_.ErrRutine in every catch block, so a logged
    ''' error names both this class and the method it came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_Province."
    ''' <summary>
    ''' The table every command here runs against; Insert_, Update_ and Delete_ pass it to the
    ''' SQL_Builder, and the hand-written queries name the same table directly.
    ''' </summary>
    Public Const TableName_ As String = "GN_Province"
    '
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants used as the column lists for the builder calls, so a renamed column
    ''' needs changing here and in the literal SQL strings further down.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Country_ID As String = "GN_Country_ID"
    Public Const RowName As String = "RowName"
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
    '
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Insert_, Update_ and Delete_ run on this connection and transaction, so the caller must
    ''' supply an open connection and, optionally, a transaction, either through the constructor or
    ''' these properties, before calling them; the select methods ignore both and open their own
    ''' connection from PublicVariables.CnString.
    ''' </summary>
    Private Connection_ As SqlConnection
#End Region

#Region "Methods--------------------------------------------"

#Region "Constructors - Destructores"
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this overload when writes must join a caller-controlled transaction; the parameterless
    ''' overload leaves both fields Nothing until the properties are set.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub
#End Region

#Region "Insert"
    ''' <summary>
    ''' Adds a province row for the current company and user, returning True only when the command
    ''' affects at least one row. Exceptions are not rethrown: both catch blocks record the details
    ''' in Err_ and the method returns False, so callers must check the result and read Err_ to find
    ''' out why.
    ''' </summary>
    Public Function Insert_(ByVal GN_Country_ID_ As Object, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RowsAffected As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            ' A country id of -1 means "no country" and is stored as NULL; Get_GN_Country_ID
            ' returns -1 for a NULL or missing country, so the two sides of the convention match.
            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
            ' Despite its name, this holds the current company's RowID and is written to
            ' GN_Company_ID, which is the column Select_All and IsUnique_RowName filter on.
            Dim CurrencyLen_ As Integer = CurrentCompanyInfo_.RowID
            Dim CurrentUserRowID_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()
            ' Column names and values are matched by position, so Val and Param must have the same
            ' length and order; for example, the sixth column, InsertedBy, takes
            ' CurrentUserRowID_.
            Dim Val() As Object = {GN_Company_ID, GN_Country_ID, RowName, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}
            Dim Param() As Object = {CurrencyLen_, GN_Country_ID_, RowName_, RowDesc_, UniqueIdentifierValue_, CurrentUserRowID_, FDateInsert_, FTimeInsert_}
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Val, Param)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            ' ExecuteNonQuery returns the affected row count; any count above zero counts as
            ' success.
            If Cmd.ExecuteNonQuery > 0 Then
                RowsAffected = True
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return RowsAffected
    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Updates one row by RowID and stamps who changed it and when, returning True if a row
    ''' matched. Like Insert_, it records failures in Err_ and returns False instead of throwing,
    ''' and a RowID with no matching row also gives False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal GN_Country_ID_ As Object, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Dim RowsAffected As Boolean = False
        Dim Cmd As New SqlCommand
        Try

            If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
            Dim CurrentUserRowID_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are SQL expression text behind a marker prefix, not data values;
            ' they go to Build_Update_Command as the values for UpdateServerDateTime and
            ' RowUpdateVersion, so the server clock and an in-place increment of the stored
            ' version are used instead of client-side values.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim Val() As Object = {GN_Country_ID, RowName, IsActive, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim Param() As Object = {GN_Country_ID_, RowName_, IsActive_, RowDesc_, CurrentUserRowID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
            ' The WHERE clause refers to @RowID, which the builder does not add, so the parameter
            ' is attached separately after the command is built.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Val, Param, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            If Cmd.ExecuteNonQuery > 0 Then
                RowsAffected = True
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return RowsAffected
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by RowID through the builder, with the single column/value pair as the match
    ''' condition. It returns False both when no row matched and when an error was recorded in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RowsAffected As Boolean = False
        Dim Cmd As New SqlCommand
        Try
            Dim Val() As Object = {RowID}
            Dim Param() As Object = {RowID_}
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Val, Param)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            If Cmd.ExecuteNonQuery > 0 Then
                RowsAffected = True
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Cmd.Dispose()
        End Try
        Return RowsAffected
    End Function

#End Region

#Region "Select Methods"
    ''' <summary>
    ''' Fetches a single row by RowID on a fresh connection and returns the first table of the
    ''' filled DataSet, which is empty if there is no such row. Unlike the write methods, errors are
    ''' recorded in Err_ and then rethrown, so callers see the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim MyDs As New DataSet
        Dim MyDAdp As New SqlClient.SqlDataAdapter
        Dim SCn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            SCn.Open()
            ' Unlike Select_All, this query has no company filter, so any RowID is found whatever
            ' company owns it.
            Cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = SCn
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            MyDAdp.SelectCommand = Cmd
            MyDAdp.Fill(MyDs)

        Catch Ex As SqlException
            With Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err.Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch Ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            MyDAdp.Dispose()
            If SCn.State = ConnectionState.Open Then SCn.Close()
        End Try
        Return MyDs.Tables(0)
    End Function

    ''' <summary>
    ''' Builds a two-level query: the inner query joins the country name and the inserting and
    ''' updating user names, restricted to the current company and the chosen active state; the
    ''' outer query wraps it as Q so Where_ can filter on the joined alias columns as well as the
    ''' table's own columns.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
        Dim MyDs As New DataSet
        Dim MyDAdp As New SqlClient.SqlDataAdapter
        Dim SCn As New SqlConnection(PublicVariables.CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim strIsActive As String = ""
            ' An IsActive_ value outside the three cases leaves the filter empty, which behaves
            ' the same as All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    strIsActive = ""
                Case Enums.IsActive.Active
                    strIsActive = "and (A.IsActive=1)"
                Case Enums.IsActive.DeActive
                    strIsActive = "and (A.IsActive=0)"
            End Select
            Dim StrSQL1_ As String = ""
            StrSQL1_ &= "SELECT A.*" & ControlChars.NewLine
            StrSQL1_ &= ",C.RowName AS GN_Country_ID_N" & ControlChars.NewLine
            StrSQL1_ &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
            StrSQL1_ &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
            StrSQL1_ &= "FROM GN_Province A " & ControlChars.NewLine
            StrSQL1_ &= "LEFT JOIN GN_Country C ON A.GN_Country_ID = C.RowID" & ControlChars.NewLine
            StrSQL1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
            StrSQL1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine

            ' WHERE (1=1) lets each optional condition be appended with a leading AND without
            ' checking whether it is the first one.
            StrSQL1_ &= "WHERE (1=1)" & ControlChars.NewLine
            StrSQL1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            StrSQL1_ &= "" & strIsActive & "" & ControlChars.NewLine

            Dim StrSQL_ As String = ""
            ' READ UNCOMMITTED lets this read go ahead without waiting for locks held by other
            ' transactions, so it may return rows those transactions have not yet committed.
            StrSQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            StrSQL_ &= "SELECT * FROM " & ControlChars.NewLine
            StrSQL_ &= "(" & StrSQL1_ & ")Q" & ControlChars.NewLine
            StrSQL_ &= "WHERE (1=1) " & ControlChars.NewLine
            ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or begin with
            ' AND, for example "AND (GN_Country_ID_N LIKE N'%a%')", and may use any column of Q.
            StrSQL_ &= "" & Where_ & "" & ControlChars.NewLine
            StrSQL_ &= "" & ControlChars.NewLine
            SCn.Open()
            Cmd.Connection = SCn
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = StrSQL_
            ' The company id is the only bound parameter; the active filter and Where_ are already
            ' in the command text.
            Cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            MyDAdp.SelectCommand = Cmd
            MyDAdp.Fill(MyDs)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cmd.Dispose()
            MyDAdp.Dispose()
            If SCn.State = ConnectionState.Open Then SCn.Close()
        End Try
        Return MyDs.Tables(0)
    End Function

    ''' <summary>
    ''' Returns True when no other province of the current company has this name in any of the three
    ''' forms the query checks. Pass the RowID of the record being edited so that record does not
    ''' count against itself; for example, renaming row 5 to a name only row 5 has gives a count of
    ''' 0 and True. On any error Result stays False, so a failed check reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False

        'Connection Object
        Dim SCn As New SqlConnection(PublicVariables.CnString)

        'Command
        Dim Cmd As New SqlCommand

        Try
            Dim StrSQL As String = ""
            StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            StrSQL &= "SELECT COUNT(*) " & ControlChars.NewLine
            StrSQL &= "FROM GN_Province A" & ControlChars.NewLine
            StrSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            StrSQL &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
            StrSQL &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
            StrSQL &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
            StrSQL &= "AND (A.RowID <> @RowID)" & ControlChars.NewLine
            StrSQL &= "" & ControlChars.NewLine

            SCn.Open()
            Cmd.Connection = SCn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = StrSQL
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The name is matched as given and also in the forms produced by GetFarsi and
                ' GetArabic, and a match on any one of them counts as a duplicate.
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' A NULL scalar falls back to 0 through GetNumericValue, and only a count of exactly 0
            ' means unique.
            Select Case CType(GetNumericValue(Cmd.ExecuteScalar(), 0), Int64)
                Case 0
                    Result = True
                Case Else
                    Result = False
            End Select

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
        Finally
            Cmd = Nothing
            If SCn.State = ConnectionState.Open Then SCn.Close()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the stored name for a RowID, or an empty string when the row does not exist, the
    ''' name is NULL, or an error was recorded in Err_, so "" cannot tell these cases apart.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim Result As String = ""

        'Connection Object
        Dim SCn As New SqlConnection(PublicVariables.CnString)

        'Command
        Dim Cmd As New SqlCommand

        Try

            Dim StrSQL As String = ""
            StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            StrSQL &= "SELECT A.RowName " & ControlChars.NewLine
            StrSQL &= "FROM GN_Province A" & ControlChars.NewLine
            StrSQL &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
            StrSQL &= "" & ControlChars.NewLine

            SCn.Open()
            Cmd.Connection = SCn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = StrSQL
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Result = GetStringValue(Cmd.ExecuteScalar(), "")

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            Cmd = Nothing
            If SCn.State = ConnectionState.Open Then SCn.Close()
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Returns the province's country id, or -1 when the row is missing, its country is NULL, or
    ''' the query failed; -1 is the same "no country" value that Insert_ and Update_ turn into NULL.
    ''' </summary>
    Public Function Get_GN_Country_ID(ByVal RowID_ As Long) As Long
        Dim Result As Long = -1

        'Connection Object
        Dim SCn As New SqlConnection(PublicVariables.CnString)

        'Command
        Dim Cmd As New SqlCommand

        Try

            Dim StrSQL As String = ""
            StrSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            StrSQL &= "SELECT A.GN_Country_ID " & ControlChars.NewLine
            StrSQL &= "FROM GN_Province A" & ControlChars.NewLine
            StrSQL &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
            StrSQL &= "" & ControlChars.NewLine

            SCn.Open()
            Cmd.Connection = SCn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = StrSQL
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Result = CType(GetNumericValue(Cmd.ExecuteScalar(), -1), Int64)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
            End With
        Finally
            Cmd = Nothing
            If SCn.State = ConnectionState.Open Then SCn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Checks before an edit that the row still exists. Err_ is cleared first so an older error
    ''' does not leak into this check, and the message is shown only when the check fails and
    ''' IsShowErrMsg_ is True. Because Select_By_RowID rethrows, a database error escapes from here
    ''' as an exception instead of returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        Err_.ClearErr()

        Dim Tbl As DataTable = Select_By_RowID(RowID_)
        If Tbl.Rows.Count = 0 Then
            ' Sets a not-found message that Err_.MsgErr shows below if the caller asked for it.
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else

            Result = True
        End If

        If Result = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return Result
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a message that refers to deletion; it checks only that
    ''' the row exists, not whether other tables still refer to it.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result As Boolean = False
        Err_.ClearErr()

        Dim Tbl As DataTable = Select_By_RowID(RowID_)
        If Tbl.Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else

            Result = True
        End If

        ' And is not short-circuiting in VB, but both operands are plain Booleans, so evaluating
        ' both has no side effect.
        If Result = False And IsShowErrMsg_ = True Then Err_.MsgErr()
        Return Result
    End Function
#End Region

#End Region
End Class
End Namespace
