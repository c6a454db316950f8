Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Security
''' <summary>
''' Manages rows that link a user (SC_UserInfo_ID) to an account-tree node (AC_AccountTree_ID).
''' Insert_ and Delete_ run on the caller's Connection and Transaction, while the read and check
''' methods open their own connection from PublicVariables.CnString. Most methods record errors in
''' PublicVariables.Err_ instead of throwing.
''' </summary>
Public Class SC_UserInfoRestrictedAccountTree
    ''' <summary>
    ''' Prefix joined with the method name to form Err_.ErrRutine, e.g. the class prefix followed by
    ''' "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfoRestrictedAccountTree."

    Public Const TableName_ As String = "SC_UserInfoRestrictedAccountTree"
    Public Const RowID As String = "RowID"
    Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
    Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
    'Other Fields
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
    ''' Set this, here or through the two-argument constructor, before calling Insert_ or Delete_.
    ''' Those commands run inside this transaction, so committing or rolling back is up to the
    ''' caller.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Me.Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlClient.SqlTransaction

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlClient.SqlConnection

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Adds one link row stamped with the current user and the local date and time. Returns True
    ''' once the command runs. After any error it returns False, and the details are in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Function Insert_(ByVal AC_AccountTree_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            ' RowID of the logged-in user, narrowed with CInt. A value outside the Integer range
            ' throws, is caught below, and makes Insert_ return False.
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' ColumnName and ColumnValue are paired by index (0 to 4 in both). A column added to
            ' one array must be added at the same position in the other.
            Dim ColumnName(4) As Object
            ColumnName(0) = AC_AccountTree_ID
            ColumnName(1) = SC_UserInfo_ID
            ColumnName(2) = InsertedBy
            ColumnName(3) = FDateInsert
            ColumnName(4) = FTimeInsert

            Dim ColumnValue(4) As Object
            ColumnValue(0) = AC_AccountTree_ID_
            ColumnValue(1) = SC_UserInfo_ID_
            ColumnValue(2) = InsertedBy_
            ColumnValue(3) = FDateInsert_
            ColumnValue(4) = FTimeInsert_

            SQL_ = SQL_Builder.Build_Insert_Command(TableName_, ColumnName, ColumnValue)


            ' The timeout is 300 seconds. Connection and Transaction come from the instance and
            ' are not opened or closed here, so the connection must already be open.
            SQL_.CommandTimeout = 300
            SQL_.Connection = Me.Connection_
            SQL_.Transaction = Me.Transaction_
            SQL_.ExecuteNonQuery()

            ReturnValue = True

        Catch ex_ As SqlClient.SqlException
            ' The SQL error text is kept, and the number joins the VB Err.Number and the
            ' SqlException ErrorCode as "number/code". Nothing is rethrown.
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            ' For other exceptions only the VB Err object is read, so ErrNumber holds a single
            ' number.
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            SQL_.Dispose()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Deletes the row with RowID_ inside the instance's transaction. Returns True only if at least
    ''' one row was removed, so an unknown id gives False without any entry in Err_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Dim ColumnName(0) As Object
            ColumnName(0) = RowID

            Dim ColumnValue(0) As Object
            ColumnValue(0) = RowID_

            ' The single name/value pair becomes the key condition of the delete.
            SQL_ = SQL_Builder.Build_Delete_Command(TableName_, ColumnName, ColumnValue)

            SQL_.Connection = Me.Connection_
            SQL_.Transaction = Me.Transaction_
            If SQL_.ExecuteNonQuery > 0 Then
                ReturnValue = True
            End If

        Catch ex_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            SQL_.Dispose()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Unlike the other methods in this class, errors are recorded in Err_ and then rethrown, so a
    ''' failure never returns a table.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DataSet_ As New DataSet
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Cn_.Open()
            SQL_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            SQL_.Connection = Cn_
            SQL_.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter.SelectCommand = SQL_
            DataAdapter.Fill(DataSet_)

        Catch ex_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            SQL_.Dispose()
            DataAdapter.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try
        ' Reached only on success. Returns the first table the adapter filled, which has no rows
        ' when the id is not found.
        Return DataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' True when at least one link row exists for this account-tree node and user. Any error leaves
    ''' the result False, and if IsShowMessage_ is set the denial message is shown too.
    ''' </summary>
    Public Function IsAccess_(ByVal AC_AccountTree_ID_ As Long, ByVal SC_UserInfo_ID_ As Long, Optional ByVal IsShowMessage_ As Boolean = False) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Dim sqlst As String = ""

            sqlst += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            sqlst += "SELECT COUNT(*) " & vbNewLine
            sqlst += "FROM SC_UserInfoRestrictedAccountTree A" & vbNewLine
            sqlst += "WHERE (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbNewLine
            sqlst += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
            sqlst += "" & vbNewLine

            Cn_.Open()
            SQL_.Connection = Cn_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandText = sqlst
            With SQL_
                .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            End With

            ' COUNT(*) is read through GetNumericValue with 0 as the fallback. A count of 2 gives
            ' True; 0 gives False.
            If CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, 0D), Long) > 0 Then
                ReturnValue = True
            End If

        Catch ex_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsAccess_"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsAccess_"
        Finally
            ' The command is released by dropping the reference instead of disposing it. The
            ' connection is still closed below.
            SQL_ = Nothing
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        ' The message appears only when the caller asks for it and the check failed, after the
        ' connection is closed.
        If IsShowMessage_ Then
            If Not ReturnValue Then
                Msg.Err("کاربر گرامی شما مجوز استفاده از این قسمت را ندارید", "عدم مجوز دسترسی")
            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' True when no other row holds the same user and account-tree pair. RowID_ excludes the row
    ''' being edited, so editing row 5 that already holds the pair finds no conflict, while a new
    ''' row passed with an id no row has conflicts with any existing copy.
    ''' </summary>
    Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
        Dim ReturnValue As Boolean = False
        Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Dim sqlst As String = ""

            sqlst += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            sqlst += "SELECT COUNT(*) " & vbNewLine
            sqlst += "FROM SC_UserInfoRestrictedAccountTree A" & vbNewLine
            sqlst += "WHERE (A.RowID <> @RowID)" & vbNewLine
            sqlst += "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
            sqlst += "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbNewLine
            sqlst += "" & vbNewLine

            Cn_.Open()
            SQL_.Connection = Cn_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandTimeout = 2000
            SQL_.CommandText = sqlst
            With SQL_
                .Parameters.AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Errors leave ReturnValue False, so a failed check reads as "not unique".
            If CType(WelmeviaValidation.Validating.GetNumericValue(SQL_.ExecuteScalar, 0D), Long) = 0 Then
                ReturnValue = True
            Else
                ReturnValue = False
            End If

        Catch ex_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Finally
            SQL_.Dispose()
            If Cn_.State = ConnectionState.Open Then
                Cn_.Close()
            End If
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Lists one user's links within the current financial year, sorted by account code. Each row
    ''' carries the user name and the account code and full name of the node. RowLevel_ = -1 means
    ''' all levels; any other value keeps only nodes at that level.
    ''' </summary>
    Public Function Select_All(ByVal SC_UserInfo_ID_ As Long, ByVal RowLevel_ As Integer, ByVal Where_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DT_ As New DataTable
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim SQL_ As New SqlClient.SqlCommand

        Try
            Dim Sel_ As String = ""

            Sel_ += "SELECT A.RowID" & vbNewLine
            Sel_ += ",UI.RowName AS SC_UserInfo_ID_N" & vbNewLine
            Sel_ += ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbNewLine
            Sel_ += ",AT.FullRowName AS AC_AccountTree_ID_N" & vbNewLine
            Sel_ += "FROM SC_UserInfoRestrictedAccountTree A" & vbNewLine
            ' The inner joins drop links whose user row or account-tree row does not exist.
            Sel_ += "INNER JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbNewLine
            Sel_ += "INNER JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbNewLine

            Sel_ += "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbNewLine
            Sel_ += "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbNewLine
            ' @RowLevel is still bound below when this condition is left out. SQL Server accepts a
            ' parameter that the query text does not use.
            If RowLevel_ <> -1 Then
                Sel_ += "AND (AT.RowLevel = @RowLevel)" & vbNewLine
            End If
            Sel_ += "" & vbNewLine


            Dim SqlStatement_ As String = ""

            SqlStatement_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbNewLine
            SqlStatement_ += "SELECT * FROM " & vbNewLine
            SqlStatement_ += "(" & Sel_ & ")Q" & vbNewLine
            SqlStatement_ += "WHERE (1=1) " & vbNewLine
            ' Where_ is raw SQL applied to the derived table Q, so it can use only Q's columns
            ' (RowID, SC_UserInfo_ID_N, AC_AccountTree_ID_C, AC_AccountTree_ID_N). It must be
            ' empty or start with a connective such as AND.
            SqlStatement_ += "" & Where_ & "" & vbNewLine
            SqlStatement_ += "ORDER BY AC_AccountTree_ID_C ASC" + vbNewLine

            CN_.Open()
            SQL_.Connection = CN_
            SQL_.CommandType = CommandType.Text
            SQL_.CommandTimeout = 2000
            SQL_.CommandText = SqlStatement_
            With SQL_
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                ' The financial year comes from session state, not from a parameter, so the
                ' results follow whichever year is currently selected.
                .Parameters.AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@RowLevel", RowLevel_)
            End With

            DA_.SelectCommand = SQL_
            DA_.Fill(DS_)

            DT_ = DS_.Tables(0)

        Catch ex_ As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = ex_.Message
            PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex_.ErrorCode)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = CStr(Err.Number)
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            SQL_.Dispose()
            DA_.Dispose()
            DS_.Dispose()
            If CN_.State = ConnectionState.Open Then
                CN_.Close()
            End If
        End Try

        ' After any error this is the empty DataTable created at the start, with no columns, and
        ' Err_ holds the details.
        Return DT_
    End Function


End Class
End Namespace
