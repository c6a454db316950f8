Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common
Imports ERP_Common.PublicVariables
Namespace Security
''' <summary>
''' Stores and reads the rows that link a user to a financial year, keyed by RowID, and enforces one
''' link per user and year only through IsUnique_UserInfo_ID. Insert_ and Delete_ run on the
''' Connection and Transaction that the caller supplies, so the caller opens, commits or rolls back
''' around them. The select, uniqueness and lookup methods ignore those members and each opens and
''' closes its own connection from PublicVariables.CnString, so they cannot see uncommitted work
''' unless the query is READ UNCOMMITTED. Each method catches exceptions, writes the message, number
''' and routine name into Err_, and returns a default: False, an empty DataTable or -1.
''' </summary>
Public Class SC_UserInfoFinancialYear

#Region "Constructors"

    ''' <summary>
    ''' Keeps the caller's transaction and connection; only Insert_ and Delete_ use them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Connection and Transaction stay Nothing here, so they must be set through the properties
    ''' before Insert_ or Delete_ is called.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Members"
    ''' <summary>
    ''' Joined with a method name to fill Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.Security.SC_UserInfoFinancialYear.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfoFinancialYear."
    ''' <summary>
    ''' The column constants below are the names passed to the SQL builder, so each must match the
    ''' table's column exactly.
    ''' </summary>
    Public Const TableName_ As String = "SC_UserInfoFinancialYear"
    Public Const RowID As String = "RowID"
    Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
    Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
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

    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property


    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

#End Region

#Region "Insert"
    ''' <summary>
    ''' Returns True once ExecuteNonQuery completes without an exception; it does not check the
    ''' affected row count or duplicates, so call IsUnique_UserInfo_ID(0, year, user) first to avoid
    ''' a second link for the same pair.
    ''' </summary>
    Public Function Insert_(ByVal AC_FinancialYear_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
        Dim Retrieve_Boolean As Boolean = False
        Dim Com As SqlCommand = Nothing
        Try
            ' The audit fields come from the signed-in user and the Farsi date and the time when
            ' this call runs, not from the parameters.
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID

            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Arr_ and Vall_ are parallel: the column at index i gets the value at index i, so
            ' reordering one without the other writes values to the wrong columns.
            Dim Arr_() As Object = {SC_UserInfo_ID, AC_FinancialYear_ID, InsertedBy, FDateInsert, FTimeInsert}
            Dim Vall_() As Object = {SC_UserInfo_ID_, AC_FinancialYear_ID_, InsertedBy_, FDateInsert_, FTimeInsert_}
            Com = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Arr_, Vall_)
            Com.Connection = Connection_
            Com.Transaction = Transaction_

            Com.ExecuteNonQuery()
            Retrieve_Boolean = True

        Catch ex As SqlClient.SqlException
            ' For SQL errors the number combines the VB Err.Number and the provider ErrorCode,
            ' e.g. "5 / -2146232060".
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & " / " & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Com starts as Nothing, so the guard covers a builder that threw before a command
            ' existed.
            If Com IsNot Nothing Then Com.Dispose()
        End Try
        Return Retrieve_Boolean
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Returns True only when at least one row was removed; an unknown RowID gives False without
    ''' any Err_ entry, unlike a failure.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Retrieve_Boolean As Boolean = False
        ' Created up front so the Finally block always has an object to dispose, even if the
        ' builder throws.
        Dim Com As New SqlCommand
        Try
            Dim Arr_() As Object = {RowID}
            Dim Vall_() As Object = {RowID_}

            Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Arr_, Vall_)
            Com.Connection = Connection_
            Com.Transaction = Transaction_

            If Com.ExecuteNonQuery > 0 Then
                Retrieve_Boolean = True
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Com.Dispose()
        End Try
        Return Retrieve_Boolean
    End Function
#End Region

#Region "Select By ..."

    ''' <summary>
    ''' Returns an empty table both when no row has this RowID and when the query fails; only Err_
    ''' tells the two cases apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlDataAdapter()
        Dim Conn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Conn_.Open()

            ' The "@RowID" placeholder in the where text must match the parameter name added
            ' below.
            Cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Cmd_.Connection = Conn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cmd_
            Da_.Fill(Dt_)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Conn_.State = ConnectionState.Open Then Conn_.Close()
        End Try
        Return Dt_
    End Function

#End Region

#Region "Select All"
    Public Function Select_All(ByVal SC_UserInfo_ID_ As Long,
                               ByVal Where_ As String) As DataTable
        Dim Dt_ As New DataTable
        Dim Da_ As New SqlDataAdapter()
        Dim Conn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim SqlQr As String = ""
            ' The inner query adds display names for the user, the year and both audit users
            ' beside every table column.
            SqlQr &= "SELECT A.*" + vbCrLf
            SqlQr &= ",UI.RowName AS SC_UserInfo_ID_N" + vbCrLf
            SqlQr &= ",UI.UserLoginName" + vbCrLf
            SqlQr &= ",FY.RowName AS AC_FinancialYear_ID_N" + vbCrLf
            SqlQr &= ",U1.RowName AS InsertedBy_N" + vbCrLf
            SqlQr &= ",U2.RowName AS UpdatedBy_N" + vbCrLf
            SqlQr &= "FROM SC_UserInfoFinancialYear A " + vbCrLf
            ' LEFT JOINs keep a link row even when the referenced user or year row is missing; the
            ' matching *_N column is then NULL.
            SqlQr &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" + vbCrLf
            SqlQr &= "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" + vbCrLf
            SqlQr &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + vbCrLf
            SqlQr &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + vbCrLf
            SqlQr &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" + vbCrLf


            Dim SqlTx As String = ""
            ' READ UNCOMMITTED lets this read see rows other sessions have not committed yet,
            ' including rows inserted by Insert_ in a transaction still open.
            SqlTx &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlTx &= "SELECT * FROM " + vbCrLf
            ' Wrapping the query as Q lets Where_ filter on the computed aliases, e.g. Where_ =
            ' "AND AC_FinancialYear_ID_N IS NOT NULL".
            SqlTx &= "(" + SqlQr + ")Q" + vbCrLf
            ' WHERE (1=1) means Where_ must be empty or begin with AND/OR.
            SqlTx &= "WHERE (1=1) " + vbCrLf
            SqlTx &= Where_ + vbCrLf
            SqlTx += vbCrLf

            Conn_.Open()

            Cmd_.Connection = Conn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = SqlTx
            Cmd_.Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)

            Da_.SelectCommand = Cmd_
            Da_.Fill(Dt_)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Conn_.State = ConnectionState.Open Then Conn_.Close()
        End Try
        Return Dt_
    End Function

#End Region

#Region "Is Unique"
    ''' <summary>
    ''' Parameter order is RowID, year, user. A row counts as a duplicate when it has the same user
    ''' and year but a different RowID. Example: if row 5 links user 3 to year 2, then (5, 2, 3)
    ''' gives a count of 0 and True, so row 5 can be saved over itself, and (0, 2, 3) gives 1 and
    ''' False. A failed query also returns False.
    ''' </summary>
    Public Function IsUnique_UserInfo_ID(ByVal RowID_ As Long, ByVal AC_FinancialYear_ID_ As Long, ByVal SC_UserInfo_ID_ As Long) As Boolean
        Dim Retrieve_Boolean As Boolean = False
        Dim Conn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try

            Dim SqlTx As String = ""
            SqlTx &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            SqlTx &= "SELECT COUNT(*) " + vbCrLf
            SqlTx &= "FROM SC_UserInfoFinancialYear A" + vbCrLf
            SqlTx &= "WHERE (A.RowID <> @RowID)" + vbCrLf
            SqlTx &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" + vbCrLf
            SqlTx &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
            SqlTx &= "" + vbCrLf

            Conn_.Open()
            Cmd_.Connection = Conn_
            Cmd_.CommandType = CommandType.Text
            ' The timeout is in seconds, so this query may run up to 2000 seconds.
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandText = SqlTx
            With Cmd_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Only a count of exactly 0 makes the pair unique.
            If Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar(), 0)) = 0 Then
                Retrieve_Boolean = True
            Else
                Retrieve_Boolean = False
            End If
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
        Finally
            Cmd_.Dispose()
            If Conn_.State = ConnectionState.Open Then
                Conn_.Close()
            End If
        End Try
        Return Retrieve_Boolean
    End Function

#End Region

#Region "Get RowID"
    ''' <summary>
    ''' Parameter order is year then user. Returns the RowID of a link for this pair, or -1 when
    ''' none exists or the query fails.
    ''' </summary>
    Public Function Get_RowID(ByVal AC_FinancialYear_ID_ As Long,
                              ByVal SC_UserInfo_ID_ As Long) As Long
        Dim RowID_ As Long = -1
        Dim Conn_ As New SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New SqlCommand
        Try
            Dim SqlTx As String = ""
            SqlTx &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + vbCrLf
            ' TOP 1 has no ORDER BY, so if duplicates exist, which RowID comes back is not
            ' defined.
            SqlTx &= "SELECT TOP 1 A.RowID " + vbCrLf
            SqlTx &= "FROM SC_UserInfoFinancialYear A" + vbCrLf
            SqlTx &= "WHERE (1 = 1)" + vbCrLf
            SqlTx &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" + vbCrLf
            SqlTx &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" + vbCrLf
            SqlTx &= "" + vbCrLf

            Conn_.Open()
            Cmd_.Connection = Conn_
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandText = SqlTx
            With Cmd_
                .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            End With

            ' ExecuteScalar gives no value when no row matches; the helper's default of -1 is what
            ' the caller then receives.
            RowID_ = Convert.ToInt64(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd_.ExecuteScalar, -1))

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_RowID"
        Finally
            Cmd_ = Nothing
            If Conn_.State = ConnectionState.Open Then
                Conn_.Close()
            End If
        End Try
        Return RowID_
    End Function

#End Region

End Class
End Namespace
