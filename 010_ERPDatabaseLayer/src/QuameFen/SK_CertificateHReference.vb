Imports System.Math
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace QuameFen
''' <summary>
''' Provides insert, update, delete and read access to the SK_CertificateHReference table, with each
''' row tied to a certificate header and to the current company. Insert_, Update_ and Delete_ run on
''' the Connection and Transaction held by the instance, so the caller owns the commit or rollback;
''' the select methods open and close their own connection from CnString and run outside that
''' transaction. Every method records failures in the shared Err_ object under ClassFullName_ plus
''' its own name. The write methods swallow exceptions and return False, while the selects rethrow.
''' CanEdit and CanDelete only check, through Select_By_RowID, that the row exists.
''' </summary>
Public Class SK_CertificateHReference

    ''' <summary>
    ''' The trailing dot lets a method name be appended directly to form the routine path stored in
    ''' Err_.ErrRutine.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_CertificateHReference."

#Region "Constructor"

    ''' <summary>
    ''' Column names of the table, passed to the SQL builders as identifiers; the insert and update
    ''' name arrays are built from these constants.
    ''' </summary>
    Public Const TableName_ As String = "SK_CertificateHReference"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SK_CertificateH_ID As String = "SK_CertificateH_ID"
    Public Const Reference As String = "Reference"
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
    ''' Used only by the three write methods; both stay Nothing after the parameterless constructor
    ''' until the properties are assigned.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return (Transaction_)
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlConnection
        Get
            Return (Connection_)
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' A write method called without a connection fails inside ExecuteNonQuery, and that failure
    ''' ends up as a False return with the details in Err_.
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
    ''' Company and inserting user come from the session globals, not from parameters, and the Farsi
    ''' date and formatted time are stamped here. RowID, IsActive and the server-time and version
    ''' columns are not in the column list, so the table supplies their values. Returns True
    ''' whenever the command runs without an exception; the affected row count is not checked.
    ''' </summary>
    Public Function Insert_(ByVal SK_CertificateH_ID_ As Int64, _
                    ByVal Reference_ As String, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String _
                    ) As Boolean

        Dim Result_ As Boolean = False

        Dim MyCms As New SqlCommand
        Try
            Dim iGN_Company_ID As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim iInsertedBy As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime


            ' The name array and the value array are matched by position, so the two arrays must
            ' stay in the same order and have the same length.
            MyCms = Build_Insert_Command(TableName_, _
                        New Object() {GN_Company_ID, SK_CertificateH_ID, Reference, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                        New Object() {iGN_Company_ID, SK_CertificateH_ID_, Reference_, RowDesc_, iInsertedBy, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})

            MyCms.Connection = Connection_
            MyCms.Transaction = Transaction_
            MyCms.ExecuteNonQuery()

            Result_ = True


        Catch sqlExc As SqlException
            ' The VB error number and the SqlException ErrorCode are joined with a slash, for
            ' example "5/-2146232060". The exception is not rethrown, so callers must read Err_
            ' when the result is False.
            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            MyCms.Dispose()
        End Try
        Return Result_
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Only Reference and RowDesc are changed, along with the audit columns. The row is located by
    ''' RowID alone, so IsActive and the company column are never touched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, _
                    ByVal Reference_ As String, _
                    ByVal RowDesc_ As String _
                    ) As Boolean

        Dim Result_ As Boolean = False
        Dim MyCms As New SqlCommand
        Try

            Dim iUpdatedBy As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime
            ' The marker prefix makes these two values SQL expressions rather than text, so the
            ' server clock is used and the version is incremented in place, for example from 3 to
            ' 4.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            MyCms = Build_Update_Command(TableName_, _
                        New Object() {Reference, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
                        New Object() {Reference_, RowDesc_, iUpdatedBy, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}, "(" & RowID & " = @" & RowID & ")")

            MyCms.Connection = Connection_
            MyCms.Transaction = Transaction_
            ' Added by hand because the builder only receives the set-column values, and the where
            ' text refers to @RowID; the name must match the "@" & RowID used in that text.
            MyCms.Parameters.AddWithValue("@RowID", RowID_)
            ' An unknown RowID affects no rows and returns False without writing anything to Err_.
            If MyCms.ExecuteNonQuery() > 0 Then Result_ = True

        Catch sqlExc As SqlException
            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            MyCms.Dispose()
        End Try
        Return Result_
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Physically removes the row, matched only on RowID. The result is returned through the
    ''' function-name variable, which starts as False.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64 _
        ) As Boolean
        Delete_ = False

        Dim MyCms As New SqlCommand
        Try
            MyCms = Build_Delete_Command(TableName_, New Object() {RowID}, New Object() {RowID_})
            MyCms.Connection = Connection_
            MyCms.Transaction = Transaction_


            If MyCms.ExecuteNonQuery > 0 Then Delete_ = True


        Catch sqlExc As SqlException
            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            MyCms.Dispose()
        End Try
    End Function

#End Region

#Region "Select"

    '--------------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Int64 _
                                    ) As DataTable
        ' Runs on a fresh connection with no company filter and returns the first result table,
        ' which is empty when the RowID does not exist. Errors are logged to Err_ and then
        ' rethrown, so the Return is reached only on success.
        Dim Adp_ As New SqlDataAdapter
        Dim Cnn_ As New SqlConnection(CnString)
        Dim Cms_ As New SqlCommand
        Dim Ds_ As New DataSet
        Try
            Cnn_.Open()
            Cms_ = Build_SelectAll_Command(TableName_, _
                        "RowID = @RowID")
            Cms_.Connection = Cnn_
            Cms_.Parameters.AddWithValue("@RowID", RowID_)
            Adp_.SelectCommand = (Cms_)
            Adp_.Fill(Ds_)

        Catch sqlExc As SqlException
            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cms_.Dispose()
            Adp_.Dispose()
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function
    '--------------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                                ByVal SK_CertificateH_ID_ As Int64, _
                                ByVal Where_ As String) As DataTable
        ' Always filters on the session company and on the given certificate header. IsActive_
        ' adds an optional status filter. Where_ is appended as raw SQL text, so it must be empty
        ' or begin with AND, for example "AND InsertedBy_N = @x"; any parameter it names is not
        ' added here.
        Dim Adp_ As New SqlDataAdapter
        Dim Cnn_ As New SqlConnection(CnString)
        Dim Cms_ As New SqlCommand
        Dim Ds_ As New DataSet
        Try
            Dim IsActive_Where_ As String = ""
            ' A value that matches none of the three cases leaves the filter empty, which behaves
            ' like ALL.
            Select Case IsActive_
                Case Enums.IsActive.ALL
                    IsActive_Where_ = ""
                Case Enums.IsActive.Active
                    IsActive_Where_ = "and (A.IsActive=1)"
                Case Enums.IsActive.Passive
                    IsActive_Where_ = "and (A.IsActive=0)"
            End Select

            Dim MainSelect_ As String = ""
            MainSelect_ &= "SELECT A.*" & vbCrLf
            MainSelect_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            MainSelect_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            MainSelect_ &= "FROM SK_CertificateHReference A " & vbCrLf
            ' LEFT JOIN keeps rows whose user id has no SC_UserInfo match; the matching _N column
            ' is then NULL.
            MainSelect_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            MainSelect_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            MainSelect_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MainSelect_ &= IsActive_Where_ & vbCrLf
            MainSelect_ &= "AND (A.SK_CertificateH_ID = @SK_CertificateH_ID)" & vbCrLf
            MainSelect_ &= "" & vbCrLf

            Dim SqlStr_ As String = ""
            ' The read does not wait on locks held by other transactions, so it can return rows
            ' that were never committed.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query in the derived table Q lets the caller's Where_ filter on the
            ' joined name columns, such as InsertedBy_N and UpdatedBy_N, as if they were plain
            ' columns.
            SqlStr_ &= "(" & MainSelect_ & ")Q" & vbCrLf
            SqlStr_ &= "WHERE (1=1) " & vbCrLf
            SqlStr_ &= Where_ & vbCrLf
            SqlStr_ &= "" & vbCrLf

            Cnn_.Open()
            With Cms_
                .Connection = Cnn_
                .CommandType = CommandType.Text
                .CommandText = SqlStr_
                ' The company comes from the session, so rows that belong to other companies are
                ' never returned, whatever Where_ contains.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SK_CertificateH_ID", SK_CertificateH_ID_)
            End With
            Adp_.SelectCommand = Cms_
            Adp_.Fill(Ds_)

        Catch sqlExc As SqlException
            Err_.ErrDesc = sqlExc.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cms_.Dispose()
            Adp_.Dispose()
            If Cnn_.State = ConnectionState.Open Then Cnn_.Close()
        End Try
        Return Ds_.Tables(0)
    End Function
    '--------------------------------------------------------------------------------------------------

#End Region

#Region "Others Function"
    ''' <summary>
    ''' ClearErr runs first so that a True result leaves no earlier error in Err_. A database error
    ''' inside Select_By_RowID propagates out of this method as an exception instead of a False
    ''' result.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Int64, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim Result_ As Boolean = False
        Err_.ClearErr()

        If Not (Select_By_RowID(RowID_).Rows.Count) > 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo lRet
        End If

        Result_ = True
lRet:
        ' The message box appears only when the check failed and the caller asked for it;
        ' otherwise the not-found text stays in Err_ for the caller to read.
        If Not (Result_) And IsShowErrMsg_ Then Err_.MsgErr()
        Return Result_
    End Function
    '-----------------------------------------------------------------------------------------------
    Public Function CanDelete(ByVal RowID_ As Int64, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean

        ' Same existence check as CanEdit, with a not-found message for deletion. No referencing
        ' rows or other constraints are checked here, so Delete_ can still fail at the database.
        Dim Result_ As Boolean = False
        Err_.ClearErr()

        If Not (Select_By_RowID(RowID_).Rows.Count) > 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo lRet
        End If

        Result_ = True
lRet:
        If Not (Result_) And IsShowErrMsg_ Then Err_.MsgErr()
        Return Result_
    End Function
#End Region

End Class
End Namespace
