' Stores and changes rows of the BN_Loan table through SqlCommand objects that the imported
' SQL_Builder helpers create from two parallel arrays: one of column-name constants and one of
' values. Every method copies the shared Connection_ and Transaction_ fields onto its command, so
' these must be set through the constructor or the properties before any call. Insert_ and Update_
' derive the installment, fee, paid and due amounts from the loan total, the payment count and the
' fee percent. The narrower Update methods each overwrite one or two columns of a row chosen by
' RowID. No method throws: each returns True on success, or False after filling Err_ with the
' message, number and routine name.
Imports System.Data.SqlClient

Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaSQL.SQL_MetaDataProvider
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.Common.Numbers
Imports WelmeviaLibrary.WelmeviaException
Imports WelmeviaLibrary.FarsiDate

Imports ERP_Common.SysVariables
Imports ERP_Common.PublicVariables

Namespace Banking
    Partial Public Class BN_Loan

#Region "Class Info"
        ''' <summary>
        ''' Prefix joined with each method name to form Err_.ErrRutine, so a reported failure names
        ''' the routine that raised it.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Loan."
        ''' <summary>
        ''' Table name handed to Build_Insert_Command and Build_Update_Command by every method.
        ''' </summary>
        Public Const TableName_ As String = "BN_Loan"
        ''' <summary>
        ''' Each constant below holds the text of one column name. Methods put these constants into
        ''' their field arrays, so renaming a column means changing only the constant's value.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_LoanRequestD_ID As String = "BN_LoanRequestD_ID"
        Public Const BN_Fix_LoanType_ID As String = "BN_Fix_LoanType_ID"
        Public Const BN_LoanFor_ID As String = "BN_LoanFor_ID"
        Public Const BN_Fix_LoanType2_ID As String = "BN_Fix_LoanType2_ID"
        Public Const BN_Fix_LoanStatus_ID As String = "BN_Fix_LoanStatus_ID"
        Public Const BN_Fix_LoanWageType_ID As String = "BN_Fix_LoanWageType_ID"
        Public Const AC_AccountFloat_ID As String = "AC_AccountFloat_ID"
        Public Const LoanNo As String = "LoanNo"
        Public Const LoanTot As String = "LoanTot"
        Public Const PaymentCount As String = "PaymentCount"
        Public Const PaymentTot As String = "PaymentTot"
        Public Const WagePercent As String = "WagePercent"
        Public Const WageTot As String = "WageTot"
        Public Const FDate As String = "FDate"
        Public Const TurnFDate As String = "TurnFDate"
        Public Const TurnFTime As String = "TurnFTime"
        Public Const PaidFDate As String = "PaidFDate"
        Public Const PaidTot As String = "PaidTot"
        Public Const PaidBy As String = "PaidBy"
        Public Const DueTot As String = "DueTot"
        Public Const IsSettlement As String = "IsSettlement"
        Public Const IsAlaramOnDueDate As String = "IsAlaramOnDueDate"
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
        Public Const IsTransfered As String = "IsTransfered"
        Public Const Transfer_UserName As String = "Transfer_UserName"
        Public Const Transfer_LoanNo As String = "Transfer_LoanNo"


        ''' <summary>
        ''' اين خاصيت زماني ست مي شود که متد به صورت تراکنشي اجرا شود
        ''' , در غير اينصورت يعني در حالت استفاده عادي مقدار نادرست خود را دارد
        ''' </summary>
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Copied onto every command just before it runs. When it is set, it must belong to the
        ''' same SqlConnection as Connection, because ADO.NET rejects a command whose transaction
        ''' and connection differ. Leaving it Nothing runs commands outside any transaction.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' براي متدهايي که اينست متد دارند مي توان پارامتر ارتباط با بانک اطلاعاتي را هم از اين طريق به آنها ارسال کرد
        ''' </summary>
        Private Connection_ As SqlConnection
        ''' <summary>
        ''' The class never opens, closes or disposes this connection. The caller owns it and must
        ''' open it first: ExecuteNonQuery on a closed or missing connection throws, and the method
        ''' then returns False.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property


        ''' <summary>
        ''' Keeps both references as given. Use this form when several calls must share one
        ''' transaction, then commit or roll back outside this class.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

#End Region

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, so they have to be assigned through the
        ''' properties before a method is called.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Adds one loan row for the current company and user and returns whether the insert ran.
        ''' LoanTot_, PaymentCount_, WagePercent_ and the two type codes feed the derived
        ''' PaymentTot, WageTot, PaidTot and DueTot columns. BN_LoanFor_ID_ is Object so that -1 can
        ''' be turned into a database NULL.
        ''' </summary>
        Public Function Insert_(ByVal BN_LoanRequestD_ID_ As Long, ByVal BN_Fix_LoanType_ID_ As Integer, ByVal BN_Fix_LoanType2_ID_ As Integer _
                              , ByVal BN_Fix_LoanWageType_ID_ As Integer, ByVal BN_LoanFor_ID_ As Object, ByVal LoanNo_ As Long _
                              , ByVal LoanTot_ As Decimal, ByVal PaymentCount_ As Integer, ByVal WagePercent_ As Decimal _
                              , ByVal FDate_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean


            ' Starting at False makes every exception path return False without further code.
            Insert_ = False
            Dim cmd_Insert As New SqlCommand
            Try
                ' -1 is the caller's sentinel for no value; it becomes DBNull.Value so the column
                ' is stored as NULL.
                If BN_LoanFor_ID_ = -1 Then
                    BN_LoanFor_ID_ = DBNull.Value
                End If


                ' Company and user row ids and the insert date and time are read once here, so all
                ' stamp columns of the new row come from the same moment.
                Dim CurrentCompanyInfo_RowID_ As Integer = CurrentCompanyInfo_.RowID
                Dim RowOwner_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' A new loan always starts with status 1; only Update_BN_Fix_LoanStatus_ID changes
                ' it afterwards.
                Dim BN_Fix_LoanStatus_ID_ = 1 'معوقه

                'ميزان قسط
                Dim PaymentTot_ As Object = DBNull.Value
                ' PaymentTot_ stays DBNull unless the second type is 1 or the fee type is 2. With
                ' type 1, 1,000,000 over 10 payments gives 100,000. A PaymentCount_ of 0 raises
                ' DivideByZeroException whenever either division runs, and the insert then returns
                ' False.
                If BN_Fix_LoanType2_ID_ = 1 Then
                    ' ثابت
                    PaymentTot_ = LoanTot_ / PaymentCount_
                Else
                    'متغير
                End If

                Dim WageTot_ As Decimal = 0
                ' A zero or negative percent leaves WageTot_ at 0; 4 percent of 1,000,000 gives
                ' 40,000.
                If WagePercent_ > 0 Then
                    WageTot_ = LoanTot_ * WagePercent_ / 100
                End If
                ' مبلغ وام
                Dim PaidTot_ As Decimal = LoanTot_
                Dim DueTot_ As Decimal = LoanTot_
                ' Fee type 1 takes the fee out of the amount paid out, giving PaidTot 960,000
                ' while DueTot stays 1,000,000 in the example. Any fee type other than 1 or 2
                ' leaves both amounts at LoanTot_.
                If BN_Fix_LoanWageType_ID_ = 1 Then
                    ' با احتساب کارمزد
                    PaidTot_ = LoanTot_ - WageTot_
                ElseIf BN_Fix_LoanWageType_ID_ = 2 Then
                    ' بدون کارمزد
                    PaidTot_ = LoanTot_
                End If

                ' Fee type 2 adds the fee to the amount owed, giving DueTot 1,040,000. It then
                ' replaces PaymentTot_ with 104,000 even when the second type is not 1, so a
                ' variable-installment loan also gets a fixed installment here.
                If BN_Fix_LoanWageType_ID_ = 2 Then
                    ' بدون احتساب کارمزد
                    DueTot_ = LoanTot_ + WageTot_
                    'ميزان قسط
                    PaymentTot_ = DueTot_ / PaymentCount_
                End If

                ' Turn date, turn time and paid date start as NULL; Update_TurnFDate and
                ' Update_PaidFDate fill them later.
                Dim TurnFDate_ As Object = DBNull.Value
                Dim TurnFTime_ As Object = DBNull.Value
                Dim PaidFDate_ As Object = DBNull.Value

                ' Field names and values are matched by position, so any column added here needs
                ' its value at the same index in mValues. Columns not listed, such as
                ' AC_AccountFloat_ID, IsSettlement, IsAlaramOnDueDate and RowUpdateVersion, are
                ' not set by this insert.
                Dim mFields() As Object = {GN_Company_ID, BN_LoanRequestD_ID, BN_Fix_LoanType_ID, BN_Fix_LoanType2_ID, BN_Fix_LoanStatus_ID, BN_LoanFor_ID, LoanNo, LoanTot _
                                          , PaymentCount, PaymentTot, WagePercent, WageTot, FDate, TurnFDate, TurnFTime _
                                          , PaidFDate, BN_Fix_LoanWageType_ID, PaidTot, DueTot _
                                          , RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}


                ' InsertedBy receives RowOwner_, the current user's row id.
                Dim mValues() As Object = {CurrentCompanyInfo_RowID_, BN_LoanRequestD_ID_, BN_Fix_LoanType_ID_, BN_Fix_LoanType2_ID_, BN_Fix_LoanStatus_ID_ _
                                          , BN_LoanFor_ID_, LoanNo_, LoanTot_ _
                                          , PaymentCount_, PaymentTot_, WagePercent_, WageTot_, FDate_, TurnFDate_ _
                                          , TurnFTime_, PaidFDate_, BN_Fix_LoanWageType_ID_, PaidTot_, DueTot_ _
                                          , RowDesc_, RowOwner_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' The builder returns a new command that replaces the one created at the top; this
                ' returned command is the one that runs and is disposed.
                cmd_Insert = Build_Insert_Command(TableName_, mFields, mValues)

                cmd_Insert.Connection = Connection_
                cmd_Insert.Transaction = Transaction_

                ' 300 seconds applies to this insert only; the update methods keep the SqlCommand
                ' default of 30 seconds.
                cmd_Insert.CommandTimeout = 300
                cmd_Insert.ExecuteNonQuery()


                ' True means ExecuteNonQuery finished without an exception; the number of affected
                ' rows is not examined.
                Insert_ = True

            Catch ex As SqlException
                ' For database errors, the number joins Err.Number and the SqlException ErrorCode
                ' with a slash.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                ' Other failures, such as division by zero or a missing connection, are reported
                ' through the Visual Basic Err object instead of the exception instance.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Runs on success and failure alike, so the command is released even when building
                ' or executing it throws.
                cmd_Insert.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Recalculates and overwrites the amounts and descriptive columns of row RowID_, using the
        ''' same rules as Insert_. It also stamps the update user, date, time, server time and row
        ''' version. Company, request, loan number, status and the turn and paid dates are left as
        ''' they are.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal BN_Fix_LoanType_ID_ As Integer, ByVal BN_Fix_LoanType2_ID_ As Integer _
                              , ByVal BN_Fix_LoanWageType_ID_ As Integer, ByVal BN_LoanFor_ID_ As Object, ByVal LoanTot_ As Decimal _
                              , ByVal PaymentCount_ As Integer, ByVal WagePercent_ As Decimal, ByVal FDate_ As String _
                              , ByVal RowDesc_ As String) As Boolean

            Update_ = False
            Dim cmd As New SqlCommand
            Try
                ' Same -1 sentinel as in Insert_, stored as NULL.
                If BN_LoanFor_ID_ = -1 Then
                    BN_LoanFor_ID_ = DBNull.Value
                End If

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' Both values are strings holding the <<Sql_Keyword>> marker followed by SQL text,
                ' GETDATE() and RowUpdateVersion + 1, instead of values computed in this method.
                ' RowUpdateVersion therefore grows by one on each call.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                'ميزان قسط
                Dim PaymentTot_ As Object = DBNull.Value
                ' Same rule as Insert_: only second type 1 fills PaymentTot_ here. A PaymentCount_
                ' of 0 makes the call fail through the general Exception branch.
                If BN_Fix_LoanType2_ID_ = 1 Then
                    ' ثابت
                    PaymentTot_ = LoanTot_ / PaymentCount_
                Else
                    'متغير
                End If

                Dim WageTot_ As Decimal = 0
                If WagePercent_ > 0 Then
                    WageTot_ = LoanTot_ * WagePercent_ / 100
                End If
                ' مبلغ وام
                Dim PaidTot_ As Decimal = LoanTot_
                Dim DueTot_ As Decimal = LoanTot_
                ' This branch matches Insert_ for fee type 2: PaidTot stays LoanTot, DueTot becomes
                ' LoanTot + WageTot (1,040,000 for 1,000,000 at 4 percent), and PaymentTot is
                ' recomputed from DueTot (104,000 for 10 payments).
                If BN_Fix_LoanWageType_ID_ = 1 Then
                    ' با احتساب کارمزد
                    PaidTot_ = LoanTot_ - WageTot_
                    ' Fee type 1 sets DueTot back to LoanTot_ explicitly, so a loan switched from
                    ' fee type 2 drops the added fee. At 4 percent on 1,000,000, that gives
                    ' 1,000,000 due and 960,000 paid.
                    DueTot_ = LoanTot_
                ElseIf BN_Fix_LoanWageType_ID_ = 2 Then
                    ' بدون کارمزد
                    PaidTot_ = LoanTot_
                    DueTot_ = LoanTot_ + WageTot_
                    'ميزان قسط
                    PaymentTot_ = DueTot_ / PaymentCount_
                End If

                ' Paired with mValues by position, as in Insert_; reordering one array without the
                ' other writes values into the wrong columns.
                Dim mFields() As Object = {BN_Fix_LoanType_ID, BN_Fix_LoanType2_ID, BN_Fix_LoanWageType_ID, BN_LoanFor_ID _
                                          , LoanTot, PaymentCount, PaymentTot, WagePercent, WageTot, FDate, PaidTot, DueTot, RowDesc _
                                          , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim mValues() As Object = {BN_Fix_LoanType_ID_, BN_Fix_LoanType2_ID_, BN_Fix_LoanWageType_ID_, BN_LoanFor_ID_ _
                                          , LoanTot_, PaymentCount_, PaymentTot_, WagePercent_, WageTot_, FDate_, PaidTot_, DueTot_, RowDesc_ _
                                          , UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The condition text names @RowID, which is not among the built values, so its
                ' parameter has to be added to the returned command before execution.
                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                ' AddWithValue binds RowID_ as a 64-bit integer. A RowID that matches no row
                ' changes nothing, and the method still returns True.
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Writes only the status column of one row. Unlike Update_, it leaves UpdatedBy, the
        ''' update stamps and RowUpdateVersion unchanged.
        ''' </summary>
        Public Function Update_BN_Fix_LoanStatus_ID(ByVal RowID_ As Long, ByVal BN_Fix_LoanStatus_ID_ As Integer) As Boolean

            Update_BN_Fix_LoanStatus_ID = False
            Dim cmd As New SqlCommand
            Try

                Dim mFields() As Object = {BN_Fix_LoanStatus_ID}

                Dim mValues() As Object = {BN_Fix_LoanStatus_ID_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_BN_Fix_LoanStatus_ID = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_BN_Fix_LoanStatus_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_BN_Fix_LoanStatus_ID"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Stores the given turn date and time strings as they are. It stamps the same audit
        ''' columns as Update_, including the RowUpdateVersion increment.
        ''' </summary>
        Public Function Update_TurnFDate(ByVal RowID_ As Long, ByVal TurnFDate_ As String, ByVal TurnFTime_ As String) As Boolean

            Update_TurnFDate = False
            Dim cmd As New SqlCommand
            Try
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim mFields() As Object = {TurnFDate, TurnFTime, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim mValues() As Object = {TurnFDate_, TurnFTime_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_TurnFDate = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_TurnFDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_TurnFDate"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Writes the paid date and stamps the audit columns. PaidBy is either filled from the
        ''' current user or cleared, depending on the date check.
        ''' </summary>
        Public Function Update_PaidFDate(ByVal RowID_ As Long, ByVal PaidFDate_ As String) As Boolean

            Update_PaidFDate = False
            Dim cmd As New SqlCommand
            Try
                Dim PaidBy_ As Object = DBNull.Value
                ' PaidBy gets the current user only when FarsiDate.Test_Date returns an empty
                ' string for PaidFDate_. Any other result writes NULL to PaidBy, while PaidFDate_
                ' itself is stored either way.
                If FarsiDate.Test_Date(PaidFDate_) = "" Then
                    PaidBy_ = CurrentUserInfo_.RowID
                End If

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim mFields() As Object = {PaidFDate, PaidBy, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim mValues() As Object = {PaidFDate_, PaidBy_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_PaidFDate = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_PaidFDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_PaidFDate"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Links or unlinks the row's AC_AccountFloat_ID. Only this column changes, with no audit
        ''' stamps or version increment.
        ''' </summary>
        Public Function Update_AC_AccountFloat_ID(ByVal RowID_ As Long, ByVal AC_AccountFloat_ID_ As Object) As Boolean

            Update_AC_AccountFloat_ID = False
            Dim cmd As New SqlCommand
            Try

                ' -1 clears the link by storing NULL, as with BN_LoanFor_ID in Insert_ and
                ' Update_.
                If AC_AccountFloat_ID_ = -1 Then
                    AC_AccountFloat_ID_ = DBNull.Value
                End If

                Dim mFields() As Object = {AC_AccountFloat_ID}

                Dim mValues() As Object = {AC_AccountFloat_ID_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_AC_AccountFloat_ID = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_AC_AccountFloat_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_AC_AccountFloat_ID"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Sets the IsSettlement flag alone; audit columns and RowUpdateVersion are untouched.
        ''' </summary>
        Public Function Update_IsSettlement(ByVal RowID_ As Long, ByVal IsSettlement_ As Boolean) As Boolean

            Update_IsSettlement = False
            Dim cmd As New SqlCommand
            Try

                Dim mFields() As Object = {IsSettlement}

                Dim mValues() As Object = {IsSettlement_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_IsSettlement = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_IsSettlement"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_IsSettlement"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Sets the IsAlaramOnDueDate flag alone; audit columns and RowUpdateVersion are untouched.
        ''' </summary>
        Public Function Update_IsAlaramOnDueDate(ByVal RowID_ As Long, ByVal IsAlaramOnDueDate_ As Boolean) As Boolean

            Update_IsAlaramOnDueDate = False
            Dim cmd As New SqlCommand
            Try

                Dim mFields() As Object = {IsAlaramOnDueDate}

                Dim mValues() As Object = {IsAlaramOnDueDate_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_IsAlaramOnDueDate = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_IsAlaramOnDueDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_IsAlaramOnDueDate"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Writes the percent and fee exactly as given. WageTot_ is not derived from WagePercent_,
        ''' and PaidTot, DueTot and PaymentTot are not recalculated, so the caller must supply
        ''' values that agree with them.
        ''' </summary>
        Public Function Update_WagePercent(ByVal RowID_ As Long, ByVal WagePercent_ As Decimal, ByVal WageTot_ As Decimal) As Boolean

            Update_WagePercent = False
            Dim cmd As New SqlCommand
            Try

                Dim mFields() As Object = {WagePercent, WageTot}

                Dim mValues() As Object = {WagePercent_, WageTot_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_WagePercent = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_WagePercent"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_WagePercent"
            Finally
                cmd.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Overwrites WageTot alone, leaving WagePercent and the paid, due and installment amounts
        ''' as stored, with no audit stamps or version increment.
        ''' </summary>
        Public Function Update_WageTot(ByVal RowID_ As Long, ByVal WageTot_ As Decimal) As Boolean

            Update_WageTot = False
            Dim cmd As New SqlCommand
            Try

                Dim mFields() As Object = {WageTot}

                Dim mValues() As Object = {WageTot_}

                cmd = Build_Update_Command(TableName_, mFields, mValues, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                cmd.ExecuteNonQuery()

                Update_WageTot = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_WageTot"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_WageTot"
            Finally
                cmd.Dispose()
            End Try
        End Function

    End Class
End Namespace
