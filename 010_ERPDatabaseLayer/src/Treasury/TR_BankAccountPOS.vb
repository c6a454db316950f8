Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSql.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSql
Imports WelmeviaLibrary.Common
Imports ERP_Common
Namespace Treasury
    ''' <summary>
    ''' Data access for the TR_BankAccountPOS table: writes go through the caller's connection and
    ''' transaction, while every read opens, uses and closes its own connection built from
    ''' PublicVariables.CnString.
    ''' </summary>
    Public Class TR_BankAccountPOS
#Region " Class Member Declarations "
        ''' <summary>
        ''' Prefixed to each method name when a failure is recorded in
        ''' PublicVariables.Err_.ErrRutine, so the logged routine reads as the full class path plus
        ''' the method name.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_BankAccountPOS."
#Region " Table's Structure "
        ''' <summary>
        ''' Table and column names used as the field list for the SQL_Builder commands in Insert_,
        ''' Update_ and Delete_, and available to callers that read columns from the returned
        ''' DataTables.
        ''' </summary>
        Public Const TableName_ As String = "TR_BankAccountPOS"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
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
#End Region
        ''' <summary>
        ''' Used only by Insert_, Update_ and Delete_; the select and lookup methods ignore it and
        ''' open their own connection.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Must be open and set before any write is called; with the parameterless constructor it
        ''' stays Nothing until the Connection property is assigned, and a write then fails with a
        ''' recorded error and returns False.
        ''' </summary>
        Private Connection_ As SqlConnection
#End Region
#Region " Class Property Procedures"
        ''' <summary>
        ''' Lets the caller enlist the write commands in its own transaction after construction; the
        ''' value is read again on every write call.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Connection that every write command runs on; it must be the same connection the
        ''' Transaction belongs to when both are set.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region
#Region " Class Constructors "
        ''' <summary>
        ''' Ready for writes right away: the given transaction and connection are stored and used by
        ''' every later Insert_, Update_ or Delete_.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Enough for the read methods, which need neither field; writes need Connection (and
        ''' Transaction if used) set through the properties first.
        ''' </summary>
        Sub New()
        End Sub
#End Region
#Region " Class Insert,Update,Delete Methods "
        ''' <summary>
        ''' Adds one row for the current company and user, stamping the local date and time; returns
        ''' True only if the command ran without any exception, otherwise False with the details in
        ''' PublicVariables.Err_.
        ''' </summary>
        Public Function Insert_(ByVal TR_BankAccount_ID_ As Long, _
                                ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean
            ' Stays False on every failure path, since neither catch block rethrows.
            Dim bResult As Boolean = False
            Dim cmdToExecute As SqlCommand = New SqlCommand
            Try
                ' **** Get the Information from Enviroment.
                Dim lngGN_Company_ID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                ' CInt throws an OverflowException if the company or user RowID is beyond the
                ' Integer range; the general catch turns that into a False result.
                Dim lngInsertedBy As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' Insert date and time are strings from the client clock, not the server, in the
                ' library's Farsi date format.
                Dim strFDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim strFTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' **** Build the Command.
                Dim InsFields() As Object = {GN_Company_ID, _
                                             TR_BankAccount_ID, _
                                             RowName, _
                                             RowDesc, _
                                             UniqueIdentifierValue, _
                                             InsertedBy, _
                                             FDateInsert, _
                                             FTimeInsert}

                ' Values line up position by position with InsFields, so a new column must go at
                ' the same index in both arrays; RowID, IsActive, the server date-times and
                ' RowUpdateVersion are not set by this insert.
                Dim InsValues() As Object = {lngGN_Company_ID, _
                                             TR_BankAccount_ID_, _
                                             RowName_, _
                                             RowDesc_, _
                                             UniqueIdentifierValue_, _
                                             lngInsertedBy, _
                                             strFDateInsert, _
                                             strFTimeInsert}

                ' The builder's command replaces the placeholder created above; connection,
                ' transaction and timeout are attached after building.
                cmdToExecute = Build_Insert_Command(TableName_, InsFields, InsValues)
                cmdToExecute.Connection = Connection_
                cmdToExecute.Transaction = Transaction_
                ' Timeout of 300 seconds for writes, against 2000 seconds for most reads below.
                cmdToExecute.CommandTimeout = 300

                ' **** Execute the Command.
                cmdToExecute.ExecuteNonQuery()
                ' Reached only if ExecuteNonQuery did not throw; the number of affected rows is
                ' not looked at.
                bResult = True
            Catch SqlExp As Data.SqlClient.SqlException
                ' **** Error.
                With PublicVariables.Err_
                    ' The SQL error goes to the shared PublicVariables.Err_ record instead of
                    ' propagating, so callers must check the Boolean result and read Err_ to learn
                    ' why it failed.
                    .ErrDesc = SqlExp.Message
                    ' Combines the VB Err.Number with the SqlException.ErrorCode, which is an
                    ' HRESULT, as "number/code".
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    ' Non-SQL failures, such as a missing connection or an overflow in CInt, are
                    ' recorded through the legacy Err object the same way.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and failure alike, so the command never outlives the call.
                cmdToExecute.Dispose()
            End Try
            Return bResult
        End Function
        ''' <summary>
        ''' Changes the editable columns of one row chosen by RowID_ and stamps the updater, date,
        ''' time, server time and version; company, bank account and unique identifier are left as
        ''' inserted.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean) As Boolean
            ' Like Insert_, a failure is reported only through this False result plus
            ' PublicVariables.Err_.
            Dim bResult As Boolean = False
            Dim cmdToExecute As SqlCommand = New SqlCommand
            Try

                ' **** Get the Information from Enviroment.
                Dim lngUpdatedBy As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim strFDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim strFTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Unlike the other values, these two hold SQL expressions behind the
                ' <<Sql_Keyword>> marker: GETDATE() for the server time and RowUpdateVersion + 1,
                ' so every update moves the row's version counter up by one.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' **** Build the Command.
                Dim UpdFields() As Object = {RowName, _
                                             IsActive, _
                                             RowDesc, _
                                             UpdatedBy, _
                                             FDateUpdate, _
                                             FTimeUpdate, _
                                             UpdateServerDateTime, _
                                             RowUpdateVersion}
                ' Must stay in the same order as UpdFields; IsActive_ is passed as a Boolean next
                ' to string and numeric values.
                Dim UpdValues() As Object = {RowName_, _
                                             IsActive_, _
                                             RowDesc_, _
                                             lngUpdatedBy, _
                                             strFDateUpdate, _
                                             strFTimeUpdate, _
                                             UpdateServerDateTime_, _
                                             RowUpdateVersion_}

                ' The WHERE clause names @RowID, which is added only after the builder returns, so
                ' the parameter name here and in AddWithValue must match.
                cmdToExecute = Build_Update_Command(TableName_, UpdFields, UpdValues, "(RowID = @RowID)")
                cmdToExecute.Connection = Connection_
                cmdToExecute.Transaction = Transaction_
                cmdToExecute.CommandTimeout = 300
                ' Added after building so it sits next to whatever parameters the builder produced
                ' for the SET values.
                cmdToExecute.Parameters.AddWithValue("@RowID", RowID_)

                ' **** Execute the Command.
                cmdToExecute.ExecuteNonQuery()
                ' An unknown RowID_ updates nothing yet still returns True, because success only
                ' means no exception was thrown.
                bResult = True
            Catch SqlExp As Data.SqlClient.SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                cmdToExecute.Dispose()
            End Try
            Return bResult
        End Function
        ''' <summary>
        ''' Removes the row whose RowID equals RowID_, on the caller's connection and transaction;
        ''' as with Update_, a RowID_ that matches nothing still yields True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim bResult As Boolean = False
            Dim cmdToExecute As SqlCommand = New SqlCommand
            Try
                ' **** Build the Command.
                Dim DelFields() As Object = {RowID}
                ' Field and value arrays are paired by index, here with a single RowID condition.
                Dim DelValues() As Object = {RowID_}
                cmdToExecute = Build_Delete_Command(TableName_, DelFields, DelValues)
                cmdToExecute.Connection = Connection_
                cmdToExecute.Transaction = Transaction_
                ' Same 300-second write timeout as Insert_ and Update_.
                cmdToExecute.CommandTimeout = 300

                ' **** Execute the Command.
                cmdToExecute.ExecuteNonQuery()
                bResult = True
            Catch SqlExp As Data.SqlClient.SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmdToExecute.Dispose()
            End Try
            Return bResult
        End Function
#End Region
#Region " Class Select Methods "
        ''' <summary>
        ''' Returns the full row for RowID_ as a DataTable, empty but with its columns if no row
        ''' matches; unlike the write methods, errors are recorded and then rethrown.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As Data.DataTable
            Dim oDs As DataSet = New DataSet
            Dim oDa As SqlDataAdapter = New SqlDataAdapter
            ' Its own connection, independent of Connection_ and Transaction_, closed again in
            ' Finally.
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand
            Try
                oCn.Open()
                oCmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                oCmd.Connection = oCn
                ' Reads get 2000 seconds, far longer than the 300 used for writes.
                oCmd.CommandTimeout = 2000
                oCmd.Parameters.AddWithValue("@RowID", RowID_)
                oDa.SelectCommand = oCmd
                oDa.Fill(oDs)
            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrown after logging, so the Return below is reached only after a successful
                ' Fill.
                Throw
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                oCmd.Dispose()
                oDa.Dispose()
                ' Closed only if Open succeeded; if the connection string is bad, Open throws and
                ' there is nothing to close.
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            ' Fill creates the table from the result's columns even when there are no rows, so
            ' Tables(0) exists whenever Fill ran.
            Return oDs.Tables(0)
        End Function
        ''' <summary>
        ''' Lists the current company's POS rows with the bank account name and the inserting and
        ''' updating user names, filtered by account, active flag and an extra caller-supplied
        ''' condition.
        ''' </summary>
        Public Function Select_All(ByVal TR_BankAccount_ID_ As Long, _
                                   ByVal IsActive_ As Enums.IsActive, _
                                   ByVal Where_ As String) As DataTable
            Dim oDs As DataSet = New DataSet
            Dim oDa As SqlDataAdapter = New SqlDataAdapter
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand
            Dim sSql As String
            Dim sqlIsActive As String
            Try

                ' Any IsActive_ value outside the three cases leaves the filter empty, the same as
                ' All.
                sqlIsActive = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        sqlIsActive = ""
                    Case Enums.IsActive.Yes
                        ' Each fragment starts with "and" because it is appended after the company
                        ' and account conditions of the inner query.
                        sqlIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        sqlIsActive = "and (A.IsActive=0)"
                End Select
                sSql = ""
                sSql &= "SELECT A.*" & ControlChars.NewLine
                sSql &= ",BA.RowName AS TR_BankAccount_ID_N" & ControlChars.NewLine
                sSql &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                sSql &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                sSql &= "FROM TR_BankAccountPOS A " & ControlChars.NewLine
                ' LEFT JOINs keep POS rows whose bank account or users are missing; their _N name
                ' columns then come back as NULL.
                sSql &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & ControlChars.NewLine
                sSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                sSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                sSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                ' -1 means all bank accounts: the account condition is left out, yet the
                ' @TR_BankAccount_ID parameter is still added below and simply goes unused.
                If TR_BankAccount_ID_ <> -1 Then
                    sSql &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & ControlChars.NewLine
                End If
                sSql &= sqlIsActive & ControlChars.NewLine

                Dim sSqlMain As String = ""
                ' READ UNCOMMITTED lets this read see rows from transactions that have not
                ' committed, and it does not wait on their locks.
                sSqlMain &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sSqlMain &= "SELECT * FROM " & ControlChars.NewLine
                ' The inner query is wrapped as Q, so Where_ must refer to Q's column names (the
                ' A.* columns and the _N aliases) without the A. prefix.
                sSqlMain &= "(" & sSql & ")Q" & ControlChars.NewLine
                ' WHERE (1=1) lets Where_ be empty or begin with AND; for example Where_ = "AND
                ' (RowName LIKE N'A%')" gives "WHERE (1=1) AND (RowName LIKE N'A%')".
                sSqlMain &= "WHERE (1=1) " & ControlChars.NewLine
                ' Appended to the SQL text as it stands, so it must already be valid T-SQL.
                sSqlMain &= Where_ & ControlChars.NewLine
                sSqlMain &= "" & ControlChars.NewLine

                oCn.Open()
                oCmd.Connection = oCn
                oCmd.CommandTimeout = 2000
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = sSqlMain
                With oCmd
                    ' The company always comes from the current session, so rows of other
                    ' companies never appear regardless of Where_.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)

                End With

                oDa.SelectCommand = oCmd
                oDa.Fill(oDs)

            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                oCmd.Dispose()
                oDa.Dispose()
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            Return oDs.Tables(0)
        End Function
#End Region
#Region " IsUnique_RowName "
        ''' <summary>
        ''' True when no other row of the current company carries RowName_ in any of its three forms
        ''' (as given, GetFarsi and GetArabic); RowID_ is excluded so a row being edited does not
        ''' clash with itself.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            ' Any error leaves this False, so a failed check reads the same as a duplicate name.
            Dim bResult As Boolean = False
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand
            Dim iTmp As Long = 0

            Try
                Dim sSqlMain As String = ""
                ' Dirty reads: a name inserted by a transaction that has not committed already
                ' counts as taken.
                sSqlMain &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sSqlMain &= "SELECT COUNT(*) " & ControlChars.NewLine
                sSqlMain &= "FROM TR_BankAccountPOS A" & ControlChars.NewLine
                sSqlMain &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                sSqlMain &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
                sSqlMain &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
                sSqlMain &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
                ' For a new record, pass a RowID_ that no row has, so every row with the name is
                ' counted.
                sSqlMain &= "AND (A.RowID <> @RowID)" & ControlChars.NewLine
                sSqlMain &= "" & ControlChars.NewLine

                oCn.Open()
                oCmd.Connection = oCn
                oCmd.CommandTimeout = 2000
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = sSqlMain

                With oCmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' COUNT(*) always returns one value; for example, one other row named the same
                    ' gives 1 and the result False, no such row gives 0 and True.
                    iTmp = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(oCmd.ExecuteScalar, 0))
                    If iTmp = 0 Then
                        bResult = True
                    Else
                        bResult = False
                    End If
                End With
            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                ' The command is only released to the garbage collector here; the connection is
                ' what gets closed.
                oCmd = Nothing
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            Return bResult
        End Function
#End Region ' IsUnique_RowName
#Region " Get_RowID "
        ''' <summary>
        ''' Looks up a row of the current company by name in the same three forms as
        ''' IsUnique_RowName and returns its RowID, or -1 if nothing matches or an error occurs.
        ''' </summary>
        Public Function Get_RowID(ByVal RowName_ As String) As Long
            Dim lngResult As Long = -1
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand

            Try
                Dim sSqlMain As String = ""
                ' Same dirty-read level as the other lookups.
                sSqlMain &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sSqlMain &= "SELECT RowID " & ControlChars.NewLine
                sSqlMain &= "FROM TR_BankAccountPOS A" & ControlChars.NewLine
                sSqlMain &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                sSqlMain &= "AND ((A.RowName = @RowName)" & ControlChars.NewLine
                sSqlMain &= "OR (A.RowName = @RowName_Farsi)" & ControlChars.NewLine
                sSqlMain &= "OR (A.RowName = @RowName_Arabic))" & ControlChars.NewLine
                sSqlMain &= "" & ControlChars.NewLine

                oCn.Open()
                oCmd.Connection = oCn
                ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies,
                ' unlike the 2000 seconds of the other reads.
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = sSqlMain

                With oCmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowName_))
                    ' ExecuteScalar gives the first column of the first row; if several rows match
                    ' the name forms, the one returned is unspecified since there is no ORDER BY,
                    ' and no row gives Nothing, for which -1 is passed as the fallback.
                    lngResult = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(oCmd.ExecuteScalar, -1))
                End With
            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Finally
                oCmd = Nothing
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            Return lngResult
        End Function
#End Region ' Get_RowID
#Region " Get_RowName "
        ''' <summary>
        ''' Returns the RowName of the row with RowID_, or an empty string if there is no such row
        ''' or an error occurs; unlike the name-based lookups, it does not filter by company.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String
            Dim strResult As String = ""
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand

            Try
                Dim sSqlMain As String = ""
                sSqlMain &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sSqlMain &= "SELECT RowName " & ControlChars.NewLine
                sSqlMain &= "FROM TR_BankAccountPOS A" & ControlChars.NewLine
                sSqlMain &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                sSqlMain &= "" & ControlChars.NewLine

                oCn.Open()
                oCmd.Connection = oCn
                oCmd.CommandTimeout = 2000
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = sSqlMain

                With oCmd
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' An empty string is passed as the fallback for a missing row, so callers
                    ' cannot tell a missing row from a failed query without checking
                    ' PublicVariables.Err_.
                    strResult = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(oCmd.ExecuteScalar, "")
                End With
            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                oCmd = Nothing
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            Return strResult
        End Function
#End Region ' Get_RowName
#Region " Get_TR_BankAccount_ID "
        ''' <summary>
        ''' Returns the bank account RowID that the POS row RowID_ belongs to, or -1 when the row is
        ''' missing or the query fails; there is no company filter here either.
        ''' </summary>
        Public Function Get_TR_BankAccount_ID(ByVal RowID_ As Long) As Long
            Dim lngResult As Long = -1
            Dim oCn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim oCmd As SqlCommand = New SqlCommand

            Try
                Dim sSqlMain As String = ""
                sSqlMain &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sSqlMain &= "SELECT A.TR_BankAccount_ID " & ControlChars.NewLine
                sSqlMain &= "FROM TR_BankAccountPOS A" & ControlChars.NewLine
                sSqlMain &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                sSqlMain &= "" & ControlChars.NewLine

                oCn.Open()
                oCmd.Connection = oCn
                oCmd.CommandTimeout = 2000
                oCmd.CommandType = CommandType.Text
                oCmd.CommandText = sSqlMain

                With oCmd
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' -1 is the fallback for a missing row or NULL column, the same marker
                    ' Select_All reads as "all accounts".
                    lngResult = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(oCmd.ExecuteScalar, -1))
                End With
            Catch SqlExp As SqlException
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_TR_BankAccount_ID"
                End With
            Catch Exp As Exception
                ' **** Error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_TR_BankAccount_ID"
                End With
            Finally
                oCmd = Nothing
                If oCn.State = ConnectionState.Open Then oCn.Close()
            End Try
            Return lngResult
        End Function
#End Region ' Get_TR_BankAccount_ID
    End Class
End Namespace
