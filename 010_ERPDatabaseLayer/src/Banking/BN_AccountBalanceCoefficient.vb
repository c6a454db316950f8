Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.Common.Common

Namespace Banking
''' <summary>
''' Stores and reads rows of BN_AccountBalanceCoefficient, where each row maps a price range and a
''' day range for a company to an integer coefficient, and Get_Coefficient looks that coefficient up
''' for a given price and day count. Insert_, Update_ and Delete_ run on the Connection and
''' Transaction the caller supplies, so a caller can group them in one unit of work. The Select
''' methods and Get_Coefficient open and close their own connection from PublicVariables.CnString.
''' Every method catches its own exceptions, writes them into the shared PublicVariables.Err_
''' object, and tells the caller through its return value (False, an empty table or -1).
''' </summary>
Public Class BN_AccountBalanceCoefficient
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient."

    ''' <summary>
    ''' Table and column names kept as constants so the field arrays in Insert_ and Update_ name
    ''' columns in one place.
    ''' </summary>
    Public Const TableName_ As String = "BN_AccountBalanceCoefficient"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const FromPrice As String = "FromPrice"
    Public Const ToPrice As String = "ToPrice"
    Public Const FromDays As String = "FromDays"
    Public Const ToDays As String = "ToDays"
    Public Const Coefficient As String = "Coefficient"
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

#Region "Class Members"
    ''' <summary>
    ''' Shared by Insert_, Update_ and Delete_; the parameterless constructor leaves it and
    ''' Connection_ as Nothing, so a caller using that constructor must set both properties before
    ''' any write.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Used when the caller already holds an open connection and transaction, so the writes here
    ''' take part in that transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub
#End Region

#Region "CRUD"
    ''' <summary>
    ''' Returns True only when ExecuteNonQuery completes; on any exception it returns False and the
    ''' details are in PublicVariables.Err_, so callers must check the result rather than expect an
    ''' exception.
    ''' </summary>
    Public Function Insert_(ByVal FromPrice_ As Decimal, ByVal ToPrice_ As Decimal, ByVal FromDays_ As Integer, ByVal ToDays_ As Integer _
                            , ByVal Coefficient_ As Integer, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RetVal As Boolean = False
        Dim command_ As SqlCommand = Nothing
        Try
            ' Company and user come from the session-wide PublicVariables, not from parameters, so
            ' a row is always stamped with the current company and user.
            Dim GN_CompanyVal_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' field_ and value_ are paired by position (11 entries each), so adding or moving a
            ' column means changing both arrays at the same index.
            Dim field_() As Object = {FromPrice, ToPrice, FromDays, ToDays, Coefficient, RowDesc _
                                      , GN_Company_ID, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim value_() As Object = {FromPrice_, ToPrice_, FromDays_, ToDays_, Coefficient_, RowDesc_ _
                                      , GN_CompanyVal_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            command_ = SQL_Builder.Build_Insert_Command(TableName_, field_, value_)
            command_.Connection = Connection_
            command_.Transaction = Transaction_

            command_.ExecuteNonQuery()
            RetVal = True
        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            ' Joins the VB Err.Number with the SqlException error code as "n / code" text.
            _Err.ErrNumber = Err.Number & " / " & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Insert_"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Insert_"
        Finally
            If command_ IsNot Nothing Then command_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Changes only the range, coefficient and description columns plus the update audit columns;
    ''' the company and insert audit columns keep their stored values.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal FromPrice_ As Decimal, ByVal ToPrice_ As Decimal, ByVal FromDays_ As Integer, ByVal ToDays_ As Integer _
                            , ByVal Coefficient_ As Integer, ByVal RowDesc_ As String) As Boolean
        Dim RetVal As Boolean = False
        Dim command_ As SqlCommand = Nothing
        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' These two values are text built from Sql_Keyword and a SQL expression (GETDATE() and
            ' RowUpdateVersion + 1), unlike the plain data values in the other positions.
            Dim UpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
            Dim RowUpdateVersion_ As String = Sql_Keyword & " (" & RowUpdateVersion & " + 1) "

            Dim field_() As Object = {FromPrice, ToPrice, FromDays, ToDays, Coefficient, RowDesc _
                                      , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim value_() As Object = {FromPrice_, ToPrice_, FromDays_, ToDays_, Coefficient_, RowDesc_ _
                                      , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            ' The where clause refers to @RowID, so the parameter must be added to the built
            ' command before it runs.
            command_ = SQL_Builder.Build_Update_Command(TableName_, field_, value_, "(RowID = @RowID)")

            command_.Connection = Connection_
            command_.Transaction = Transaction_

            command_.Parameters.AddWithValue("@RowID", RowID_)

            command_.ExecuteNonQuery()
            RetVal = True
        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number & " / " & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Update_"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Update_"
        Finally
            If command_ IsNot Nothing Then command_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Deletes by RowID alone; the company is not part of the filter, so the caller must pass an id
    ''' that belongs to the current company.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim command_ As New SqlCommand
        Try
            Dim field_() As Object = {RowID}
            Dim value_() As Object = {RowID_}
            command_ = SQL_Builder.Build_Delete_Command(TableName_, field_, value_)
            command_.Connection = Connection_
            command_.Transaction = Transaction_
            ' 5 * 60 gives a 300-second timeout for the delete.
            command_.CommandTimeout = 5 * 60

            command_.ExecuteNonQuery()
            RetVal = True
        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number & "/" & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Delete_"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = Err.Description
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Delete_"
        Finally
            command_.Dispose()
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Reads one row by RowID with no company filter on its own connection, outside any Transaction
    ''' set on this object.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim sqlDataSet_ As DataSet
        Dim sqlDataAdapter_ As New SqlDataAdapter
        sqlDataSet_ = New DataSet
        Dim sqlConnection_ As _
              New SqlConnection(PublicVariables.CnString)
        Dim sqlCommand_ As New SqlCommand

        Try
            sqlConnection_.Open()
            sqlCommand_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            sqlCommand_.Connection = sqlConnection_
            ' CommandTimeout is in seconds, so 2000 is about 33 minutes.
            sqlCommand_.CommandTimeout = 2000

            sqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
            sqlDataAdapter_.SelectCommand = sqlCommand_

            sqlDataAdapter_.Fill(sqlDataSet_)

        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number & Constants.vbCrLf & "/" & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Select_By_RowID"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = Err.Description
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Select_By_RowID"
        Finally
            sqlCommand_.Dispose()
            sqlDataAdapter_.Dispose()
            ' Close runs only when Open succeeded, so a failure while opening does not lead to a
            ' second error here.
            If sqlConnection_.State = ConnectionState.Open Then
                sqlConnection_.Close()
            End If
        End Try

        ' If Fill never ran because of an error, the DataSet has no tables, and the caller
        ' receives an empty DataTable named after the table instead of Nothing.
        If sqlDataSet_.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return sqlDataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns company rows with the inserting and updating user names joined in as InsertedBy_N
    ''' and UpdatedBy_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal TableWhere_ As String, ByVal Where_ As String) As DataTable

        Dim sqlDataSet_ As DataSet
        Dim sqlDataAdapter_ As New SqlDataAdapter
        sqlDataSet_ = New DataSet
        Dim sqlConnection_ As _
              New SqlConnection(PublicVariables.CnString)
        Dim sqlCommand_ As New SqlCommand

        Try
            Dim ssIsActive_1 As String = ""
            ' Maps the enum to an extra filter; an enum value not listed here leaves the filter
            ' empty, as Enums.IsActive.nothing does.
            Select Case IsActive_
                Case Enums.IsActive.nothing
                    ssIsActive_1 = ""
                Case Enums.IsActive.Active
                    ssIsActive_1 = "and (A.IsActive=1)"
                Case Enums.IsActive.Deactive
                    ssIsActive_1 = "and (A.IsActive=0)"
            End Select

            Dim ss_1 As String = ""
            ss_1 &= "SELECT A.*" & Constants.vbCrLf
            ss_1 &= ",U1.RowName AS InsertedBy_N" & Constants.vbCrLf
            ss_1 &= ",U2.RowName AS UpdatedBy_N" & Constants.vbCrLf
            ss_1 &= "FROM BN_AccountBalanceCoefficient A " & Constants.vbCrLf
            ss_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Constants.vbCrLf
            ss_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Constants.vbCrLf
            ss_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Constants.vbCrLf
            ss_1 &= ssIsActive_1 & Constants.vbCrLf
            ' TableWhere_ is appended inside the inner query after the company WHERE, so it must
            ' start with AND and can refer to the A alias, e.g. "and (A.FromDays >= 0)".
            ss_1 &= TableWhere_ & Constants.vbCrLf

            Dim ss As String = ""
            ss &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbCrLf
            ss &= "SELECT * FROM " & Constants.vbCrLf
            ' Wrapping the inner query as Q lets Where_ filter on the joined name columns, e.g.
            ' "AND (InsertedBy_N = ...)", which the inner WHERE cannot see by alias.
            ss &= "(" & ss_1 & ")Q" & Constants.vbCrLf
            ' WHERE (1=1) lets Where_ be empty or start with AND.
            ss &= "WHERE (1=1) " & Constants.vbCrLf
            ss &= Where_ & Constants.vbCrLf
            ss &= Constants.vbCrLf

            sqlConnection_.Open()
            sqlCommand_.Connection = sqlConnection_
            sqlCommand_.CommandType = CommandType.Text
            sqlCommand_.CommandText = ss

            ' Only the company id is a parameter; the IsActive fragment, TableWhere_ and Where_
            ' are pasted into the command text as given.
            sqlCommand_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            sqlDataAdapter_.SelectCommand = sqlCommand_

            sqlDataAdapter_.Fill(sqlDataSet_)

        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number & Constants.vbCrLf & "/" & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Select_All"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = Err.Description
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Select_All"
        Finally
            sqlCommand_.Dispose()
            sqlDataAdapter_.Dispose()
            If sqlConnection_.State = ConnectionState.Open Then
                sqlConnection_.Close()
            End If
        End Try

        If sqlDataSet_.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return sqlDataSet_.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the matching coefficient, -1 only when an exception is caught, and otherwise the
    ''' result of converting the scalar with 0D given as the fallback.
    ''' </summary>
    Public Function Get_Coefficient(ByVal Price_ As Decimal, ByVal Days_ As Integer) As Integer
        Dim RetVal As Integer = -1
        Dim sqlConnection_ As _
              New SqlConnection(PublicVariables.CnString)
        Dim sqlCommand_ As New SqlCommand
        Try

            Dim GN_AppSetting_ As New ERP_DatabaseLayer.General.GN_AppSetting

            ' Both maxima are read through GN_AppSetting before the query runs.
            Dim MaxDaysCoefficient_ As Integer = GN_AppSetting_.Get_BN_MaxDaysCoefficient
            Dim MaxRemainedCoefficient_ As Decimal = GN_AppSetting_.Get_BN_MaxRemainedCoefficient
            ' Clamping sends any value above the configured maximum to the top of the table; e.g.
            ' with a maximum of 90 days, Days_ = 120 becomes 90 and matches a row whose
            ' FromDays-ToDays is 61-90.
            If Days_ > MaxDaysCoefficient_ Then
                Days_ = MaxDaysCoefficient_
            End If

            If Price_ > MaxRemainedCoefficient_ Then
                Price_ = MaxRemainedCoefficient_
            End If

            Dim ss As String = ""
            ss &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Constants.vbCrLf
            ' TOP(1) takes a single row's Coefficient even when more than one range matches.
            ss &= "SELECT TOP(1) A.Coefficient " & Constants.vbCrLf
            ss &= "FROM BN_AccountBalanceCoefficient A" & Constants.vbCrLf
            ss &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Constants.vbCrLf
            ' BETWEEN includes both ends, so a price equal to ToPrice of one row and FromPrice of
            ' the next matches both.
            ss &= "AND (@Price BETWEEN A.FromPrice AND A.ToPrice)" & Constants.vbCrLf
            ss &= "AND (@Days BETWEEN A.FromDays AND A.ToDays)" & Constants.vbCrLf
            ss &= Constants.vbCrLf

            sqlConnection_.Open()
            sqlCommand_.Connection = sqlConnection_
            sqlCommand_.CommandTimeout = 2000
            sqlCommand_.CommandType = CommandType.Text
            sqlCommand_.CommandText = ss

            With sqlCommand_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@Price", Price_)
                .Parameters.AddWithValue("@Days", Days_)
            End With

            ' ExecuteScalar gives the first column of the first row, which is the Coefficient
            ' selected above.
            RetVal = Convert.ToInt32(Validating.GetNumericValue(sqlCommand_.ExecuteScalar, 0D))

        Catch ex As SqlException
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = ex.Message
            _Err.ErrNumber = Err.Number & "/" & ex.ErrorCode
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Get_Coefficient"
        Catch ex As Exception
            Dim _Err As AppErrors = PublicVariables.Err_
            _Err.ErrDesc = Err.Description
            _Err.ErrNumber = Err.Number
            _Err.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountBalanceCoefficient.Get_Coefficient"
        Finally
            ' Only the reference is cleared here, and the connection is closed only when Open
            ' succeeded.
            sqlCommand_ = Nothing
            If sqlConnection_.State = ConnectionState.Open Then
                sqlConnection_.Close()
            End If
        End Try

        Return RetVal
    End Function

#End Region
End Class
End Namespace
