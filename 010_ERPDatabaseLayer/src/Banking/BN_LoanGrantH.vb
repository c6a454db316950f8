#Region "Imports"

Imports ERP_Common
Imports ERP_DatabaseLayer.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common


#End Region

Namespace Banking
    ''' <summary>
    ''' Reads and writes loan grant header rows, each tied to one loan request detail. Writes go
    ''' through a caller-supplied connection and transaction; reads open fresh connections from
    ''' PublicVariables.CnString. Every public method catches its own exceptions and records
    ''' message, number and routine name in PublicVariables.Err_. Failure shows only through the
    ''' return value (False, -1 or an empty DataTable), so callers must check the result and then
    ''' read Err_.
    ''' </summary>
    Public Class BN_LoanGrantH
        ''' <summary>
        ''' Prefix joined with the method name to fill ErrRutine, so an error record names both the
        ''' class and the failing routine, e.g. "ERP_DatabaseLayer.Banking.BN_LoanGrantH.Delete_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanGrantH."
        ''' <summary>
        ''' Table name handed to the SQL builder by the write methods and Select_By_RowID. The
        ''' hand-written queries in Select_All and the two lookups spell the table name out again,
        ''' so a rename must touch both.
        ''' </summary>
        Public Const TableName_ As String = "BN_LoanGrantH"

        ''' <summary>
        ''' Column-name constants: the write methods pass them in FieldName arrays to the SQL
        ''' builder, and callers can use them as keys into the DataTables the select methods return.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_LoanRequestD_ID As String = "BN_LoanRequestD_ID"
        Public Const IsCompletelyUsed As String = "IsCompletelyUsed"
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

        ''' <summary>
        ''' Selector for the IsCompletelyUsed filter in Select_All: value 0 keeps rows whose flag is
        ''' False or NULL. Value 1 keeps rows whose flag is True. Value 2, or any other value,
        ''' applies no filter.
        ''' </summary>
        Public Enum IsCompletelyUsed_DropDown
            امتیازهای_قابل_استفاده = 0
            امتیازهای_غیر_قابل_استفاده = 1
            همه_امتیازها = 2
        End Enum


        ''' <summary>
        ''' Transaction attached to every write command. When Connection has a pending local
        ''' transaction, ADO.NET requires this to be set or ExecuteNonQuery fails. The select
        ''' methods never use it.
        ''' </summary>
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Private Transaction_ As SqlClient.SqlTransaction

        ''' <summary>
        ''' Used only by the write methods, and none of them opens it, so it must already be open
        ''' when they are called. Reads open a connection of their own.
        ''' </summary>
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
        Private Connection_ As SqlClient.SqlConnection

        ''' <summary>
        ''' Binds the instance to a caller-owned transaction and connection so several writes can
        ''' commit or roll back together. This class never commits, rolls back or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. Set them through the properties before
        ''' calling any write method, otherwise ExecuteNonQuery throws and the method returns False.
        ''' The select methods work without them.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Adds one header for a loan request detail, stamping company and inserting user from
        ''' PublicVariables plus the current Farsi date and formatted time. IsCompletelyUsed always
        ''' starts False. Returns True once ExecuteNonQuery completes, False on any exception. It
        ''' does not check that BN_LoanRequestD_ID is unused; IsUnique_BN_LoanRequestD_ID exists for
        ''' that check.
        ''' </summary>
        Public Function Insert_(ByVal BN_LoanRequestD_ID_ As Long, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            '====================================================================
            Dim IsCompletelyUsed_ As Boolean
            Dim Value() As Object, FieldName() As Object
            Dim ReturnBoolValue As Boolean = False
            ' Placeholder command that is replaced by the builder's command; the Finally block
            ' disposes whichever command cm holds at that point.
            Dim cm As New SqlClient.SqlCommand

            Try
                IsCompletelyUsed_ = False
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' FieldName and Value are matched by position, so a new column must be inserted at
                ' the same index in both arrays.
                FieldName = {GN_Company_ID, BN_LoanRequestD_ID, IsCompletelyUsed, RowDesc, InsertedBy, FDateInsert, FTimeInsert _
                    , UniqueIdentifierValue}
                Value = {GN_Company_ID_, BN_LoanRequestD_ID_, IsCompletelyUsed_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_ _
                    , UniqueIdentifierValue_}

                ' The builder supplies the SQL text and values from the two arrays; only
                ' connection, transaction and timeout are set on its command here.
                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldName, Value)
                cm.Connection = Connection_
                cm.Transaction = Transaction_
                ' 300 seconds for the insert; Update_ and Update_IsCompletelyUsed set no timeout
                ' and keep the SqlCommand default of 30 seconds.
                cm.CommandTimeout = 300
                cm.ExecuteNonQuery()

                ReturnBoolValue = True
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Insert_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Insert_"
            Finally
                cm.Dispose()
            End Try
            Return ReturnBoolValue
        End Function
        ''' <summary>
        ''' Changes only RowDesc and the update audit columns of one row, leaving BN_LoanRequestD_ID
        ''' and IsCompletelyUsed as they are. Returns True once the command runs, even when no row
        ''' has RowID_, because the affected-row count is ignored.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowDesc_ As String) As Boolean
            '====================================================================
            Dim Which_Row As String
            Dim FieldName() As Object, Value() As Object
            Dim ReturnBoolValue As Boolean = False
            Dim UpdatedBy_ As Integer
            Dim FDateUpdate_, FTimeUpdate_ As String
            Dim UpdateServerDateTime_, RowUpdateVersion_ As String
            Dim cm As New SqlClient.SqlCommand

            Try
                UpdatedBy_ = PublicVariables.CurrentUserInfo_.RowID
                FDateUpdate_ = WelmeviaLibrary.FarsiDate.strFarsiDate
                FTimeUpdate_ = WelmeviaLibrary.Common.Common.MyFormatTime

                ' These two values carry the marker prefix followed by SQL text rather than plain
                ' data, so the row takes the server clock and its own incremented version. A row
                ' at RowUpdateVersion 4 becomes 5 on each successful call.
                UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                FieldName = {RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime _
                    , RowUpdateVersion}
                Value = {RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                ' The filter names a parameter placeholder, and @RowID is added to the built
                ' command afterwards, so it must match this name exactly.
                Which_Row = "(RowID = @RowID)"
                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName, Value, Which_Row)
                cm.Connection = Connection_
                cm.Transaction = Transaction_
                cm.Parameters.AddWithValue("@RowID", RowID_)
                cm.ExecuteNonQuery()

                ReturnBoolValue = True
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_"
            Finally
                cm.Dispose()
            End Try
            Return ReturnBoolValue
        End Function
        ''' <summary>
        ''' Sets only the IsCompletelyUsed flag. Unlike Update_, it leaves UpdatedBy, the update
        ''' date and time, and RowUpdateVersion unchanged, so flag changes are not reflected in
        ''' those columns.
        ''' </summary>
        Public Function Update_IsCompletelyUsed(ByVal RowID_ As Long, ByVal IsCompletelyUsed_ As Boolean) As Boolean
            '====================================================================
            Dim Which_Row As String
            Dim FieldName() As Object, Value() As Object
            Dim ReturnBoolValue As Boolean = False
            Dim cm As New SqlClient.SqlCommand

            Try
                FieldName = {IsCompletelyUsed}
                Value = {IsCompletelyUsed_}

                Which_Row = "(RowID = @RowID)"
                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldName, Value, Which_Row)
                cm.Connection = Connection_
                cm.Transaction = Transaction_
                cm.Parameters.AddWithValue("@RowID", RowID_)
                cm.ExecuteNonQuery()

                ReturnBoolValue = True
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_IsCompletelyUsed"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Update_IsCompletelyUsed"
            Finally
                cm.Dispose()
            End Try
            Return ReturnBoolValue
        End Function
        ''' <summary>
        ''' Removes the header row with the given RowID through the builder. Rows of BN_LoanGrantD
        ''' that point at it, as Select_All's subqueries show, are not removed here. Whether the
        ''' delete succeeds while such rows exist is decided by the database.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            '====================================================================
            Dim FieldName() As Object, Value() As Object
            Dim ReturnBoolValue As Boolean = False
            Dim cm As New SqlClient.SqlCommand

            Try

                ' The delete condition is built from RowID alone; an id that matches no row
                ' deletes nothing and the method still returns True.
                FieldName = {RowID}
                Value = {RowID_}

                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, FieldName, Value)
                cm.Connection = Connection_
                cm.Transaction = Transaction_
                cm.CommandTimeout = 300
                cm.ExecuteNonQuery()

                ReturnBoolValue = True
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Delete_"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Delete_"
            Finally
                cm.Dispose()
            End Try
            Return ReturnBoolValue
        End Function

        ''' <summary>
        ''' Returns every column of one header, read on a private connection outside Transaction.
        ''' With no matching row, Fill still creates a table with columns but zero rows.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            '====================================================================
            Dim Adapter As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlClient.SqlCommand
            Dim DS As New DataSet
            Dim SqlStr As String
            Dim Which_Row As String

            Try
                Connection.Open()
                cm = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, _
                                               " RowID = @RowID ")
                cm.Connection = Connection
                ' 2000 seconds, far above the 300 used by the writes.
                cm.CommandTimeout = 2000
                cm.Parameters.AddWithValue("@RowID", RowID_)
                Adapter.SelectCommand = cm
                Adapter.Fill(DS)
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_By_RowID"
            Finally
                cm.Dispose()
                Adapter.Dispose()
                cm = Nothing 'SqlCommand
                Adapter = Nothing 'SqlDataAdapter
                ' The connection is closed whether Fill succeeded or not; after a failure DS holds
                ' no tables.
                If Connection.State = ConnectionState.Open Then Connection.Close()
                Connection = Nothing
            End Try
            ' A columnless empty DataTable is the failure signal, distinct from the zero-row table
            ' a missing RowID produces; Err_ holds the reason.
            If DS.Tables.Count = 0 Then Return New DataTable
            Return DS.Tables(0)
        End Function
        ''' <summary>
        ''' Lists current-company headers with request amount, granted totals, account number, the
        ''' default owner's person and user names. Passing -1 for BN_Account_ID_ or RowID_ disables
        ''' that filter. Where_ goes into the outer query, so it must be empty or begin with AND. It
        ''' can reference any inner column, including computed ones, e.g. "AND RemainedTot &gt; 0".
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Account_ID_ As Long _
            , ByVal IsCompletelyUsed_ As IsCompletelyUsed_DropDown, ByVal RowID_ As Long, ByVal Where_ As String) As DataTable
            '============================================================================
            Dim Adapter As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlClient.SqlCommand
            Dim DS As New DataSet
            Dim SqlStr As String, StrIsActive As String = ""
            Dim Sql_Select As String, Sql_SelectAll As String

            Try
                ' An IsActive value outside these three cases leaves StrIsActive empty, which
                ' behaves the same as All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        StrIsActive = ""
                    Case Enums.IsActive.OnlyActives
                        StrIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyInactives
                        StrIsActive = "and (A.IsActive=0)"
                End Select

                Sql_Select = ""
                Sql_Select += "SELECT A.*" & vbCrLf
                Sql_Select += ",LRD.Tot" & vbCrLf
                ' ISNULL makes a header without any detail rows sum to 0 instead of NULL.
                Sql_Select += ",Sum_GrantedTot = (SELECT ISNULL(SUM(LGD.GrantedTot),0) FROM BN_LoanGrantD LGD WHERE (LGD.BN_LoanGrantH_ID = A.RowID))" & vbCrLf
                ' Remaining amount equals requested Tot minus the granted sum. Tot 10000 with
                ' detail grants of 3000 and 2000 gives Sum_GrantedTot 5000, RemainedTot 5000 and
                ' Count_Granted 2. If the LEFT JOIN finds no request detail, Tot is NULL and so is
                ' RemainedTot.
                Sql_Select += ",RemainedTot = (LRD.TOT - (SELECT ISNULL(SUM(LGD.GrantedTot),0) FROM BN_LoanGrantD LGD WHERE (LGD.BN_LoanGrantH_ID = A.RowID)))" & vbCrLf
                Sql_Select += ",Count_Granted = (SELECT COUNT(LGD.RowID) FROM BN_LoanGrantD LGD WHERE (LGD.BN_LoanGrantH_ID = A.RowID))" & vbCrLf
                Sql_Select += ",LRD.PaymentCount" & vbCrLf
                Sql_Select += ",LRD.WagePercent" & vbCrLf
                Sql_Select += ",BA.AccountNo" & vbCrLf
                Sql_Select += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                Sql_Select += ",P.RowName AS GN_Person_ID_N" & vbCrLf
                Sql_Select += ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql_Select += ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql_Select += "FROM BN_LoanGrantH A " & vbCrLf
                ' All joins are LEFT, so a header still appears when its request, account, owner
                ' or person is missing, with those columns NULL.
                Sql_Select += "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                Sql_Select += "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                Sql_Select += "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                ' Person columns come from the owner row flagged as default; an account with two
                ' such rows would yield each header twice.
                Sql_Select += "LEFT JOIN BN_AccountOwner BAO ON BA.RowID = BAO.BN_Account_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                Sql_Select += "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                Sql_Select += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                Sql_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Sql_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The account filter goes through the request header LRH, since the grant header
                ' itself stores only the request detail id.
                If Not BN_Account_ID_ = -1 Then
                    Sql_Select += "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                End If
                ' -1 is the sentinel: RowID_ -1 lists every matching header, any other value
                ' narrows the result to that single row.
                If RowID_ <> -1 Then
                    Sql_Select += "AND (A.RowID = @RowID)" & vbCrLf
                End If

                ' ISNULL treats a NULL IsCompletelyUsed as False, so such rows count under value 0
                ' and never under value 1.
                Select Case IsCompletelyUsed_
                    Case IsCompletelyUsed_DropDown.امتیازهای_قابل_استفاده
                        Sql_Select += "AND (ISNULL(A.IsCompletelyUsed,'False') = 'False')" & vbCrLf
                    Case IsCompletelyUsed_DropDown.امتیازهای_غیر_قابل_استفاده
                        Sql_Select += "AND (ISNULL(A.IsCompletelyUsed,'False') = 'True')" & vbCrLf
                    Case IsCompletelyUsed_DropDown.همه_امتیازها
                    Case Else
                End Select

                ' StrIsActive refers to alias A, which exists only inside the inner query; the
                ' outer query sees the result as Q.
                Sql_Select += StrIsActive + vbCrLf
                '-------------------------------------------------------------
                Sql_SelectAll = ""
                ' Dirty reads are allowed: totals may include rows from transactions not yet
                ' committed, and the query does not wait on their locks.
                Sql_SelectAll += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_SelectAll += "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ filter on computed columns such as
                ' Sum_GrantedTot, which the inner WHERE cannot reference.
                Sql_SelectAll += "(" + Sql_Select + ")Q" & vbCrLf
                ' (1=1) gives Where_ a condition to follow, so it can always begin with AND.
                Sql_SelectAll += "WHERE (1=1) " & vbCrLf
                Sql_SelectAll += Where_ + vbCrLf
                Sql_SelectAll += "" + vbCrLf

                ' No CommandTimeout is set for this query, so the SqlCommand default of 30 seconds
                ' applies, unlike Select_By_RowID.
                Connection.Open()
                With cm
                    .Connection = Connection
                    .CommandType = CommandType.Text
                    .CommandText = Sql_SelectAll
                    ' All three parameters are added on every call; @BN_Account_ID and @RowID are
                    ' referenced only when their filters were appended.
                    With cm.Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With
                Adapter.SelectCommand = cm
                Adapter.Fill(DS)
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Select_All"
            Finally
                cm.Dispose()
                Adapter.Dispose()
                cm = Nothing 'SqlCommand
                Adapter = Nothing 'SqlDataAdapter
                If Connection.State = ConnectionState.Open Then Connection.Close()
                Connection = Nothing
            End Try
            ' Same failure signal as Select_By_RowID: a columnless empty DataTable after an error,
            ' a columned table with zero rows when nothing matched.
            If DS.Tables.Count = 0 Then Return New DataTable
            Return DS.Tables(0)
        End Function
        ''' <summary>
        ''' True when no other current-company header points at BN_LoanRequestD_ID_. RowID_ excludes
        ''' the row being edited; for a new row pass an id no row has, such as -1. Returns False
        ''' both on a duplicate and on an error, so Err_ is the only way to tell them apart.
        ''' </summary>
        Public Function IsUnique_BN_LoanRequestD_ID(ByVal BN_LoanRequestD_ID_ As Long, ByVal RowID_ As Long) As Boolean
            '====================================================================
            Dim ReturnBoolValue As Boolean = False
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlClient.SqlCommand
            Dim Sql_ As String


            Dim GetNumericValueResault As Long
            Try

                Sql_ = ""
                ' Under READ UNCOMMITTED the count also sees headers written by still-open
                ' transactions, including the caller's, even though this query runs on a separate
                ' connection.
                Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ += "SELECT COUNT(*) " & vbCrLf
                Sql_ += "FROM BN_LoanGrantH A" & vbCrLf
                Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_ += "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
                Sql_ += "AND (A.RowID <> @RowID)" & vbCrLf
                Sql_ += "" + vbCrLf

                Connection.Open()
                With cm
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    With cm.Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With
                ' COUNT(*) always returns one row; 0 is passed to GetNumericValue as the fallback
                ' value.
                GetNumericValueResault = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cm.ExecuteScalar, 0)
                ' A count of 0 means unique; one or more other headers already referencing the
                ' same request detail gives False.
                If GetNumericValueResault = 0 Then
                    ReturnBoolValue = True
                Else
                    ReturnBoolValue = False
                End If

            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "IsUnique_BN_LoanRequestD_ID"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "IsUnique_BN_LoanRequestD_ID"
            Finally
                ' The command is only released here, not disposed, while the connection is closed
                ' if it is open.
                cm = Nothing 'SqlCommand

                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return ReturnBoolValue
        End Function

        ''' <summary>
        ''' Finds the header that belongs to a request detail in the current company. Returns -1
        ''' when none exists and also when an error occurs. If several headers share the detail,
        ''' ExecuteScalar takes the first row's RowID, and no ORDER BY fixes which one that is.
        ''' </summary>
        Public Function Get_RowID_By_BN_LoanRequestD_ID(ByVal BN_LoanRequestD_ID_ As Long) As Long
            '====================================================================
            Dim ReturnLongValue As Long = -1
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlClient.SqlCommand
            Dim Sql_ As String

            Try
                Sql_ = ""
                Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ += "SELECT A.RowID " & vbCrLf
                Sql_ += "FROM BN_LoanGrantH A" & vbCrLf
                Sql_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_ += "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
                Sql_ += "" + vbCrLf

                Connection.Open()
                With cm
                    .Connection = Connection
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql_
                    With cm.Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                    End With
                End With
                ' ExecuteScalar returns Nothing when no row matches; -1 is passed as the fallback
                ' for that case, matching the initial not-found value.
                ReturnLongValue = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cm.ExecuteScalar, -1)
            Catch SqlExp As SqlClient.SqlException
                PublicVariables.Err_.ErrDesc = SqlExp.Message
                PublicVariables.Err_.ErrNumber = Err.Number.ToString + "/" + SqlExp.ErrorCode.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_RowID_By_BN_LoanRequestD_ID"
            Catch Exp As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number.ToString
                PublicVariables.Err_.ErrRutine = ClassFullName_ + "Get_RowID_By_BN_LoanRequestD_ID"
            Finally
                cm = Nothing 'SqlCommand

                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try
            Return ReturnLongValue
        End Function
        ''' <summary>
        ''' Edit permission check that clears Err_ and then returns True for any RowID_. Because
        ''' ReturnValue is never False, the message branch is not reached and IsShowErrMsg_ has no
        ''' effect.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long _
                               , ByVal IsShowErrMsg_ As Boolean) As Boolean
            '=============================================================================
            Dim ReturnValue As Boolean


            ' Clearing here discards any error left in Err_ by an earlier call, so read Err_
            ' before calling this.
            PublicVariables.Err_.ClearErr()
            ReturnValue = True


            '-----------------------------------------------------------------------------
            If Not ReturnValue And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return ReturnValue
        End Function
        ''' <summary>
        ''' Same shape as CanEdit: Err_ is cleared and every row is reported deletable, so it places
        ''' no condition on Delete_.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long _
                                 , ByVal IsShowErrMsg_ As Boolean) As Boolean
            '=============================================================================
            Dim ReturnValue As Boolean


            PublicVariables.Err_.ClearErr()
            ReturnValue = True


            '-----------------------------------------------------------------------------
            If Not ReturnValue And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If
            Return ReturnValue
        End Function
    End Class
End Namespace
