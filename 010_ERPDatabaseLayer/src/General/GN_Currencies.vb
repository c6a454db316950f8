Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Helper
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common

Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables

Namespace General
''' <summary>
''' Data-access class for the GN_Currencies table. Write methods run on the caller's Connection and
''' Transaction. Read and check methods each open, use and close their own connection built from
''' CnString. Failures never propagate: each method records the message, number and routine in Err_
''' and returns False, 1 or an empty DataTable.
''' </summary>
Public Class GN_Currencies

    ''' <summary>
    ''' Prefix joined with the method name into Err_.ErrRutine, so a logged failure reads as class
    ''' path plus routine.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.GN_Currencies."

#Region "Constructor, Loading / -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------- "

    ''' <summary>
    ''' Table name handed to the SQL_Builder helpers; the hand-written SELECT texts below spell
    ''' GN_Currencies directly, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "GN_Currencies"

    ''' <summary>
    ''' Column-name constants used as the Fields entries of the builder calls and available to
    ''' callers reading the returned DataTables; each value must match the database column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const ISO_4217_AlphabeticCode As String = "ISO_4217_AlphabeticCode"
    Public Const ISO_4217_NumericCode As String = "ISO_4217_NumericCode"
    Public Const CurrencyName_EN As String = "CurrencyName_EN"
    Public Const CurrencyName_FA As String = "CurrencyName_FA"
    Public Const MinorUnitDigits As String = "MinorUnitDigits"
    Public Const AreasThatUseThisCurrency_EN As String = "AreasThatUseThisCurrency_EN"
    Public Const AreasThatUseThisCurrency_FA As String = "AreasThatUseThisCurrency_FA"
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
    ''' Shared by Insert_, Update_, Update_SortIndex and Delete_ only. When a transaction is set it
    ''' must belong to Connection_, because ADO.NET rejects a command whose transaction comes from
    ''' another connection.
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
    ''' Caller supplies an open connection and, optionally, a transaction, so several writes can
    ''' commit or roll back together.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub ' New


    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing; the properties must be set before any write
    ''' method. Otherwise ExecuteNonQuery throws, Err_ is filled and the method returns False.
    ''' </summary>
    Public Sub New()
    End Sub


#End Region

#Region "Insert, Update, Delete / -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------- "

    ''' <summary>
    ''' Inserts one currency row for the current company. Returns True only when ExecuteNonQuery
    ''' completes without an exception; it does not check the affected-row count. Any failure leaves
    ''' the result False and describes the cause in Err_.
    ''' </summary>
    Public Function Insert_(ByVal ISO_4217_AlphabeticCode_ As String _
                                      , ByVal ISO_4217_NumericCode_ As String _
                                      , ByVal CurrencyName_EN_ As String _
                                      , ByVal CurrencyName_FA_ As String _
                                      , ByVal MinorUnitDigits_ As Integer _
                                      , ByVal AreasThatUseThisCurrency_EN_ As String _
                                      , ByVal AreasThatUseThisCurrency_FA_ As String _
                                      , ByVal SortIndex_ As Decimal _
                                      , ByVal RowDesc_ As String _
                                      , ByVal UniqueIdentifierValue_ As String) As Boolean
        ' Default result; every path that does not reach the end of the Try keeps it.
        Insert_ = False
        ' ------------------------------------------------- 
        Dim sqlCmd_ As New SqlCommand
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Dim CurrentUserInfoRowID_ As Integer = CurrentCompanyInfo_.RowID
            ' The local above holds the current company's RowID and ends up in GN_Company_ID. This
            ' one holds the current user's RowID for InsertedBy, so both come from global session
            ' state rather than parameters.
            Dim UserInfoRowID_ As Integer = CurrentUserInfo_.RowID
            ' Insert date and time are taken from strFarsiDate and MyFormatTime at call time and
            ' stored as strings in FDateInsert and FTimeInsert.
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            '---------------------------------------------------------------------------------------------
            Dim Fields() As Object = {GN_Company_ID _
                                    , ISO_4217_AlphabeticCode _
                                    , ISO_4217_NumericCode _
                                    , CurrencyName_EN _
                                    , CurrencyName_FA _
                                    , MinorUnitDigits _
                                    , AreasThatUseThisCurrency_EN _
                                    , AreasThatUseThisCurrency_FA _
                                    , SortIndex _
                                    , RowDesc _
                                    , InsertedBy _
                                    , FDateInsert _
                                    , FTimeInsert _
                                    , UniqueIdentifierValue}

            ' Values pairs with Fields by position: Values(0) goes to GN_Company_ID, Values(10) to
            ' InsertedBy, and so on. Adding or reordering a column means changing both arrays
            ' identically, or data lands in the wrong column.
            Dim Values() As Object = {CurrentUserInfoRowID_ _
                                    , ISO_4217_AlphabeticCode_ _
                                    , ISO_4217_NumericCode_ _
                                    , CurrencyName_EN_ _
                                    , CurrencyName_FA_ _
                                    , MinorUnitDigits_ _
                                    , AreasThatUseThisCurrency_EN_ _
                                    , AreasThatUseThisCurrency_FA_ _
                                    , SortIndex_ _
                                    , RowDesc_ _
                                    , UserInfoRowID_ _
                                    , FDateInsert_ _
                                    , FTimeInsert_ _
                                    , UniqueIdentifierValue_}
            '---------------------------------------------------------------------------------------------
            sqlCmd_ = Build_Insert_Command(TableName_, Fields, Values)
            '---------------------------------------------------------------------------------------------
            sqlCmd_.Connection = Connection_
            ' Joining the caller's transaction makes the insert part of its unit of work; nothing
            ' here commits or rolls back.
            sqlCmd_.Transaction = Transaction_
            ' A constraint violation raises SqlException here, handled by the first Catch with the
            ' SQL error code appended to the number.
            sqlCmd_.ExecuteNonQuery()
            Insert_ = True
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Err.Number is the Visual Basic error number set when the exception was caught.
                ' ex.ErrorCode is the HRESULT, so ErrNumber reads like "5/-2146232060".
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                ' Non-SQL failures, such as a missing connection or a builder error, record only
                ' the Visual Basic error description and number.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' sqlCmd_ starts as a fresh command, so this Dispose always has an object. That holds
            ' even if Build_Insert_Command throws before replacing it.
            sqlCmd_.Dispose()
        End Try
    End Function ' Insert_


    ''' <summary>
    ''' Overwrites all editable columns of the row with RowID_, within the current transaction.
    ''' Returns True only when at least one row was affected. A RowID that no longer exists gives
    ''' False with Err_ untouched, so callers must not read an empty Err_ as success.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                          , ByVal ISO_4217_AlphabeticCode_ As String _
                          , ByVal ISO_4217_NumericCode_ As String _
                          , ByVal CurrencyName_EN_ As String _
                          , ByVal CurrencyName_FA_ As String _
                          , ByVal MinorUnitDigits_ As Integer _
                          , ByVal AreasThatUseThisCurrency_EN_ As String _
                          , ByVal AreasThatUseThisCurrency_FA_ As String _
                          , ByVal SortIndex_ As Decimal _
                          , ByVal RowDesc_ As String _
                          , ByVal IsActive_ As Boolean) As Boolean
        ' Default result, kept on both exception paths and when zero rows match.
        Update_ = False
        ' ------------------------------------------------- 
        Dim sqlCmd_ As New SqlCommand
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Dim UserInfoRowID_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()
            ' The text after the marker is a SQL expression, not data. UpdateServerDateTime gets
            ' the server clock via GETDATE(), independent of the client-side Farsi date and time.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' RowUpdateVersion is raised from its own stored value, for example 4 becomes 5, so
            ' each successful update bumps it by one regardless of what the caller holds.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '---------------------------------------------------------------------------------------------
            Dim Fields() As Object = {IsActive _
                                    , ISO_4217_AlphabeticCode _
                                    , ISO_4217_NumericCode _
                                    , CurrencyName_EN _
                                    , CurrencyName_FA _
                                    , MinorUnitDigits _
                                    , AreasThatUseThisCurrency_EN _
                                    , AreasThatUseThisCurrency_FA _
                                    , SortIndex _
                                    , RowDesc _
                                    , UpdatedBy _
                                    , FDateUpdate _
                                    , FTimeUpdate _
                                    , UpdateServerDateTime _
                                    , RowUpdateVersion}

            ' Position-matched to Fields: IsActive_ pairs with IsActive, UserInfoRowID_ with
            ' UpdatedBy, and the two marker strings with the last two columns.
            Dim Values() As Object = {IsActive_ _
                                    , ISO_4217_AlphabeticCode_ _
                                    , ISO_4217_NumericCode_ _
                                    , CurrencyName_EN_ _
                                    , CurrencyName_FA_ _
                                    , MinorUnitDigits_ _
                                    , AreasThatUseThisCurrency_EN_ _
                                    , AreasThatUseThisCurrency_FA_ _
                                    , SortIndex_ _
                                    , RowDesc_ _
                                    , UserInfoRowID_ _
                                    , FDateUpdate_ _
                                    , FTimeUpdate_ _
                                    , UpdateServerDateTime_ _
                                    , RowUpdateVersion_}
            '---------------------------------------------------------------------------------------------
            sqlCmd_ = Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            ' Runs on the shared connection and transaction, like Insert_, so the update commits
            ' or rolls back with the caller's other writes.
            sqlCmd_.Connection = Connection_
            sqlCmd_.Transaction = Transaction_
            ' The WHERE text given to the builder names @RowID, so its value is supplied here.
            ' Without it, SQL Server rejects the statement for an undeclared variable and the
            ' Catch records that.
            sqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteNonQuery returns the affected-row count; only a positive count counts as
            ' success.
            If sqlCmd_.ExecuteNonQuery() > 0 Then
                Update_ = True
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
            sqlCmd_.Dispose()
        End Try
    End Function ' Update_


    ''' <summary>
    ''' Changes only SortIndex of one row and leaves UpdatedBy, the update dates and
    ''' RowUpdateVersion as they were. It suits repeated renumbering driven by the rows from
    ''' Select_RowIDsFor_RenumberSortIndex.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
                                    , ByVal SortIndex_ As Decimal) As Boolean
        Update_SortIndex = False
        ' ------------------------------------------------- 
        Dim sqlCmd_ As New SqlCommand
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Dim Fields() As Object = {SortIndex}

            ' Single-element pair with Fields above; the builder turns it into a one-column SET.
            Dim Values() As Object = {SortIndex_}
            '---------------------------------------------------------------------------------------------
            sqlCmd_ = Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
            sqlCmd_.Connection = Connection_
            sqlCmd_.Transaction = Transaction_
            ' Same @RowID contract as in Update_: the WHERE text names the parameter and it is
            ' added before execution.
            sqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            ' Zero affected rows, such as a deleted RowID, returns False without an Err_ entry.
            If sqlCmd_.ExecuteNonQuery() > 0 Then
                Update_SortIndex = True
            End If
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
        Finally
            sqlCmd_.Dispose()
        End Try
    End Function ' Update_SortIndex


    ''' <summary>
    ''' Deletes the row with RowID_ through the shared connection and transaction. Returns True when
    ''' at least one row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        ' ------------------------------------------------- 
        Dim sqlCmd_ As New SqlCommand
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Dim Fields() As Object = {RowID}

            ' Here the key goes through the Fields/Values pair, so the delete builder forms the
            ' condition itself and no @RowID parameter is added by hand, unlike the update
            ' methods.
            Dim Values() As Object = {RowID_}
            '---------------------------------------------------------------------------------------------
            sqlCmd_ = Build_Delete_Command(TableName_, Fields, Values)
            sqlCmd_.Connection = Connection_
            sqlCmd_.Transaction = Transaction_
            ' A row blocked by a referencing foreign key raises SqlException, so the method
            ' returns False with the server message in Err_.
            If sqlCmd_.ExecuteNonQuery() > 0 Then
                Delete_ = True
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
            sqlCmd_.Dispose()
        End Try
    End Function ' Delete_

#End Region

#Region "Select / -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------- "

    ''' <summary>
    ''' Reads one row by RowID on a separate connection, outside Transaction_. Returns an empty
    ''' DataTable when nothing matches and also when the read fails; only Err_ tells the two apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        ' New connection per call, so this read neither needs nor uses the Connection property.
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            '---------------------------------------------------------------------------------------------
            sqlCmd_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            sqlCmd_.Connection = Cn_
            ' Parameterised key, matching the @RowID placeholder in the condition passed to
            ' Build_SelectAll_Command.
            sqlCmd_.Parameters.AddWithValue("@RowID", RowID_)
            da_.SelectCommand = sqlCmd_
            da_.Fill(ds_)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            sqlCmd_.Dispose()
            da_.Dispose()
            ' Close is guarded because Open may have failed, leaving the connection closed.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-----------------------------------------------------------
        If ds_.Tables.Count = 0 Then Return New DataTable
        ' Fill adds one table for a single SELECT; when Fill never ran, the guard above returns a
        ' fresh empty table instead of throwing.
        Return ds_.Tables(0)
    End Function ' Select_By_RowID


    ''' <summary>
    ''' Lists the current company's currencies with inserting and updating user names. IsActive_
    ''' picks the active filter, Where_ appends extra conditions and SortFileds_ overrides the
    ''' default SortIndex order. Results come through a READ UNCOMMITTED session, so they can
    ''' include rows from transactions not yet committed.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        ' Stays empty for IsActive.All and for any enum value not listed below, so those cases
        ' apply no active filter.
        Dim IsActiveStr_ As String = ""
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr_ = ""
                Case ERP_Common.Enums.IsActive.Yes
                    ' Appended after the inner WHERE, so with Yes the inner query ends "AND
                    ' (A.GN_Company_ID = @GN_Company_ID) and (A.IsActive=1)".
                    IsActiveStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActiveStr_ = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------------------------
            Dim mySql_ As String = ""
            mySql_ &= "SELECT A.*" & vbCrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy match no user; the name columns
            ' are then NULL.
            mySql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            mySql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            mySql_ &= "FROM GN_Currencies A " & vbCrLf
            mySql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            mySql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            ' WHERE (1=1) lets every later condition start with AND without tracking whether it is
            ' the first.
            mySql_ &= "WHERE (1=1)" & vbCrLf
            mySql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            mySql_ &= IsActiveStr_ & vbCrLf
            '---------------------------------------------------------------------------------------------
            Dim Str_ As String = ""
            ' Lowers this connection's isolation for the batch so the read takes no shared locks
            ' and does not wait on writers.
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ and ORDER BY refer to the aliases
            ' InsertedBy_N and UpdatedBy_N, which the inner WHERE could not use.
            Str_ &= "(" & mySql_ & ")Q" & vbCrLf
            Str_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is inserted as raw SQL after WHERE (1=1). It must be empty or begin with AND,
            ' for example "AND (Q.MinorUnitDigits = 2)", and may only name columns of Q.
            Str_ &= Where_ & vbCrLf
            ' SortFileds_ must not be Nothing, since Trim would throw and the method would return
            ' an empty table. "CurrencyName_EN DESC" yields "ORDER BY CurrencyName_EN DESC"; blank
            ' text falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                Str_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Str_ &= vbCrLf
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = Str_
            ' The only bound parameter; every row returned is limited to the current company,
            ' whatever Where_ contains.
            sqlCmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            da_.SelectCommand = sqlCmd_
            da_.Fill(ds_)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            sqlCmd_.Dispose()
            da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-----------------------------------------------------------
        If ds_.Tables.Count = 0 Then Return New DataTable
        ' First result table of the batch; the SET statement yields no result set, so table 0 is
        ' the SELECT.
        Return ds_.Tables(0)
    End Function ' Select_All


    ''' <summary>
    ''' Same filtering and ordering contract as Select_All, but returns only RowID and SortIndex.
    ''' That keeps the result small when walking rows in their current order to reassign sort
    ''' positions.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        Dim IsActiveStr_ As String = ""
        ' ------------------------------------------------- 
        Try
            '---------------------------------------------------------------------------------------------
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    IsActiveStr_ = ""
                Case ERP_Common.Enums.IsActive.Yes
                    IsActiveStr_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No
                    IsActiveStr_ = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------------------------
            Dim mySql_ As String = ""
            ' Only the key and the sort value are projected, so a SortFileds_ or Where_ naming any
            ' other column fails at the server.
            mySql_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            mySql_ &= "FROM GN_Currencies A " & vbCrLf
            mySql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            mySql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            mySql_ &= "WHERE (1=1)" & vbCrLf
            mySql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            mySql_ &= IsActiveStr_ & vbCrLf
            '---------------------------------------------------------------------------------------------
            Dim Str_ As String = ""
            Str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_ &= "SELECT * FROM " & vbCrLf
            Str_ &= "(" & mySql_ & ")Q" & vbCrLf
            Str_ &= "WHERE (1=1) " & vbCrLf
            Str_ &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                Str_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Str_ &= vbCrLf
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = Str_
            ' Same company restriction as Select_All.
            sqlCmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            da_.SelectCommand = sqlCmd_
            da_.Fill(ds_)
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
        Finally
            sqlCmd_.Dispose()
            da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-----------------------------------------------------------
        If ds_.Tables.Count = 0 Then Return New DataTable
        Return ds_.Tables(0)
    End Function ' Select_RowIDsFor_RenumberSortIndex


    ''' <summary>
    ''' Returns the next free sort position for the current company, one above the largest existing
    ''' SortIndex. The result is 1 when the company has no rows, and also when the query fails.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Starting value 1 is returned unchanged if anything in the Try throws.
        Dim ResultDec As Long = 1
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        ' -------------------------------------------------
        Try
            '---------------------------------------------------------------------------------------------
            Dim str_ As String = ""
            str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the MAX of an empty set into 0, so the first currency gets 1; with a
            ' maximum of 7 the query yields 8.
            str_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            str_ &= "FROM GN_Currencies A" & vbCrLf
            str_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            str_ &= vbCrLf
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = str_
            sqlCmd_.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' The scalar is converted to a whole number with 1 as the fallback. A fractional
            ' maximum such as 7.5 gives 8.5, which Convert.ToInt64 rounds half-to-even down to 8.
            ResultDec = Convert.ToInt64(GetNumericValue(sqlCmd_.ExecuteScalar(), 1))
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With
        Finally
            sqlCmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        '-----------------------------------------------------------
        Return ResultDec
    End Function ' Get_New_SortIndex


    ''' <summary>
    ''' Returns True when no other row of the current company has this alphabetic code in any of the
    ''' three forms. False means a duplicate was found or the check itself failed.
    ''' </summary>
    Public Function IsUnique_ISO_4217_AlphabeticCode(ByVal ISO_4217_AlphabeticCode_ As String, ByVal RowID_ As Long) As Boolean
        IsUnique_ISO_4217_AlphabeticCode = False
        ' -------------------------------------------------
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        ' -------------------------------------------------
        Try
            '---------------------------------------------------------------------------------------------
            Dim str_ As String = ""
            ' Dirty reads here mean a code inserted by an uncommitted transaction already counts
            ' as taken.
            str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_ &= "SELECT COUNT(*) " & vbCrLf
            str_ &= "FROM GN_Currencies A" & vbCrLf
            str_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The input is compared as given and in the forms produced by GetFarsi and GetArabic,
            ' so a stored value equal to any of the three counts as a duplicate.
            str_ &= "AND ((A.ISO_4217_AlphabeticCode = @RowName)" & vbCrLf
            str_ &= "OR (A.ISO_4217_AlphabeticCode = @RowName_Farsi)" & vbCrLf
            str_ &= "OR (A.ISO_4217_AlphabeticCode = @RowName_Arabic))" & vbCrLf
            ' Excluding RowID_ lets an edited row keep its own code; for a new row pass a RowID
            ' that matches no row so every row is checked.
            str_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            str_ &= vbCrLf
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            sqlCmd_.Connection = Cn_
            ' CommandTimeout is in seconds, so this check may wait up to 2000 seconds before
            ' timing out into the Catch.
            sqlCmd_.CommandTimeout = 2000
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = str_
            With sqlCmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", ISO_4217_AlphabeticCode_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(ISO_4217_AlphabeticCode_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(ISO_4217_AlphabeticCode_))
                .Parameters.AddWithValue("@RowID", RowID_) 'When You Edit
                ' COUNT(*) of 0 means unique; a NULL or non-numeric scalar falls back to 0 and
                ' also reports unique.
                If Convert.ToInt64(GetNumericValue(sqlCmd_.ExecuteScalar(), 0)) = 0 Then
                    IsUnique_ISO_4217_AlphabeticCode = True
                Else
                    IsUnique_ISO_4217_AlphabeticCode = False
                End If
            End With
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
            sqlCmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
    End Function ' IsUnique_ISO_4217_AlphabeticCode

    ''' <summary>
    ''' Same check as IsUnique_ISO_4217_AlphabeticCode, applied to the numeric code column, with the
    ''' same three-form comparison and the same RowID exclusion for edits.
    ''' </summary>
    Public Function IsUnique_ISO_4217_NumericCode(ByVal ISO_4217_NumericCode_ As String, ByVal RowID_ As Long) As Boolean
        IsUnique_ISO_4217_NumericCode = False
        ' -------------------------------------------------
        Dim Cn_ As New SqlConnection(CnString)
        Dim sqlCmd_ As New SqlCommand
        ' -------------------------------------------------
        Try
            '---------------------------------------------------------------------------------------------
            Dim str_ As String = ""
            str_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_ &= "SELECT COUNT(*) " & vbCrLf
            str_ &= "FROM GN_Currencies A" & vbCrLf
            str_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The numeric code is passed and compared as a string, so leading zeros matter. "008"
            ' and "8" are different values here.
            str_ &= "AND ((A.ISO_4217_NumericCode = @RowName)" & vbCrLf
            str_ &= "OR (A.ISO_4217_NumericCode = @RowName_Farsi)" & vbCrLf
            str_ &= "OR (A.ISO_4217_NumericCode = @RowName_Arabic))" & vbCrLf
            str_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            str_ &= vbCrLf
            '---------------------------------------------------------------------------------------------
            Cn_.Open()
            sqlCmd_.Connection = Cn_
            sqlCmd_.CommandTimeout = 2000
            sqlCmd_.CommandType = CommandType.Text
            sqlCmd_.CommandText = str_
            With sqlCmd_
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", ISO_4217_NumericCode_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(ISO_4217_NumericCode_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(ISO_4217_NumericCode_))
                .Parameters.AddWithValue("@RowID", RowID_) 'When You Edit
                ' Zero matching rows gives True; an error leaves the initial False in place.
                If Convert.ToInt64(GetNumericValue(sqlCmd_.ExecuteScalar(), 0)) = 0 Then
                    IsUnique_ISO_4217_NumericCode = True
                Else
                    IsUnique_ISO_4217_NumericCode = False
                End If
            End With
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
            sqlCmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
    End Function ' IsUnique_ISO_4217_NumericCode


#End Region

#Region "CanDelete, CanEdit / -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------- "

    ''' <summary>
    ''' Reports whether the row can be edited, which here only means it still exists. With
    ''' IsShowErrMsg_ set, a False result is also shown to the user through Err_.MsgErr.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long _
                          , ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        ' -------------------------------------------------
        Err_.ClearErr()
        ' Err_ was cleared just before the read, so any description now present came from a failed
        ' read. The not-found text is then applied only when the read itself succeeded, keeping
        ' the real database error visible.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If
        ' Message display happens only on a False result and only when the caller asks for it.
        If Not CanEdit And IsShowErrMsg_ Then Err_.MsgErr()
    End Function
    'CanEdit

    Public Function CanDelete(ByVal RowID_ As Long _
                            , ByVal IsShowErrMsg_ As Boolean) As Boolean
        ' Same existence check as CanEdit, with a not-found message worded for deletion. Existence
        ' is the only condition tested, so rows referenced elsewhere still pass and any refusal
        ' comes from the database at Delete_.
        CanDelete = False
        ' -------------------------------------------------
        Err_.ClearErr()
        ' Clearing Err_ first has the same purpose as in CanEdit: a description after this read
        ' can only come from the read's own failure.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If
        ' A True result never shows anything, even when IsShowErrMsg_ is set.
        If Not CanDelete And IsShowErrMsg_ Then Err_.MsgErr()
    End Function
    'CanDelete

#End Region

End Class
' <---- Class
End Namespace
