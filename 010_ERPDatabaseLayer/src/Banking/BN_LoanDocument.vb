Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Banking
    Public Class BN_LoanDocument
#Region "Propertys"
        ''' <summary>
        ''' Prefix joined with each method's name into its MethodName constant, so the ErrRutine
        ''' written to PublicVariables.Err_ on a caught failure reads like
        ''' "ERP_DatabaseLayer.Banking.BN_LoanDocument.Insert_" and points at the class and method
        ''' that recorded it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanDocument."
        ''' <summary>
        ''' Passed to SQL_Builder by every insert, update and delete in this class. The select and
        ''' Get methods spell "BN_LoanDocument" out inside their own SQL text, so renaming the table
        ''' means changing this constant and each of those strings.
        ''' </summary>
        Public Const TableName_ As String = "BN_LoanDocument"
        ''' <summary>
        ''' Column-name constants. The write methods place them in FieldsList arrays that are paired
        ''' by position with FieldsValue arrays, so each constant's text has to match the real
        ''' column name exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_Loan_ID As String = "BN_Loan_ID"
        Public Const BN_Fix_LoanDocumentType_ID As String = "BN_Fix_LoanDocumentType_ID"
        Public Const BN_Fix_LoanAcceptStatus_ID As String = "BN_Fix_LoanAcceptStatus_ID"
        Public Const BN_Customer_ID As String = "BN_Customer_ID"
        ''' <summary>
        ''' TR_ChequeRecD_ID and TR_SafteH_ID are optional links. Insert_ turns a -1 argument into
        ''' NULL for them, and Select_For_Archive joins them to the cheque and TR_SafteH tables for
        ''' display.
        ''' </summary>
        Public Const TR_ChequeRecD_ID As String = "TR_ChequeRecD_ID"
        Public Const TR_SafteH_ID As String = "TR_SafteH_ID"
        Public Const OtherDocumentInfo As String = "OtherDocumentInfo"
        ''' <summary>
        ''' FDateReception is stored as the string the caller passes. FDateDelivery and
        ''' RowDescDelivery are written only by Update_FDateDelivery, which sets them together with
        ''' BN_Customer_ID.
        ''' </summary>
        Public Const FDateReception As String = "FDateReception"
        Public Const FDateDelivery As String = "FDateDelivery"
        Public Const RowDescDelivery As String = "RowDescDelivery"
        Public Const ArchiveInfo As String = "ArchiveInfo"
        ''' <summary>
        ''' IsArchived, ArchivedBy and ArchiveFDate are written only by Update_Archive.
        ''' Select_For_Archive lists only rows whose IsArchived is NULL or False.
        ''' </summary>
        Public Const IsArchived As String = "IsArchived"
        Public Const ArchivedBy As String = "ArchivedBy"
        Public Const ArchiveFDate As String = "ArchiveFDate"
        ''' <summary>
        ''' No method in this class writes IsActive. It is only read, through the IsActive_ filter
        ''' that Select_All and Select_For_Archive turn into an extra AND condition.
        ''' </summary>
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        ''' <summary>
        ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_,
        ''' Update_BN_Fix_LoanAcceptStatus_ID and Update_FDateDelivery fill the Updated and
        ''' FDateUpdate group. Update_Archive and the three single-column updates leave all of them
        ''' untouched.
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Raised by one in the database each time Update_, Update_BN_Fix_LoanAcceptStatus_ID or
        ''' Update_FDateDelivery runs. It is sent as an expression on the current value rather than
        ''' as a number computed here.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
        ''' <summary>
        ''' Both IsTransfered and Transfer_UserName are changed only by their own single-column
        ''' update methods; Insert_ writes neither.
        ''' </summary>
        Public Const IsTransfered As String = "IsTransfered" 'انتقال داده شده به کارتابل 
        Public Const Transfer_UserName As String = "Transfer_UserName"

        ''' <summary>
        ''' Connection and transaction used by every insert, update and delete here. The select, Get
        ''' and count methods ignore them and open their own connection from
        ''' PublicVariables.CnString, so those reads run outside this transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        ''' <summary>
        ''' Write methods read the backing field at call time, so assigning a new transaction here
        ''' takes effect on the next call.
        ''' </summary>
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
        ''' The write methods neither open the connection nor commit or roll back the transaction,
        ''' so the caller passes an open connection and a transaction started on it. On a closed
        ''' connection, ExecuteNonQuery throws InvalidOperationException, which the general Catch
        ''' records in Err_ before the method returns False.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves both Transaction_ and Connection_ as Nothing. The Connection and Transaction
        ''' properties must be set before any write method is called; the read methods work without
        ''' them.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region "Insert Update Delete Procedures"
        ''' <summary>
        ''' Adds one document row to a loan, stamping the current company, user, Farsi date and time
        ''' from the session. It returns True once ExecuteNonQuery completes and False after any
        ''' exception, with details left in PublicVariables.Err_. The new row's RowID is not
        ''' returned.
        ''' </summary>
        Public Function Insert_( _
            ByVal BN_Loan_ID_ As Int64, _
            ByVal BN_Fix_LoanDocumentType_ID_ As Int64, _
            ByVal BN_Fix_LoanAcceptStatus_ID_ As Integer, _
            ByVal TR_ChequeRecD_ID_ As Object, _
            ByVal TR_SafteH_ID_ As Object, _
            ByVal OtherDocumentInfo_ As String, _
            ByVal FDateReception_ As String, _
            ByVal ArchiveInfo_ As String, _
            ByVal RowDesc_ As String, _
            ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

            Const MethodName As String = ClassFullName_ & "Insert_"
            ' Starting at False means every exit through a Catch reports failure; only the last
            ' statement of the Try sets True.
            Insert_ = False
            ' Placeholder so that the Dispose in Finally has an object, even when an exception
            ' occurs before the builder returns its own command.
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                ' -1 is the "no link" input: it becomes DBNull so the column is stored as NULL
                ' instead of -1. The parameters are typed Object so they can hold DBNull. Example:
                ' TR_ChequeRecD_ID_ = -1 with TR_SafteH_ID_ = 57 stores NULL and 57.
                If TR_ChequeRecD_ID_ = -1 Then TR_ChequeRecD_ID_ = DBNull.Value
                If TR_SafteH_ID_ = -1 Then TR_SafteH_ID_ = DBNull.Value

                ' Company and user come from session globals, not from arguments. The row is
                ' therefore always stamped with the current company, which is also the company
                ' that Select_All and Select_For_Archive filter on.
                Dim CompID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim UserID As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Insert date and time are strings produced on the client by
                ' FarsiDate.strFarsiDate and MyFormatTime. InsertServerDateTime is not in the
                ' field list, so nothing here sets it.
                Dim FDateInsert__ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert__ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' FieldsList(i) names the column that receives FieldsValue(i), so both arrays must
                ' keep the same order and length, 14 entries each. Inserting a column in one array
                ' and not the other shifts every later value into the wrong column.
                Dim FieldsList() As Object = {GN_Company_ID, _
                                             BN_Loan_ID, _
                                             BN_Fix_LoanDocumentType_ID, _
                                             BN_Fix_LoanAcceptStatus_ID, _
                                             TR_ChequeRecD_ID, _
                                             TR_SafteH_ID, _
                                             OtherDocumentInfo, _
                                             FDateReception, _
                                             ArchiveInfo, _
                                             RowDesc, _
                                             InsertedBy, _
                                             FDateInsert, _
                                             FTimeInsert, _
                                             UniqueIdentifierValue}

                Dim FieldsValue() As Object = {CompID, _
                                              BN_Loan_ID_, _
                                              BN_Fix_LoanDocumentType_ID_, _
                                              BN_Fix_LoanAcceptStatus_ID_, _
                                              TR_ChequeRecD_ID_, _
                                              TR_SafteH_ID_, _
                                              OtherDocumentInfo_, _
                                              FDateReception_, _
                                              ArchiveInfo_, _
                                              RowDesc_, _
                                              UserID, _
                                              FDateInsert__, _
                                              FTimeInsert__, _
                                              UniqueIdentifierValue_}
                ' The builder returns a new command that replaces the placeholder. Connection,
                ' transaction and timeout are set only afterwards because the builder receives
                ' just the table, fields and values.
                Sql_Command = SQL_Builder.Build_Insert_Command(TableName_, FieldsList, FieldsValue)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                ' 300 seconds, ten times the 30-second ADO.NET default that the Update methods
                ' keep.
                Sql_Command.CommandTimeout = 300
                Sql_Command.ExecuteNonQuery()

                Insert_ = True
            Catch Ex_SQL As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex_SQL.Message
                    .ErrNumber = Err.Number & "/" & Ex_SQL.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                ' Runs on success and failure. Only the command is disposed; the connection
                ' belongs to the caller and stays open.
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the editable fields of one document selected by RowID: accept status, other
        ''' info, reception date, archive info and description, plus the update audit columns. Loan,
        ''' type, company, cheque, TR_SafteH and delivery fields are not touched. The affected-row
        ''' count is not checked, so a RowID matching no row still returns True.
        ''' </summary>
        Public Function Update_( _
            ByVal RowID_ As Int64, _
            ByVal BN_Fix_LoanAcceptStatus_ID_ As Integer, _
            ByVal OtherDocumentInfo_ As String, _
            ByVal FDateReception_ As String, _
            ByVal ArchiveInfo_ As String, _
            ByVal RowDesc_ As String _
            ) As Boolean

            Const MethodName As String = ClassFullName_ & "Update_"
            Update_ = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                Dim UserID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate__ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate__ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' These two values carry an SQL expression behind the <<Sql_Keyword>> marker
                ' instead of a plain value: the server's GETDATE() and the row's current
                ' RowUpdateVersion plus one, so a version of 4 becomes 5. They travel in
                ' FieldsValue like ordinary values, and SQL_Builder decides how they appear in the
                ' statement.
                Dim UpdateServerDateTime__ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion__ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Ten columns paired by position with the ten values below; UpdatedBy receives
                ' UserID from the session.
                Dim FieldsList() As Object = {BN_Fix_LoanAcceptStatus_ID, _
                                             OtherDocumentInfo, _
                                             FDateReception, _
                                             ArchiveInfo, _
                                             RowDesc, _
                                             UpdatedBy, _
                                             FDateUpdate, _
                                             FTimeUpdate, _
                                             UpdateServerDateTime, _
                                             RowUpdateVersion}

                Dim FieldsValue() As Object = {BN_Fix_LoanAcceptStatus_ID_, _
                                              OtherDocumentInfo_, _
                                              FDateReception_, _
                                              ArchiveInfo_, _
                                              RowDesc_, _
                                              UserID, _
                                              FDateUpdate__, _
                                              FTimeUpdate__, _
                                              UpdateServerDateTime__, _
                                              RowUpdateVersion__}

                ' The builder receives only this text, not RowID_, so the parameter added after it
                ' must use the same name @RowID. Renaming one side alone leaves the parameter
                ' unbound, and the update fails with a SqlException recorded in Err_.
                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)

                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Sql_Command.ExecuteNonQuery()

                Update_ = True
            Catch Ex_SQL As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex_SQL.Message
                    .ErrNumber = Err.Number & "/" & Ex_SQL.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Narrower form of Update_ that changes only the accept status and the description, plus
        ''' the update audit columns. RowDesc is overwritten even when the caller has no new text,
        ''' so passing the existing description keeps it.
        ''' </summary>
        Public Function Update_BN_Fix_LoanAcceptStatus_ID( _
           ByVal RowID_ As Int64, _
           ByVal BN_Fix_LoanAcceptStatus_ID_ As Integer, _
           ByVal RowDesc_ As String _
           ) As Boolean

            Const MethodName As String = ClassFullName_ & "Update_BN_Fix_LoanAcceptStatus_ID"
            Update_BN_Fix_LoanAcceptStatus_ID = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                Dim UserID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate__ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate__ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime__ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion__ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Seven columns and seven values, paired by position as in Update_.
                Dim FieldsList() As Object = {BN_Fix_LoanAcceptStatus_ID, _
                                             RowDesc, _
                                             UpdatedBy, _
                                             FDateUpdate, _
                                             FTimeUpdate, _
                                             UpdateServerDateTime, _
                                             RowUpdateVersion}

                Dim FieldsValue() As Object = {BN_Fix_LoanAcceptStatus_ID_, _
                                              RowDesc_, _
                                              UserID, _
                                              FDateUpdate__, _
                                              FTimeUpdate__, _
                                              UpdateServerDateTime__, _
                                              RowUpdateVersion__}

                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)

                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Sql_Command.ExecuteNonQuery()

                Update_BN_Fix_LoanAcceptStatus_ID = True
            Catch Ex_SQL As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex_SQL.Message
                    .ErrNumber = Err.Number & "/" & Ex_SQL.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Records or clears delivery details: customer, delivery date and delivery description.
        ''' All three are typed Object so that DBNull can be stored through them.
        ''' </summary>
        Public Function Update_FDateDelivery( _
           ByVal RowID_ As Int64, _
           ByVal BN_Customer_ID_ As Object, _
           ByVal FDateDelivery_ As Object, _
           ByVal RowDescDelivery_ As Object _
           ) As Boolean

            Const MethodName As String = ClassFullName_ & "Update_FDateDelivery"
            Update_FDateDelivery = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                ' The same -1 sentinel as in Insert_: a customer id of -1 is stored as NULL.
                If BN_Customer_ID_ = -1 Then BN_Customer_ID_ = DBNull.Value
                ' An empty delivery date means "no delivery", so all three delivery columns are
                ' cleared together whatever else was passed. Example: ("", 42, "note") stores
                ' NULL, NULL, NULL. A non-empty date with customer -1 stores the date and note
                ' with a NULL customer.
                If FDateDelivery_ = "" Then
                    FDateDelivery_ = DBNull.Value
                    BN_Customer_ID_ = DBNull.Value
                    RowDescDelivery_ = DBNull.Value
                End If

                Dim UserID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate__ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate__ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime__ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion__ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Eight columns paired with eight values. The delivery columns come first and the
                ' audit columns follow, as in the other audited updates.
                Dim FieldsList() As Object = {BN_Customer_ID, _
                                             FDateDelivery, _
                                             RowDescDelivery, _
                                             UpdatedBy, _
                                             FDateUpdate, _
                                             FTimeUpdate, _
                                             UpdateServerDateTime, _
                                             RowUpdateVersion}

                Dim FieldsValue() As Object = {BN_Customer_ID_, _
                                              FDateDelivery_, _
                                              RowDescDelivery_, _
                                              UserID, _
                                              FDateUpdate__, _
                                              FTimeUpdate__, _
                                              UpdateServerDateTime__, _
                                              RowUpdateVersion__}

                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)

                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Sql_Command.ExecuteNonQuery()

                Update_FDateDelivery = True
            Catch Ex_SQL As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex_SQL.Message
                    .ErrNumber = Err.Number & "/" & Ex_SQL.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Marks one document archived: ArchivedBy takes the session user, IsArchived is set to
        ''' True, and ArchiveFDate and ArchiveInfo take the caller's values. ArchiveInfo is also
        ''' written by Insert_ and Update_, so this call overwrites it. UpdatedBy and
        ''' RowUpdateVersion are not changed, and nothing in this class sets IsArchived back to
        ''' False.
        ''' </summary>
        Public Function Update_Archive( _
            ByVal RowID_ As Int64, _
            ByVal ArchiveFDate_ As String, _
            ByVal ArchiveInfo_ As String _
            ) As Boolean

            Const MethodName As String = ClassFullName_ & "Update_Archive"
            Update_Archive = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                Dim UserID As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Held in a typed Boolean local so FieldsValue receives the value True rather than
                ' a string.
                Dim IsArchived__ As Boolean = True

                Dim FieldsList() As Object = {ArchivedBy, _
                                             IsArchived, _
                                             ArchiveFDate, _
                                             ArchiveInfo}

                Dim FieldsValue() As Object = {UserID, _
                                              IsArchived__, _
                                              ArchiveFDate_, _
                                              ArchiveInfo_}

                Dim Where As String = "(RowID = @RowID)"
                ' Four columns and four values; the row is picked by @RowID as in the other
                ' updates.
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)

                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Sql_Command.ExecuteNonQuery()

                Update_Archive = True
            Catch Ex_SQL As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Ex_SQL.Message
                    .ErrNumber = Err.Number & "/" & Ex_SQL.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Sets only IsTransfered. Unlike Update_ and Update_Archive, success here requires
        ''' ExecuteNonQuery to report at least one affected row. A RowID that matches nothing
        ''' returns False without writing to Err_, so Err_ may still hold an earlier error.
        ''' </summary>
        Public Function Update_IsTransfered(ByVal RowID_ As Int64, ByVal IsTransfered_ As Boolean) As Boolean
            Const MethodName As String = ClassFullName_ & "Update_IsTransfered"
            Update_IsTransfered = False
            Dim Sql_Command As SqlCommand = New SqlCommand()
            Try
                ' One-entry arrays; no audit columns are added, so UpdatedBy and RowUpdateVersion
                ' keep their old values.
                Dim FieldsList() As Object = {IsTransfered}
                Dim FieldsValue() As Object = {IsTransfered_}

                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_

                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                If Sql_Command.ExecuteNonQuery > 0 Then
                    Update_IsTransfered = True
                End If
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Stores Transfer_UserName alone, with the same rule as Update_IsTransfered: True only
        ''' when at least one row was affected. The two columns are written in separate statements,
        ''' so a caller updating both keeps them consistent through the shared transaction.
        ''' </summary>
        Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
            Const MethodName As String = ClassFullName_ & "Update_Transfer_UserName"
            Update_Transfer_UserName = False
            Dim Sql_Command As SqlCommand = New SqlCommand()
            Try
                Dim FieldsList() As Object = {Transfer_UserName}
                Dim FieldsValue() As Object = {Transfer_UserName_}

                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_

                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                If Sql_Command.ExecuteNonQuery > 0 Then
                    Update_Transfer_UserName = True
                End If
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Changes the document type alone and returns True only when a row was affected. It does
        ''' not call IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6, so any one-per-loan rule for types
        ''' 5 and 6 must be checked before calling.
        ''' </summary>
        Public Function Update_BN_Fix_LoanDocumentType_ID(ByVal RowID_ As Int64, _
                                                          ByVal BN_Fix_LoanDocumentType_ID_ As Integer) As Boolean
            Const MethodName As String = ClassFullName_ & "Update_BN_Fix_LoanDocumentType_ID"
            Update_BN_Fix_LoanDocumentType_ID = False
            Dim Sql_Command As SqlCommand = New SqlCommand()
            Try
                Dim FieldsList() As Object = {BN_Fix_LoanDocumentType_ID}
                Dim FieldsValue() As Object = {BN_Fix_LoanDocumentType_ID_}

                Dim Where As String = "(RowID = @RowID)"
                Sql_Command = SQL_Builder.Build_Update_Command(TableName_, FieldsList, FieldsValue, Where)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_

                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                If Sql_Command.ExecuteNonQuery > 0 Then
                    Update_BN_Fix_LoanDocumentType_ID = True
                End If
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes the row whose RowID equals RowID_ through a builder-made delete. The
        ''' affected-row count is not checked, so an unknown RowID still returns True. The delete
        ''' runs in the caller's transaction, so a rollback there restores the row.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Const MethodName As String = ClassFullName_ & "Delete_"
            Delete_ = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                Dim FieldsList() As Object = {RowID}
                Dim FieldsValue() As Object = {RowID_}
                Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, FieldsList, FieldsValue)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                Sql_Command.CommandTimeout = 300
                Sql_Command.ExecuteNonQuery()

                Delete_ = True
            Catch SQL_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SQL_Ex.Message
                    .ErrNumber = Err.Number & "/" & SQL_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes every document of one loan in a single statement; a loan with three documents
        ''' loses all three. It returns True for a loan with none. Get_Count_By_BN_Loan_ID can
        ''' report how many rows exist beforehand.
        ''' </summary>
        Public Function Delete_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Boolean
            Const MethodName As String = ClassFullName_ & "Delete_By_BN_Loan_ID"
            Delete_By_BN_Loan_ID = False
            Dim Sql_Command As SqlCommand = New SqlCommand()

            Try
                Dim FieldsList() As Object = {BN_Loan_ID}
                Dim FieldsValue() As Object = {BN_Loan_ID_}
                Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, FieldsList, FieldsValue)
                Sql_Command.Connection = Connection_
                Sql_Command.Transaction = Transaction_
                Sql_Command.CommandTimeout = 300
                Sql_Command.ExecuteNonQuery()

                Delete_By_BN_Loan_ID = True
            Catch SQL_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SQL_Ex.Message
                    .ErrNumber = Err.Number & "/" & SQL_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
            End Try
        End Function
#End Region

#Region "Select Procedures"
        ''' <summary>
        ''' Reads one document's row by RowID on a fresh connection, outside this instance's
        ''' transaction. A query that matches nothing still yields a table with columns and zero
        ''' rows; only a failure yields the column-less table returned at the end.
        ''' </summary>
        Public Function Select_By_RowID( _
        ByVal RowID_ As Int64 _
        ) As DataTable

            Const MethodName As String = ClassFullName_ & "Select_By_RowID"
            Dim Ds As DataSet = New DataSet
            Dim Sql_Da As SqlDataAdapter = New SqlDataAdapter
            ' Each call opens its own connection from PublicVariables.CnString; Finally closes it
            ' only if Open succeeded.
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand


            Try
                Sql_Cn.Open()

                Dim Where As String = "RowID = @RowID"
                Sql_Command = SQL_Builder.Build_SelectAll_Command(TableName_, Where)
                Sql_Command.Connection = Sql_Cn
                ' 2000 seconds, far above the 300 used by Insert_ and the delete methods.
                Sql_Command.CommandTimeout = 2000
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Sql_Da.SelectCommand = Sql_Command
                Sql_Da.Fill(Ds)
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
                Sql_Da.Dispose()
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

            ' After an exception, Fill never ran and Ds has no tables, so an empty DataTable is
            ' returned and the error is visible only in PublicVariables.Err_.
            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Lists the documents of one loan in the current company, with the customer's person code
        ''' and name, the captions of accept status and document type, and the names of the
        ''' inserting and updating users. IsActive_ adds an optional filter, and Where_ filters the
        ''' result from outside.
        ''' </summary>
        Public Function Select_All( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal BN_Loan_ID_ As Int64, _
            ByVal Where_ As String _
            ) As DataTable

            Const MethodName As String = ClassFullName_ & "Select_All"
            Dim Ds As DataSet = New DataSet
            Dim Sql_Da As SqlDataAdapter = New SqlDataAdapter
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                ' Each clause starts with "and" because it is appended after the company and loan
                ' conditions. An IsActive_ value outside the three cases leaves the clause empty,
                ' which behaves like All.
                Dim IsActiveClause As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveClause = ""
                    Case Enums.IsActive.Yes
                        IsActiveClause = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        IsActiveClause = "and (A.IsActive=0)"
                End Select

                Dim Sql As String = ""
                ' Every fragment ends in CR LF, so the concatenated pieces never run into each
                ' other and each SQL line stays separate.
                Sql += "SELECT A.*" & Chr(13) & Chr(10)
                Sql += ",P.RowCode AS GN_Person_ID_C" & Chr(13) & Chr(10)
                Sql += ",P.RowName AS GN_Person_ID_N" & Chr(13) & Chr(10)
                'اعتبارسنجی
                Sql += ",FLAS.Caption AS BN_Fix_LoanAcceptStatus_ID_N" & Chr(13) & Chr(10)
                Sql += ",FLDT.Caption AS BN_Fix_LoanDocumentType_ID_N" & Chr(13) & Chr(10)
                'اعتبارسنجی

                Sql += ",U1.RowName AS InsertedBy_N" & Chr(13) & Chr(10)
                Sql += ",U2.RowName AS UpdatedBy_N" & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A " & Chr(13) & Chr(10)
                ' The person is reached through the document's own BN_Customer_ID, which Insert_
                ' does not write and only Update_FDateDelivery sets. Person code and name are
                ' therefore NULL for documents with no customer stored.
                Sql += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & Chr(13) & Chr(10)
                'اعتبارسنجی
                Sql += "LEFT JOIN BN_Fix_LoanDocumentType FLDT ON A.BN_Fix_LoanDocumentType_ID = FLDT.RowID" & Chr(13) & Chr(10)
                ' Every join is LEFT, so a document still appears when a lookup row is missing,
                ' with the related caption or name left NULL.
                Sql += "LEFT JOIN BN_Fix_LoanAcceptStatus FLAS ON A.BN_Fix_LoanAcceptStatus_ID = FLAS.RowID" & Chr(13) & Chr(10)
                'اعتبارسنجی

                Sql += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)

                ' Company and loan arrive as parameters; only the IsActive clause and Where_ are
                ' spliced in as text.
                Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                Sql += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & Chr(13) & Chr(10)
                Sql += IsActiveClause & Chr(13) & Chr(10)

                Dim Sql_All As String = ""
                ' READ UNCOMMITTED lets this read see rows from other connections' open
                ' transactions that are not yet committed, and not wait on their locks.
                Sql_All += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql_All += "SELECT * FROM " & Chr(13) & Chr(10)
                ' The inner query becomes derived table Q, so Where_ must refer to its output
                ' column names, such as GN_Person_ID_N or InsertedBy_N, without the A. prefix.
                ' Where_ must begin with AND: "AND (Q.IsArchived = 1)" gives "WHERE (1=1) AND
                ' (Q.IsArchived = 1)", and an empty Where_ keeps every row. Where_ is inserted as
                ' raw text.
                Sql_All += "(" & Sql & ")Q" & Chr(13) & Chr(10)
                Sql_All += "WHERE (1=1) " & Chr(13) & Chr(10)
                Sql_All += Where_ & Chr(13) & Chr(10)
                Sql_All += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()

                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql_All
                With Sql_Command.Parameters
                    ' The company id comes from the session, so a loan of another company returns
                    ' no rows.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With

                Sql_Da.SelectCommand = Sql_Command
                Sql_Da.Fill(Ds)
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
                Sql_Da.Dispose()
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Lists not-yet-archived documents across all loans of the current company whose loan has
        ''' BN_Fix_LoanStatus_ID = 3. Each row adds the account number, loan number, paid date and
        ''' total, the document type caption, cheque header details, TR_SafteH details and user
        ''' names.
        ''' </summary>
        Public Function Select_For_Archive( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal Where_ As String _
            ) As DataTable

            Const MethodName As String = ClassFullName_ & "Select_For_Archive"
            Dim Ds As DataSet = New DataSet
            Dim Sql_Da As SqlDataAdapter = New SqlDataAdapter
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim IsActiveClause As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveClause = ""
                    Case Enums.IsActive.Yes
                        IsActiveClause = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        IsActiveClause = "and (A.IsActive=0)"
                End Select

                Dim Sql As String = ""
                ' Column aliases carry TR_CRH_ and TR_SH_ prefixes so the cheque and TR_SafteH
                ' columns named Serial and Tot stay distinct inside derived table Q.
                Sql += "SELECT A.*" & Chr(13) & Chr(10)
                Sql += ",BA.AccountNo" & Chr(13) & Chr(10)
                Sql += ",P.RowCode AS GN_Person_ID_C" & Chr(13) & Chr(10)
                Sql += ",P.RowName AS GN_Person_ID_N" & Chr(13) & Chr(10)
                Sql += ",L.PaidFDate" & Chr(13) & Chr(10)
                Sql += ",L.LoanNo" & Chr(13) & Chr(10)
                Sql += ",L.DueTot" & Chr(13) & Chr(10)
                Sql += ",FLDT.Caption AS BN_Fix_LoanDocumentType_ID_N" & Chr(13) & Chr(10)
                'مشخصات چک
                Sql += ",TR_CRH.Serial AS TR_CRH_Serial" & Chr(13) & Chr(10)
                Sql += ",TR_CRH.Tot AS TR_CRH_Tot" & Chr(13) & Chr(10)
                Sql += ",TR_CRH.BankName AS TR_CRH_BankName" & Chr(13) & Chr(10)
                Sql += ",TR_CRH.ShobeName AS TR_CRH_ShobeName" & Chr(13) & Chr(10)
                Sql += ",TR_CRH.BankAccountNo AS TR_CRH_BankAccountNo" & Chr(13) & Chr(10)
                ' An SQL line comment inside the query text. The CR LF after it ends the comment;
                ' removing that line break would comment out the ",TR_SH.Serial" column that
                ' follows.
                Sql += "--مشخصات سفته" & Chr(13) & Chr(10)
                Sql += ",TR_SH.Serial AS TR_SH_Serial" & Chr(13) & Chr(10)
                Sql += ",TR_SH.Seri AS TR_SH_Seri" & Chr(13) & Chr(10)
                Sql += ",TR_SH.Price AS TR_SH_Price" & Chr(13) & Chr(10)
                Sql += ",TR_SH.Tot AS TR_SH_Tot" & Chr(13) & Chr(10)

                Sql += ",U1.RowName AS InsertedBy_N" & Chr(13) & Chr(10)
                Sql += ",U2.RowName AS UpdatedBy_N" & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A " & Chr(13) & Chr(10)
                ' The loan is joined first because its status, number and dates feed both the
                ' output and the status filter, and its request detail leads to the account.
                Sql += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_LoanRequestD LRD ON L.BN_LoanRequestD_ID = LRD.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & Chr(13) & Chr(10)
                ' Here the person comes from the account owner flagged IsDefaultOwner, reached
                ' through loan, request detail, request header and account, not from
                ' A.BN_Customer_ID as in Select_All. An account with several rows flagged as
                ' default owner repeats the document once per owner.
                Sql += "LEFT JOIN BN_AccountOwner AO ON BA.RowID = AO.BN_Account_ID AND AO.IsDefaultOwner = 'True'" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_Customer C ON AO.BN_Customer_ID = C.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_Fix_LoanDocumentType FLDT ON A.BN_Fix_LoanDocumentType_ID = FLDT.RowID" & Chr(13) & Chr(10)
                'مشخصات چک
                Sql += "LEFT JOIN TR_ChequeRecD TR_CRD ON A.TR_ChequeRecD_ID = TR_CRD.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN TR_ChequeRecH TR_CRH ON TR_CRD.TR_ChequeRecH_ID = TR_CRH.RowID" & Chr(13) & Chr(10)
                'مشخصات سفته
                Sql += "LEFT JOIN TR_SafteH TR_SH ON A.TR_SafteH_ID = TR_SH.RowID" & Chr(13) & Chr(10)

                Sql += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & Chr(13) & Chr(10)

                Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                ' ISNULL counts a NULL IsArchived as False, so both untouched rows and rows
                ' explicitly False are listed. Once Update_Archive sets True, the row leaves this
                ' list.
                Sql += "AND (ISNULL(A.IsArchived,'False') = 'False')" & Chr(13) & Chr(10)
                ' A condition on L in WHERE drops documents whose loan row is missing, so the LEFT
                ' JOIN to BN_Loan acts as a required match here.
                Sql += "AND (L.BN_Fix_LoanStatus_ID = 3)" & Chr(13) & Chr(10)
                Sql += IsActiveClause & Chr(13) & Chr(10)

                Dim Sql_All As String = ""
                Sql_All += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql_All += "SELECT * FROM " & Chr(13) & Chr(10)
                Sql_All += "(" & Sql & ")Q" & Chr(13) & Chr(10)
                Sql_All += "WHERE (1=1) " & Chr(13) & Chr(10)
                Sql_All += Where_ & Chr(13) & Chr(10)
                Sql_All += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql_All
                With Sql_Command.Parameters
                    ' Only the company is parameterised; unlike Select_All there is no loan
                    ' argument.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                Sql_Da.SelectCommand = Sql_Command
                Sql_Da.Fill(Ds)
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command.Dispose()
                Sql_Da.Dispose()
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

            If Ds.Tables.Count = 0 Then Return New DataTable
            Return Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns one document's BN_Fix_LoanDocumentType_ID. -1 is both the starting result, kept
        ''' when an exception is caught, and the fallback handed to GetNumericValue. ExecuteScalar
        ''' gives Nothing when no row matches and DBNull when the column is NULL. No company filter
        ''' is applied.
        ''' </summary>
        Public Function Get_BN_Fix_LoanDocumentType_ID(ByVal RowID_ As Int64) As Int64

            Const MethodName As String = ClassFullName_ & "Get_BN_Fix_LoanDocumentType_ID"
            Get_BN_Fix_LoanDocumentType_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT A.BN_Fix_LoanDocumentType_ID " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Get_BN_Fix_LoanDocumentType_ID = CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                ' Drops the command reference and closes the connection only if Open had
                ' succeeded; an Open failure leaves it closed and is recorded in Err_.
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Returns the cheque detail id stored on one document. The -1 fallback matches the
        ''' sentinel Insert_ turns into NULL, so the value can be passed back to Insert_ unchanged.
        ''' </summary>
        Public Function Get_TR_ChequeRecD_ID(ByVal RowID_ As Int64) As Int64

            Const MethodName As String = ClassFullName_ & "Get_TR_ChequeRecD_ID"
            Get_TR_ChequeRecD_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT A.TR_ChequeRecD_ID " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Get_TR_ChequeRecD_ID = CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Follows the document's cheque detail to its TR_ChequeRecH_ID. Because the join is LEFT,
        ''' a document without a cheque still yields a row, but its header id is NULL and is handed
        ''' to GetNumericValue with the -1 fallback.
        ''' </summary>
        Public Function Get_TR_ChequeRecH_ID(ByVal RowID_ As Int64) As Int64

            Const MethodName As String = ClassFullName_ & "Get_TR_ChequeRecH_ID"
            Get_TR_ChequeRecH_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT CRD.TR_ChequeRecH_ID " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN TR_ChequeRecD CRD ON A.TR_ChequeRecD_ID = CRD.RowID" & Chr(13) & Chr(10)
                Sql += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Get_TR_ChequeRecH_ID = CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Returns the TR_SafteH_ID stored on one document, with the same -1 fallback and failure
        ''' result as Get_TR_ChequeRecD_ID.
        ''' </summary>
        Public Function Get_TR_SafteH_ID(ByVal RowID_ As Int64) As Int64

            Const MethodName As String = ClassFullName_ & "Get_TR_SafteH_ID"
            Get_TR_SafteH_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT A.TR_SafteH_ID " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.RowID = @RowID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
                Get_TR_SafteH_ID = CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Returns the type of one document on the loan whose type is 5 or 6. TOP(1) has no ORDER
        ''' BY, so when the loan has both a 5 and a 6, which one comes back is not fixed. No company
        ''' filter is applied, and the value is narrowed to Int32 with CInt.
        ''' </summary>
        Public Function Get_BN_Fix_LoanDocumentType_ID_5_OR_6( _
            ByVal BN_Loan_ID_ As Int64 _
            ) As Int32

            Const MethodName As String = ClassFullName_ & "Get_BN_Fix_LoanDocumentType_ID_5_OR_6"
            Get_BN_Fix_LoanDocumentType_ID_5_OR_6 = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT TOP(1) A.BN_Fix_LoanDocumentType_ID " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & Chr(13) & Chr(10)
                Sql += "AND ((A.BN_Fix_LoanDocumentType_ID = 5) OR (A.BN_Fix_LoanDocumentType_ID = 6))" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With
                Get_BN_Fix_LoanDocumentType_ID_5_OR_6 = CInt(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' True when no other document of the current company on the same loan has type 5 or 6.
        ''' RowID_ is excluded so an edited row does not count against itself. Example: loan rows 10
        ''' (type 5) and 11 (type 3) give True for RowID_ 10 and False for RowID_ 12. The fallback
        ''' is 0, and an exception leaves False.
        ''' </summary>
        Public Function IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6( _
            ByVal BN_Loan_ID_ As Int64, _
            ByVal RowID_ As Int64 _
            ) As Boolean

            Const MethodName As String = ClassFullName_ & "IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6"
            IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6 = False
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT COUNT(*) " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & Chr(13) & Chr(10)
                Sql += "AND (A.BN_Loan_ID = @BN_Loan_ID)" & Chr(13) & Chr(10)
                Sql += "AND ((A.BN_Fix_LoanDocumentType_ID = 5) OR (A.BN_Fix_LoanDocumentType_ID = 6))" & Chr(13) & Chr(10)
                Sql += "AND (A.RowID <> @RowID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                    .AddWithValue("@RowID", RowID_)
                End With
                ' Zero matching rows means unique; any positive count, or a non-zero value from
                ' GetNumericValue, falls to the False branch.
                If CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), 0)) = 0 Then
                    IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6 = True
                Else
                    IsUnique_BN_Fix_LoanDocumentType_ID_5_OR_6 = False
                End If
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Counts all documents of a loan regardless of company, status or archive flag. -1 is the
        ''' failure result, distinct from a real count of 0.
        ''' </summary>
        Public Function Get_Count_By_BN_Loan_ID( _
            ByVal BN_Loan_ID_ As Int64 _
            ) As Int32

            Const MethodName As String = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
            Get_Count_By_BN_Loan_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT COUNT(*) " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With
                Get_Count_By_BN_Loan_ID = CInt(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Counts documents over every loan created from one request detail. The WHERE condition on
        ''' L excludes documents whose loan row is missing, so only loans linked to that detail
        ''' contribute.
        ''' </summary>
        Public Function Get_Count_By_BN_LoanRequestD_ID( _
            ByVal BN_LoanRequestD_ID_ As Int64 _
            ) As Int32

            Const MethodName As String = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID"
            Get_Count_By_BN_LoanRequestD_ID = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT COUNT(*) " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & Chr(13) & Chr(10)
                Sql += "WHERE (L.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                End With
                Get_Count_By_BN_LoanRequestD_ID = CInt(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Counts documents of one loan whose BN_Fix_LoanAcceptStatus_ID is 1 or 4. A result of 0
        ''' means none of that loan's documents is in either status; -1 means the query failed.
        ''' </summary>
        Public Function Get_Count_By_BN_Loan_ID_NotAccepted( _
            ByVal BN_Loan_ID_ As Int64 _
            ) As Int32

            Const MethodName As String = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
            Get_Count_By_BN_Loan_ID_NotAccepted = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT COUNT(*) " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & Chr(13) & Chr(10)
                Sql += "AND (A.BN_Fix_LoanAcceptStatus_ID IN(1,4) )" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With
                Get_Count_By_BN_Loan_ID_NotAccepted = CInt(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

        ''' <summary>
        ''' Same status filter (1 or 4) as Get_Count_By_BN_Loan_ID_NotAccepted, counted across every
        ''' loan of one request detail, through the same loan join as
        ''' Get_Count_By_BN_LoanRequestD_ID.
        ''' </summary>
        Public Function Get_Count_By_BN_LoanRequestD_ID_NotAccepted( _
            ByVal BN_LoanRequestD_ID_ As Int64 _
            ) As Int32

            Const MethodName As String = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID"
            Get_Count_By_BN_LoanRequestD_ID_NotAccepted = -1
            Dim Sql_Cn As SqlConnection = New SqlConnection(PublicVariables.CnString)
            Dim Sql_Command As SqlCommand = New SqlCommand

            Try
                Dim Sql As String = ""
                Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & Chr(13) & Chr(10)
                Sql += "SELECT COUNT(*) " & Chr(13) & Chr(10)
                Sql += "FROM BN_LoanDocument A" & Chr(13) & Chr(10)
                Sql += "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & Chr(13) & Chr(10)
                Sql += "WHERE (L.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & Chr(13) & Chr(10)
                Sql += "AND (A.BN_Fix_LoanAcceptStatus_ID IN(1,4) )" & Chr(13) & Chr(10)
                Sql += "" & Chr(13) & Chr(10)

                Sql_Cn.Open()
                Sql_Command.Connection = Sql_Cn
                Sql_Command.CommandTimeout = 2000
                Sql_Command.CommandType = CommandType.Text
                Sql_Command.CommandText = Sql
                With Sql_Command.Parameters
                    .AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                End With
                Get_Count_By_BN_LoanRequestD_ID_NotAccepted = CInt(Validating.GetNumericValue(Sql_Command.ExecuteScalar(), -1))
            Catch Sql_Ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = Err.Number & "/" & Sql_Ex.ErrorCode
                    .ErrRutine = MethodName
                End With
            Catch Ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = MethodName
                End With
            Finally
                Sql_Command = Nothing
                If Sql_Cn.State = ConnectionState.Open Then
                    Sql_Cn.Close()
                End If
            End Try

        End Function

#End Region

#Region "CanEdit CanDelete IsValid"
        ''' <summary>
        ''' Clears the shared error record and then sets the result to True. The IsShowErrMsg_
        ''' branch calls MsgErr only when the result is False, and RowID_ is not read.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            Const MethodName As String = ClassFullName_ & "CanEdit"

            PublicVariables.Err_.ClearErr()

            CanEdit = True
            If Not CanEdit And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End Function

        ''' <summary>
        ''' Same shape as CanEdit: clears PublicVariables.Err_, returns True, and shows MsgErr only
        ''' for a False result. Delete_ and Delete_By_BN_Loan_ID do not consult it.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanDelete = False
            Const MethodName As String = ClassFullName_ & "CanDelete"

            PublicVariables.Err_.ClearErr()

            CanDelete = True
            If Not CanDelete And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
        End Function
#End Region

    End Class
End Namespace
