Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Imports ERP_Common.Enums

Imports WelmeviaLibrary.WelmeviaValidation


Namespace CRM

    ''' <summary>
    ''' Stores and reads the rows that link a comment to a deal. All rows are scoped to the current
    ''' company, and each carries a sort order and audit stamps. The insert, update and delete
    ''' methods run on the Connection and Transaction the caller supplies, so they can join a larger
    ''' unit of work. The read methods each open and close their own connection from
    ''' PublicVariables.CnString. No method lets an exception escape: failures are written to
    ''' PublicVariables.Err_, and the method returns False, an empty DataTable, or a fallback
    ''' number. CanEdit and CanDelete check that the link row exists, then pass the decision to
    ''' CR_Comment for the linked comment.
    ''' </summary>
    Public Class CR_CommentDealAssociation

        ''' <summary>
        ''' Prefix for ErrRutine. Each catch block appends its routine name, giving for example
        ''' "ERP_DatabaseLayer.CRM.CR_CommentDealAssociation.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = _
            "ERP_DatabaseLayer.CRM.CR_CommentDealAssociation."

        Public Const TableName_ As String = _
            "CR_CommentDealAssociation"

        ''' <summary>
        ''' These constants serve both as SQL column names and, with "@" in front, as parameter
        ''' names. Renaming one changes the SQL text and the parameter binding together.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Comment_ID As String = "CR_Comment_ID"
        Public Const CR_Deal_ID As String = "CR_Deal_ID"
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

        ''' <summary>
        ''' Only Insert_, Update_, Update_SortIndex and Delete_ use these two fields. Every read
        ''' method ignores them and opens its own connection.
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
        ''' Use this constructor for writes that must belong to the caller's open transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub


        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. Reads work as they are, but Connection
        ''' (and Transaction, if one is open) must be set before any write method is called.
        ''' </summary>
        Public Sub New()


        End Sub


        ''' <summary>
        ''' Adds one link row. The row is stamped with the current company, the current user, and
        ''' the insert date and time. IsActive, UpdatedBy, the server timestamps and
        ''' RowUpdateVersion are not in the column list.
        ''' </summary>
        Public Overloads Function Insert_(ByVal CR_Comment_ID_ As Long, ByVal CR_Deal_ID_ As Long, _
                                      ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, _
                                      ByVal UniqueIdentifierValue_ As String _
                                      ) As Boolean

            Dim Result_ As Boolean = False

            ' The builder call at 101 replaces this command. Finally disposes whichever command
            ' Sql_ refers to when the Try block ends.
            Dim Sql_ As New SqlCommand

            Try

                ' Company and user come from global session state, not from parameters, so each
                ' inserted row belongs to whoever is logged in.
                Dim CurrentCompanyId_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim CurrentUserId_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The date and time are stored as formatted strings built on the client, not as
                ' server values.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' ColumnsName_ and Values_ are paired by position: the nth name receives the nth
                ' value. Both arrays must keep the same length and order.
                Dim ColumnsName_ As Object() = {GN_Company_ID, CR_Comment_ID, CR_Deal_ID, SortIndex, _
                                                RowDesc, _
                                                InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim Values_ As Object() = {CurrentCompanyId_, CR_Comment_ID_, CR_Deal_ID_, SortIndex_, _
                                           RowDesc_, _
                                           CurrentUserId_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                Sql_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsName_, Values_)
                Sql_.Connection = Connection_
                Sql_.Transaction = Transaction_
                ' The affected-row count is ignored. The method returns True whenever execution
                ' does not throw.
                Sql_.ExecuteNonQuery()

                Result_ = True

            Catch _SqlExc As SqlException

                ' Because nothing is rethrown, a caller that gets False must read
                ' PublicVariables.Err_ for the reason. The number is recorded as
                ' "Err.Number/ErrorCode".
                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                Sql_.Dispose()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Updates IsActive, SortIndex and RowDesc of one row by RowID, together with the update
        ''' audit fields. Company and the linked IDs are left unchanged.
        ''' </summary>
        Public Overloads Function Update_(ByVal RowID_ As Long, _
                                  ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean _
                                 ) As Boolean

            Dim Result_ As Boolean = False

            Dim Sql_ As New SqlCommand

            Try
                Dim CurrentUserId_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' The next two values carry the <<Sql_Keyword>> prefix and hold SQL expressions
                ' (GETDATE() and RowUpdateVersion + 1) rather than literal data. The version
                ' column therefore goes up by one on each update, for example from 4 to 5.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "

                Dim ColumnsName_ As Object() = _
                                          {IsActive, SortIndex, RowDesc, _
                                           UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim Values_ As Object() = _
                                          {IsActive_, SortIndex_, RowDesc_, _
                                           CurrentUserId_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The where clause names @RowID, but the builder never sees RowID_. The
                ' AddWithValue at 161 must use exactly the same parameter name.
                Sql_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, Values_, "(" & RowID & " = @" & RowID & ")")

                Sql_.Connection = Connection_
                Sql_.Transaction = Transaction_
                Sql_.Parameters.AddWithValue("@" & CR_CommentDealAssociation.RowID, RowID_)
                Sql_.ExecuteNonQuery()

                ' Returns True even when no row has that RowID, because the affected-row count is
                ' not checked here.
                Result_ = True

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                Sql_.Dispose()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Changes only SortIndex. No audit fields are touched and RowUpdateVersion does not move.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                  ByVal SortIndex_ As Decimal _
                                 ) As Boolean

            Dim Result_ As Boolean = False

            Dim Sql_ As New SqlCommand

            Try

                Dim ColumnsName_ As Object() = _
                                          {SortIndex}

                Dim Values_ As Object() = _
                                          {SortIndex_}

                Sql_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName_, Values_, "(" & RowID & " = @" & RowID & ")")

                Sql_.Connection = Connection_
                Sql_.Transaction = Transaction_
                Sql_.Parameters.AddWithValue("@" & CR_CommentDealAssociation.RowID, RowID_)

                ' Unlike Update_ and Delete_, success here requires at least one affected row. A
                ' RowID that does not exist returns False and leaves Err_ unchanged.
                If Sql_.ExecuteNonQuery() > 0 Then
                    Result_ = True
                End If

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With

            Finally
                Sql_.Dispose()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Builds a delete matched on RowID alone. The method returns True even if no row with that
        ''' ID existed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim Result_ As Boolean = False

            Dim Sql_ As New SqlCommand

            Try

                Dim ColumnsName_ As Object() = {RowID}
                Dim Values_ As Object() = {RowID_}

                Sql_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsName_, Values_)
                Sql_.Connection = Connection_
                Sql_.Transaction = Transaction_
                Sql_.ExecuteNonQuery()

                Result_ = True

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Finally
                Sql_.Dispose()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Reads one row by RowID with no company filter. CanEdit and CanDelete use it as an
        ''' existence test: zero rows means the row was not found.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try
                Cn_.Open()

                Sql_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                Sql_.Connection = Cn_
                Sql_.Parameters.AddWithValue("@" & CR_CommentDealAssociation.RowID, RowID_)

                Da_.SelectCommand = Sql_
                Da_.Fill(Ds_)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With

            Finally
                Sql_.Dispose()
                Da_.Dispose()

                ' The state is checked because Open itself may be what threw.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            ' When the Fill never ran, the DataSet holds no tables. An empty DataTable is returned
            ' instead of Nothing, so callers can always read Rows.Count.
            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)

        End Function


        ''' <summary>
        ''' Lists the link rows of one deal in the current company. Each row also carries the
        ''' comment text and the names of the inserting and updating users. Where_ is appended as
        ''' raw SQL after "WHERE (1=1)", so it must start with AND and name columns of the derived
        ''' table Q. SortFileds_ replaces the default ordering by SortIndex.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal CR_Deal_ID_ As Long, _
                                   ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try

                Dim IsActive_Str_ As String = ""
                ' _First applies no filter, Active keeps IsActive=1 rows and DeActive keeps
                ' IsActive=0 rows. Any other value leaves the filter empty.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._First
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActive_Str_ = "and (A." & IsActive & "=1)"
                    Case ERP_Common.Enums.IsActive.DeActive
                        IsActive_Str_ = "and (A." & IsActive & "=0)"
                End Select

                Dim InnerSql As String = ""

                ' LEFT JOINs keep a link row even when its comment or user record is missing.
                ' Comment, InsertedBy_N and UpdatedBy_N are then NULL.
                InnerSql &= "SELECT A.*" & vbCrLf
                InnerSql &= ",C.Comment" & vbCrLf

                InnerSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                InnerSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                InnerSql &= "FROM " & TableName_ & " A " & vbCrLf
                InnerSql &= "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & vbCrLf
                InnerSql &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
                InnerSql &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf

                ' Starting with WHERE (1=1) lets every following condition begin with AND,
                ' including an empty IsActive_Str_ or an empty Where_.
                InnerSql &= "WHERE (1=1)" & vbCrLf
                InnerSql &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                InnerSql &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & vbCrLf
                InnerSql &= IsActive_Str_ & vbCrLf

                Dim Sql As String = ""
                ' READ UNCOMMITTED makes this read skip waiting on other transactions' locks, at
                ' the price of possibly seeing changes that are not yet committed.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ and ORDER BY use the computed
                ' aliases, such as InsertedBy_N or Comment.
                Sql &= "(" & InnerSql & ")Q" & vbCrLf
                Sql &= "WHERE (1=1) " & vbCrLf

                Sql &= Where_ & vbCrLf

                ' An empty or whitespace SortFileds_ falls back to SortIndex ASC. Nothing here
                ' throws NullReferenceException, which lands in the catch and yields an empty
                ' table.
                If SortFileds_.Trim.Length > 0 Then
                    Sql &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sql &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                Sql &= vbCrLf

                Cn_.Open()
                Sql_.Connection = Cn_
                Sql_.CommandType = CommandType.Text
                Sql_.CommandText = Sql

                With Sql_
                    ' The company filter always comes from the session, so a deal ID from another
                    ' company returns no rows.
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                Da_.SelectCommand = Sql_
                Da_.Fill(Ds_)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With


            Finally
                Sql_.Dispose()
                Da_.Dispose()

                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)

        End Function


        ''' <summary>
        ''' این سابروتین آی دی ردیف هایی را برمی گرداند که در این گرید واقع شده اند
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal CR_Deal_ID_ As Long, _
                                                           ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            ' Applies the same company, deal and IsActive filters as Select_All, but Q exposes
            ' only RowID and SortIndex. Where_ and SortFileds_ may therefore reference only those
            ' two columns. For example, a Where_ that works in Select_All by naming Comment fails
            ' here and returns an empty table. Each returned RowID can be given a new SortIndex in
            ' row order through Update_SortIndex.
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try

                Dim IsActive_Str_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive._First
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActive_Str_ = "and (A." & IsActive & "=1)"
                    Case ERP_Common.Enums.IsActive.DeActive
                        IsActive_Str_ = "and (A." & IsActive & "=0)"
                End Select

                Dim InnerSql As String = ""
                ' The user joins below add no selected columns. The result is ordered the same way
                ' as Select_All, given the same arguments.
                InnerSql &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                InnerSql &= "FROM " & TableName_ & " A " & vbCrLf
                InnerSql &= "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
                InnerSql &= "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf

                InnerSql &= "WHERE (1=1)" & vbCrLf
                InnerSql &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
                InnerSql &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & vbCrLf
                InnerSql &= IsActive_Str_ & vbCrLf

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT * FROM " & vbCrLf
                Sql &= "(" & InnerSql & ")Q" & vbCrLf
                Sql &= "WHERE (1=1) " & vbCrLf

                Sql &= Where_ & vbCrLf

                If SortFileds_.Trim.Length > 0 Then
                    Sql &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sql &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                Sql &= vbCrLf

                Cn_.Open()
                Sql_.Connection = Cn_
                Sql_.CommandType = CommandType.Text
                Sql_.CommandText = Sql

                With Sql_
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                Da_.SelectCommand = Sql_
                Da_.Fill(Ds_)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With


            Finally
                Sql_.Dispose()
                Da_.Dispose()

                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)

        End Function


        ''' <summary>
        ''' Returns one more than the highest SortIndex for this deal in the current company. A deal
        ''' with no rows gets ISNULL(MAX,0)+1 = 1. Existing values 1, 2 and 5 give 6.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Deal_ID_ As Long) As Decimal

            ' Result_ is a Long, so the Decimal from SQL is converted to a whole number. A maximum
            ' of 2.25 gives 3.25, which becomes 3. If the query fails, Result_ keeps 1.
            Dim Result_ As Long = 1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & vbCrLf
                Sql &= "FROM " & TableName_ & " A" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf
                Sql &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & vbCrLf
                Sql &= vbCrLf

                Cn_.Open()
                Sql_.Connection = Cn_
                Sql_.CommandType = CommandType.Text
                Sql_.CommandText = Sql

                With Sql_
                    .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                ' 1 is passed to GetNumericValue as the fallback when the scalar is not numeric.
                Result_ = CType(Validating.GetNumericValue(Sql_.ExecuteScalar, 1D), Long)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With

            Finally
                ' This method and the two ID getters below clear the command reference instead of
                ' calling Dispose. Only the connection is closed.
                Sql_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Returns the comment ID of one link row, looked up by RowID with no company filter.
        ''' Returns -1 when the row does not exist or the query fails.
        ''' </summary>
        Public Function Get_CR_Comment_ID(ByVal RowID_ As Long) As Long

            Dim Result_ As Long = -1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT A." & CR_Comment_ID & " " & vbCrLf
                Sql &= "FROM " & TableName_ & " A" & vbCrLf
                Sql &= "WHERE (A." & CR_CommentDealAssociation.RowID & " = @" & RowID & ")" & vbCrLf
                Sql &= vbCrLf

                Cn_.Open()
                Sql_.Connection = Cn_
                ' SqlCommand.CommandTimeout is measured in seconds, so this allows 2000 seconds.
                Sql_.CommandTimeout = 2000
                Sql_.CommandType = CommandType.Text
                Sql_.CommandText = Sql
                Sql_.Parameters.AddWithValue("@" & RowID, RowID_)

                Result_ = CType(Validating.GetNumericValue(Sql_.ExecuteScalar, -1D), Long)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Comment_ID"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Comment_ID"
                End With

            Finally
                Sql_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Same lookup as Get_CR_Comment_ID but returns the deal ID, with -1 meaning not found or
        ''' failed.
        ''' </summary>
        Public Function Get_CR_Deal_ID(ByVal RowID_ As Long) As Long

            Dim Result_ As Long = -1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Sql_ As New SqlCommand

            Try

                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT A." & CR_Deal_ID & " " & vbCrLf
                Sql &= "FROM " & TableName_ & " A" & vbCrLf
                Sql &= "WHERE (A." & CR_CommentDealAssociation.RowID & " = @" & RowID & ")" & vbCrLf
                Sql &= vbCrLf

                Cn_.Open()
                Sql_.Connection = Cn_
                Sql_.CommandTimeout = 2000
                Sql_.CommandType = CommandType.Text
                Sql_.CommandText = Sql
                Sql_.Parameters.AddWithValue("@" & RowID, RowID_)

                Result_ = CType(Validating.GetNumericValue(Sql_.ExecuteScalar, -1D), Long)

            Catch _SqlExc As SqlException

                With PublicVariables.Err_
                    .ErrDesc = _SqlExc.Message
                    .ErrNumber = Err.Number & "/" & _SqlExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
                End With

            Catch _Exc As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
                End With

            Finally
                Sql_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try

            Return Result_

        End Function


        ''' <summary>
        ''' Clears Err_ first so that any message left afterwards belongs to this check. Permission
        ''' to edit the link follows permission to edit its comment: CR_Comment.CanEdit is called
        ''' with its own message display off. Any resulting error is shown at most once, at 707.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()

            ' A failed query also returns zero rows, so it takes this branch. The not-found
            ' message then replaces whatever error the query recorded.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

            Else

                Dim CR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)

                Dim ManyBL As New CR_Comment
                If ManyBL.CanEdit(CR_Comment_ID_, False) = True Then
                    Result_ = True
                End If

            End If

            ' Err_ at this point holds either the not-found text or whatever CR_Comment.CanEdit
            ' recorded when it refused.
            If Result_ = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Result_

        End Function


        ''' <summary>
        ''' Mirrors CanEdit. Deleting a link is allowed only when the row exists and
        ''' CR_Comment.CanDelete allows deleting its comment.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            Else

                Dim CR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)

                Dim ManyBL As New CR_Comment
                If ManyBL.CanDelete(CR_Comment_ID_, False) = True Then
                    Result_ = True
                End If

            End If

            ' Err_ is shown only on refusal and only when the caller asks for it. With
            ' IsShowErrMsg_ False, the caller must read Err_ itself.
            If Result_ = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Result_

        End Function

    End Class

End Namespace
