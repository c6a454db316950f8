Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Namespace CRM
''' <summary>
''' Data-access class for the CR_CommentNoteAssociation table, which links a CR_Comment row to a
''' CR_Note row under the current company. Insert_, Update_, Update_SortIndex and Delete_ run on the
''' Connection_ and Transaction_ the caller supplies. The Select_ and Get_ methods each open their
''' own connection from PublicVariables.CnString. Every method catches its exceptions and records
''' them in PublicVariables.Err_ instead of throwing, so callers must check the return value.
''' </summary>
Public Class CR_CommentNoteAssociation

    ''' <summary>
    ''' Prefix joined with each method's name to build the MethodName_ stored in ErrRutine, so a
    ''' logged error shows which method failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CommentNoteAssociation."

    ''' <summary>
    ''' Table and column names handed to SQL_Builder; each column constant must sit at the same
    ''' index as its value in the parallel value array.
    ''' </summary>
    Public Const TableName_ As String = "CR_CommentNoteAssociation"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Comment_ID As String = "CR_Comment_ID"
    Public Const CR_Note_ID As String = "CR_Note_ID"
    Public Const SortIndex As String = "SortIndex"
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

#Region " Constructor Methods "
    ''' <summary>
    ''' Shared by the write methods only; the select and lookup methods ignore these and open their
    ''' own connection.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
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
    ''' Binds the object to an existing connection and transaction so that several writes can commit
    ''' or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection


    End Sub
    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; assign both properties before calling any
    ''' write method, or ExecuteNonQuery fails and the error is only recorded.
    ''' </summary>
    Public Sub New()


    End Sub
#End Region

    ''' <summary>
    ''' Adds one association row, filling company, inserting user, date and time from global state;
    ''' returns True only when the command ran without an exception.
    ''' </summary>
    Public Function Insert_( _
        ByVal CR_Comment_ID_ As Int64, _
        ByVal CR_Note_ID_ As Int64, _
        ByVal SortIndex_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String _
        ) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Insert_"

        Insert_ = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            ' Company and user come from the logged-in session, not from the caller, so the row
            ' always belongs to the current company and user.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            ' Insert date and time are stored as formatted strings from the library helpers, not
            ' as SQL date values.
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' The two arrays are parallel: the nine column names and the nine values must stay in
            ' the same order, or values land in the wrong columns.
            SqlCmd = SQL_Builder.Build_Insert_Command( _
                TableName_, _
                New Object() {GN_Company_ID, CR_Comment_ID, CR_Note_ID, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                New Object() {GN_Company_ID_, CR_Comment_ID_, CR_Note_ID_, SortIndex_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})
            SqlCmd.Connection = Connection_
            ' A SqlCommand on a connection with a pending transaction must carry that same
            ' transaction, so both are copied from the fields.
            SqlCmd.Transaction = Transaction_
            SqlCmd.ExecuteNonQuery()
            ' True here does not check the affected row count, unlike Update_ and Delete_.
            Return True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            ' Runs on success and failure alike, so the command is always disposed; the connection
            ' stays open because the caller owns it.
            SqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable fields and audit columns of one row by RowID; returns True only if at
    ''' least one row was changed, so a missing RowID gives False with no error recorded.
    ''' </summary>
    Public Function Update_( _
        ByVal RowID_ As Int64, _
        ByVal SortIndex_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal IsActive_ As Boolean _
        ) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Update_"

        Update_ = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values carry a <<Sql_Keyword>> marker before SQL expressions (server
            ' clock, current version plus one) instead of literal data; how the marker is handled
            ' is up to SQL_Builder.
            Dim __UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
            Dim __RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Column and value arrays are parallel, eight entries each; the last argument becomes
            ' the WHERE clause and names @RowID, which must then be supplied.
            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, _
                New Object() {IsActive, _
                SortIndex, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}, _
                New Object() {IsActive_, _
                SortIndex_, _
                RowDesc_, _
                UpdatedBy_, _
                FDateUpdate_, _
                FTimeUpdate_, _
                __UpdateServerDateTime, _
                __RowUpdateVersion}, _
                "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            ' Added after the builder returns, because the builder only emits the text of the
            ' WHERE clause and never binds its parameter.
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd.ExecuteNonQuery > 0 Then Update_ = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes only SortIndex for one row and leaves UpdatedBy, the update date and time, and
    ''' RowUpdateVersion unchanged; intended for reordering rows such as those returned by
    ''' Select_RowIDsFor_RenumberSortIndex.
    ''' </summary>
    Public Function Update_SortIndex( _
        ByVal RowID_ As Int64, _
        ByVal SortIndex_ As Decimal _
        ) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Update_SortIndex"

        Update_SortIndex = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            SqlCmd = SQL_Builder.Build_Update_Command(TableName_, _
                New Object() {SortIndex}, _
                New Object() {SortIndex_}, _
                "(RowID = @RowID)")
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            If SqlCmd.ExecuteNonQuery > 0 Then Update_SortIndex = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Removes one association row by RowID inside the caller's transaction; returns False if no
    ''' row matched or the command failed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Const MethodName_ As String = ClassFullName_ & "Delete_"

        Delete_ = False
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            ' The key column and its value are given as one-element parallel arrays, so the
            ' builder produces the matching condition on RowID.
            SqlCmd = SQL_Builder.Build_Delete_Command(TableName_, _
                New Object() {RowID}, _
                New Object() {RowID_})
            SqlCmd.Connection = Connection_
            SqlCmd.Transaction = Transaction_
            If SqlCmd.ExecuteNonQuery > 0 Then Delete_ = True

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads every column of one row by RowID; callers such as CanEdit use the row count to test
    ''' whether the row exists.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Const MethodName_ As String = ClassFullName_ & "Select_By_RowID"

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        ' A separate connection means this read does not run inside Transaction_ and does not use
        ' Connection_.
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Cn.Open()
            SqlCmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SqlCmd.Connection = Cn
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            ' Closes the private connection only if Open succeeded, so a failed open does not
            ' raise a second error here.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' DS has no tables when Fill never ran, for example after an exception, so the caller gets
        ' an empty table and never Nothing.
        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the associations of one note for the current company, adding the comment text and the
    ''' names of the inserting and updating users, with optional extra filter and sort text.
    ''' </summary>
    Public Function Select_All( _
        ByVal IsActive_ As Enums.IsActive, _
        ByVal CR_Note_ID_ As Int64, _
        ByVal Where_ As String, _
        ByVal SortFileds_ As String _
        ) As DataTable

        Const MethodName_ As String = ClassFullName_ & "Select_All"

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Dim _IsActive As String = ""
            ' An IsActive value other than the three listed leaves the filter empty, the same as
            ' All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActive = ""

                Case Enums.IsActive.OnlyActives
                    _IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyInactives
                    _IsActive = "and (A.IsActive=0)"

            End Select

            ' The inner query does the joins; LEFT JOIN keeps association rows whose comment or
            ' user row is missing, with NULL in the joined columns.
            Dim _Select As String = ""
            _Select &= "SELECT A.*" & vbCrLf
            _Select &= ",C.Comment" & vbCrLf
            _Select &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            _Select &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            _Select &= "FROM CR_CommentNoteAssociation A " & vbCrLf
            _Select &= "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & vbCrLf
            _Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition start with AND, including the optional
            ' IsActive fragment, which may be empty.
            _Select &= "WHERE (1=1)" & vbCrLf
            _Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Select &= "AND (A.CR_Note_ID = @CR_Note_ID)" & vbCrLf
            _Select &= _IsActive & vbCrLf

            Dim _SqlQuery As String = ""
            ' Dirty reads are allowed, so rows written by uncommitted transactions, including this
            ' class's own Transaction_, can show up.
            _SqlQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SqlQuery &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ use the computed columns,
            ' such as InsertedBy_N or Comment, by name.
            _SqlQuery &= "(" & _Select & ")Q" & vbCrLf
            _SqlQuery &= "WHERE (1=1) " & vbCrLf
            ' Where_ is pasted in as raw SQL after WHERE (1=1), so it must be empty or start with
            ' AND, for example "AND (Q.IsActive = 1)".
            _SqlQuery &= Where_ & vbCrLf

            ' If SortFileds_ is Nothing, Trim throws, the generic catch records it and an empty
            ' table is returned; blank text falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                _SqlQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _SqlQuery &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            _SqlQuery &= vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = _SqlQuery
            With SqlCmd
                ' Company comes from the session, so a caller can never list another company's
                ' rows through this method.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Note_ID", CR_Note_ID_)
            End With
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Same filters and sort as Select_All but returns only RowID and SortIndex, which is all that
    ''' is needed to renumber a note's rows one by one with Update_SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal CR_Note_ID_ As Int64, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String _
            ) As DataTable

        Const MethodName_ As String = ClassFullName_ & "Select_RowIDs"

        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try
            Dim _IsActive As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    _IsActive = ""

                Case Enums.IsActive.OnlyActives
                    _IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.OnlyInactives
                    _IsActive = "and (A.IsActive=0)"

            End Select

            Dim _Select As String = ""
            ' Only RowID and SortIndex leave the inner query, so Where_ and SortFileds_ can refer
            ' to just these two columns.
            _Select &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            _Select &= "FROM CR_CommentNoteAssociation A " & vbCrLf
            _Select &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            _Select &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            _Select &= "WHERE (1=1)" & vbCrLf
            _Select &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _Select &= "AND (A.CR_Note_ID = @CR_Note_ID)" & vbCrLf
            _Select &= _IsActive & vbCrLf

            Dim _SqlQuery As String = ""
            _SqlQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            _SqlQuery &= "SELECT * FROM " & vbCrLf
            _SqlQuery &= "(" & _Select & ")Q" & vbCrLf
            _SqlQuery &= "WHERE (1=1) " & vbCrLf
            ' Raw SQL fragment, same rule as in Select_All: empty or starting with AND.
            _SqlQuery &= Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                _SqlQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                _SqlQuery &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            _SqlQuery &= vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = _SqlQuery
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Note_ID", CR_Note_ID_)
            End With
            DA.SelectCommand = SqlCmd
            DA.Fill(DS)

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If DS.Tables.Count = 0 Then Return New DataTable
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the next free SortIndex for a note, one more than the current highest; it reads with
    ''' its own connection, so its result does not reflect uncommitted inserts from Transaction_
    ''' unless the dirty read picks them up.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Note_ID_ As Int64) As Decimal

        Const MethodName_ As String = ClassFullName_ & "Get_New_SortIndex"

        Dim Res_ As Int64 = 1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            Dim SqlQuery_ As String = ""
            SqlQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Example: existing SortIndex values 1, 2 and 5 give 6; a note with no rows gives
            ' ISNULL(NULL,0)+1 = 1.
            SqlQuery_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            SqlQuery_ &= "FROM CR_CommentNoteAssociation A" & vbCrLf

            SqlQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlQuery_ &= "AND (A.CR_Note_ID = @CR_Note_ID)" & vbCrLf
            SqlQuery_ &= vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlQuery_
            With SqlCmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Note_ID", CR_Note_ID_)
            End With
            ' GetNumericValue is given 1 as its fallback, and Res_ also starts at 1, so a failed
            ' query yields 1 as well.
            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, 1))

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Res_ is Int64 and widens to Decimal on return, so any fractional part of a stored
        ' SortIndex maximum is dropped by CLng before adding to the result.
        Return Res_
    End Function

    ''' <summary>
    ''' Looks up which comment a row links to; -1 stands for no row found or a failed query.
    ''' </summary>
    Public Function Get_CR_Comment_ID(ByVal RowID_ As Int64) As Int64

        Const MethodName_ As String = ClassFullName_ & "Get_CR_Comment_ID"

        Dim Res_ As Int64 = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            Dim SqlQuery_ As String = ""
            SqlQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlQuery_ &= "SELECT A.CR_Comment_ID " & vbCrLf
            SqlQuery_ &= "FROM CR_CommentNoteAssociation A" & vbCrLf
            SqlQuery_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlQuery_ &= vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            ' Timeout is in seconds for SqlCommand, so the lookup may wait a long time before
            ' failing.
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlQuery_
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            ' GetNumericValue is given -1 as its fallback, matching the initial Res_, so a missing
            ' row yields -1.
            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, -1))

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Res_
    End Function
    ''' <summary>
    ''' Same lookup as Get_CR_Comment_ID but for the note side of the link, with -1 meaning no row
    ''' or a failed query.
    ''' </summary>
    Public Function Get_CR_Note_ID(ByVal RowID_ As Int64) As Int64

        Const MethodName_ As String = ClassFullName_ & "Get_CR_Note_ID"

        Dim Res_ As Int64 = -1
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlClient.SqlCommand
        Try

            Dim SqlQuery_ As String = ""
            SqlQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlQuery_ &= "SELECT A.CR_Note_ID " & vbCrLf
            SqlQuery_ &= "FROM CR_CommentNoteAssociation A" & vbCrLf
            SqlQuery_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlQuery_ &= vbCrLf

            Cn.Open()
            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SqlQuery_
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)
            Res_ = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SqlCmd.ExecuteScalar, -1))

        Catch SqlExp As SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = MethodName_
            End With
        Catch Exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = MethodName_
            End With
        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return Res_
    End Function

    ''' <summary>
    ''' Decides whether a row may be edited by checking that it exists and then asking CR_Comment
    ''' about the linked comment; the error text left in Err_ explains a False result.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        ' Clearing first makes sure any message shown below comes from this check and not from an
        ' earlier call.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID returns an empty table both when the row is missing and when the query
        ' fails, so either case gives the not-found message.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            Dim _CR_Comment_ID As Int64 = Get_CR_Comment_ID(RowID_)
            Dim ObjSection As New CR_Comment
            ' False is passed so the comment check only records its reason; this method alone
            ' decides whether to show the message.
            If ObjSection.CanEdit(_CR_Comment_ID, False) Then CanEdit = True
        End If

        ' The message is shown once, only when editing is refused and the caller asked for it.
        If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
    End Function

    ''' <summary>
    ''' Same flow as CanEdit but for deletion: the row must exist, and the linked comment's
    ''' CanDelete must allow it.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Dim _CR_Comment_ID As Int64 = Get_CR_Comment_ID(RowID_)
            Dim ObjSection As New CR_Comment
            ' Deletion of the link follows the rule for deleting the comment itself; any refusal
            ' reason stays in Err_ for the message below.
            If ObjSection.CanDelete(_CR_Comment_ID, False) Then CanDelete = True
        End If

        If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
    End Function

End Class
End Namespace
