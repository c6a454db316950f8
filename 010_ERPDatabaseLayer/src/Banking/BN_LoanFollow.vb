Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports System.Data.SqlClient
Imports ERP_Common

Namespace Banking
    ''' <summary>
    ''' Reads and writes rows of the BN_LoanFollow table, which are follow-up records tied to a
    ''' loan, through ADO.NET. Insert_, Update_, Delete_ and Delete_By_BN_Loan_ID run on the
    ''' Connection and Transaction the caller supplies, so they join the caller's transaction and
    ''' need Connection assigned first. Select_By_RowID, Select_All and Report_All instead open and
    ''' close their own connection from PublicVariables.CnString. The company, the user and the date
    ''' and time stamps come from PublicVariables, FarsiDate and Common, not from parameters. No
    ''' method throws on a database or runtime error: each one records the message, number and
    ''' routine in the shared PublicVariables.Err_ and returns False or an empty DataTable, so
    ''' callers must check the result and then read Err_.
    ''' </summary>
    Public Class BN_LoanFollow
        ''' <summary>
        ''' Prefix joined with the method name into Err_.ErrRutine, giving for example
        ''' "ERP_DatabaseLayer.Banking.BN_LoanFollow.Insert_", so each error record names the
        ''' routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanFollow."

        ''' <summary>
        ''' Table name used by every builder call here and by the FROM clause of Select_All and
        ''' Report_All.
        ''' </summary>
        Public Const TableName_ As String = "BN_LoanFollow"

        'Filed Names of this table in DataBase
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const BN_Loan_ID As String = "BN_Loan_ID"
        Public Const FDate As String = "FDate"
        Public Const BN_Fix_LoanFollowType_ID As String = "BN_Fix_LoanFollowType_ID"
        Public Const BN_LoanFollowType_ID As String = "BN_LoanFollowType_ID"
        Public Const BN_Customer_ID As String = "BN_Customer_ID"
        Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
        Public Const FDateDeadline As String = "FDateDeadline"
        Public Const DelayedPaymentCount As String = "DelayedPaymentCount"
        Public Const DelayedPaymentTot As String = "DelayedPaymentTot"
        ''' <summary>
        ''' Read only by the active-state filter in Select_All and Report_All; no method here writes
        ''' this column.
        ''' </summary>
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        ''' <summary>
        ''' Written only by Update_, with PublicVariables.Sql_GetDate and Sql_Increment; Insert_
        ''' sets neither InsertServerDateTime nor RowUpdateVersion.
        ''' </summary>
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
        Public Const ComputerNameInsert As String = "ComputerNameInsert"
        Public Const ComputerNameUpdate As String = "ComputerNameUpdate"
        Public Const IsTransfered As String = "IsTransfered"
        Public Const Transfer_UserName As String = "Transfer_UserName"

        ''' <summary>
        ''' Used only by the write methods; both stay Nothing after the parameterless constructor
        ''' until the properties are set.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the caller's transaction and connection. This class never opens, commits, rolls
        ''' back or closes them, so their lifetime stays with the caller.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves both fields Nothing. That is enough for the select, report and Can methods, but a
        ''' write method called in this state fails and records the error in Err_.
        ''' </summary>
        Sub New()
        End Sub

        ''' <summary>
        ''' Inserts one follow row for a loan and returns True once ExecuteNonQuery completes, or
        ''' False after any error. BN_Customer_ID_ and SC_UserInfo_ID_ are typed Object so each can
        ''' carry either an ID or DBNull.
        ''' </summary>
        Public Function Insert_(ByVal BN_Loan_ID_ As Int64, ByVal BN_Fix_LoanFollowType_ID_ As Integer, ByVal BN_LoanFollowType_ID_ As Int64 _
                                    , ByVal BN_Customer_ID_ As Object, ByVal SC_UserInfo_ID_ As Object _
                                    , ByVal FDate_ As String, ByVal FDateDeadline_ As String, ByVal DelayedPaymentCount_ As Integer, ByVal DelayedPaymentTot_ As Decimal _
                                    , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False
            ' Created with New rather than left Nothing, so the Dispose in Finally always has an
            ' object even if the builder throws before replacing it.
            Dim Command_ As New SqlClient.SqlCommand
            Try
                ' -1 means "none" and is swapped for DBNull.Value so the column is stored as NULL.
                ' Passing -1 writes NULL; passing 42 writes 42.
                If BN_Customer_ID_ = -1 Then BN_Customer_ID_ = DBNull.Value
                If SC_UserInfo_ID_ = -1 Then SC_UserInfo_ID_ = DBNull.Value

                ' The company and the inserting user come from the session in PublicVariables, so
                ' the row belongs to whichever company and user are current at call time.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' The insert date and time are strings produced in this process by
                ' FarsiDate.strFarsiDate and Common.MyFormatTime when the method runs.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = Common.MyFormatTime()
                ' Fields_ and Values_ are parallel arrays: the column at index i takes the value
                ' at index i. Adding or removing a column needs the same change at the same
                ' position in both arrays, or values land in the wrong columns.
                Dim Fields_() As Object = { _
                                            BN_LoanFollow.GN_Company_ID _
                                            , BN_LoanFollow.BN_Loan_ID _
                                            , BN_LoanFollow.BN_Fix_LoanFollowType_ID _
                                            , BN_LoanFollow.BN_LoanFollowType_ID _
                                            , BN_LoanFollow.BN_Customer_ID _
                                            , BN_LoanFollow.SC_UserInfo_ID _
                                            , BN_LoanFollow.FDate _
                                            , BN_LoanFollow.FDateDeadline _
                                            , BN_LoanFollow.DelayedPaymentCount _
                                            , BN_LoanFollow.DelayedPaymentTot _
                                            , BN_LoanFollow.RowDesc _
                                            , BN_LoanFollow.InsertedBy _
                                            , BN_LoanFollow.FDateInsert _
                                            , BN_LoanFollow.FTimeInsert _
                                            , BN_LoanFollow.UniqueIdentifierValue _
                                            }
                Dim Values_() As Object = { _
                                            GN_Company_ID_ _
                                            , BN_Loan_ID_ _
                                            , BN_Fix_LoanFollowType_ID_ _
                                            , BN_LoanFollowType_ID_ _
                                            , BN_Customer_ID_ _
                                            , SC_UserInfo_ID_ _
                                            , FDate_ _
                                            , FDateDeadline_ _
                                            , DelayedPaymentCount_ _
                                            , DelayedPaymentTot_ _
                                            , RowDesc_ _
                                            , InsertedBy_ _
                                            , FDateInsert_ _
                                            , FTimeInsert_ _
                                            , UniqueIdentifierValue_ _
                                           }
                Command_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(BN_LoanFollow.TableName_, Fields_, Values_)
                ' Binding to the caller's connection and transaction makes the insert commit or
                ' roll back together with the rest of the caller's work.
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                ' Allows up to 300 seconds. A timeout raises SqlException and is recorded by the
                ' first Catch.
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()
                Result_ = True
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exp_ As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on both success and failure, so the built command is always released.
                Command_.Dispose()
            End Try

            Return Result_
        End Function


        ''' <summary>
        ''' Rewrites the editable columns of one row found by RowID. GN_Company_ID, BN_Loan_ID and
        ''' the insert stamps are not in the list, so Update_ never moves a row to another loan or
        ''' company. The -1 sentinel works the same way as in Insert_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64 _
                                , ByVal BN_Fix_LoanFollowType_ID_ As Integer, ByVal BN_LoanFollowType_ID_ As Int64 _
                                , ByVal BN_Customer_ID_ As Object, ByVal SC_UserInfo_ID_ As Object _
                                , ByVal FDate_ As String, ByVal FDateDeadline_ As String, ByVal DelayedPaymentCount_ As Integer, ByVal DelayedPaymentTot_ As Decimal _
                                , ByVal RowDesc_ As String _
                                ) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand
            Try
                If BN_Customer_ID_ = -1 Then BN_Customer_ID_ = DBNull.Value
                If SC_UserInfo_ID_ = -1 Then SC_UserInfo_ID_ = DBNull.Value

                ' Only the updating user and stamps are refreshed here; InsertedBy and the insert
                ' date and time keep their original values.
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = Common.MyFormatTime()
                ' The server timestamp and version columns receive the strings held in
                ' PublicVariables.Sql_GetDate and Sql_Increment, not values computed in this
                ' method.
                Dim SQL_GetDate_ As String = PublicVariables.Sql_GetDate
                Dim SQL_Increment As String = PublicVariables.Sql_Increment
                Dim Fields_() As Object = { _
                                            BN_LoanFollow.BN_Fix_LoanFollowType_ID _
                                            , BN_LoanFollow.BN_LoanFollowType_ID _
                                            , BN_LoanFollow.BN_Customer_ID _
                                            , BN_LoanFollow.SC_UserInfo_ID _
                                            , BN_LoanFollow.FDate _
                                            , BN_LoanFollow.FDateDeadline _
                                            , BN_LoanFollow.DelayedPaymentCount _
                                            , BN_LoanFollow.DelayedPaymentTot _
                                            , BN_LoanFollow.RowDesc _
                                            , BN_LoanFollow.UpdatedBy _
                                            , BN_LoanFollow.FDateUpdate _
                                            , BN_LoanFollow.FTimeUpdate _
                                            , BN_LoanFollow.UpdateServerDateTime _
                                            , BN_LoanFollow.RowUpdateVersion _
                                            }
                Dim Values_() As Object = { _
                                            BN_Fix_LoanFollowType_ID_ _
                                            , BN_LoanFollowType_ID_ _
                                            , BN_Customer_ID_ _
                                            , SC_UserInfo_ID_ _
                                            , FDate_ _
                                            , FDateDeadline_ _
                                            , DelayedPaymentCount_ _
                                            , DelayedPaymentTot_ _
                                            , RowDesc_ _
                                            , UpdatedBy_ _
                                            , FDateUpdate_ _
                                            , FTimeUpdate_ _
                                            , SQL_GetDate_ _
                                            , SQL_Increment _
                                            }
                ' The row filter is the placeholder @RowID, and its value is added after the
                ' build, so RowID_ reaches the server as a parameter rather than as text.
                Command_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(BN_LoanFollow.TableName_, Fields_, Values_, "(" & BN_LoanFollow.RowID & " = @" & BN_LoanFollow.RowID & ")")
                Command_.Connection = Connection_
                ' No CommandTimeout is set here, unlike Insert_ and the deletes, so the command
                ' keeps whatever timeout the builder gave it.
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@" & BN_LoanFollow.RowID, RowID_)
                ' Returns True even when no row matched RowID_, because the affected-row count
                ' from ExecuteNonQuery is not checked.
                Command_.ExecuteNonQuery()
                Result_ = True
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Exp_ As Exception

                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Command_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Deletes the row with this RowID inside the caller's transaction. As with Update_,
        ''' success means the command ran, not that a row existed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim Fields_() As Object = {BN_LoanFollow.RowID}
                Dim Values_() As Object = {RowID_}
                ' The builder receives RowID as a one-element field/value pair, in the same
                ' parallel-array form that Insert_ uses.
                Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(BN_LoanFollow.TableName_, Fields_, Values_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()
                Result_ = True
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exp_ As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Command_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Deletes every follow row of one loan in a single command. Zero matching rows still
        ''' returns True, and the filter does not include the company.
        ''' </summary>
        Public Function Delete_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlClient.SqlCommand
            Try
                Dim Fields_() As Object = {BN_LoanFollow.BN_Loan_ID}
                Dim Values_() As Object = {BN_Loan_ID_}
                Command_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(BN_LoanFollow.TableName_, Fields_, Values_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.CommandTimeout = 300
                Command_.ExecuteNonQuery()
                Result_ = True
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
                End With
            Catch Exp_ As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
                End With
            Finally
                Command_.Dispose()
            End Try

            Return Result_
        End Function

        ''' <summary>
        ''' Reads one row by RowID on a fresh connection from PublicVariables.CnString, outside the
        ''' Transaction held by this class. The read is not limited to the current company.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim Ds_ As New DataSet

            Dim Da_ As New SqlClient.SqlDataAdapter

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)

            Dim Cm_ As New SqlClient.SqlCommand
            Try
                Cn_.Open()
                Cm_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_ _
                                                                        , " RowID = @RowID ")
                Cm_.Connection = Cn_
                ' Allows up to 2000 seconds, much longer than the 300 used by the writes.
                Cm_.CommandTimeout = 2000
                Cm_.Parameters.AddWithValue("@RowID", RowID_)
                Da_.SelectCommand = Cm_
                ' Fill creates the first table in Ds_ from the result set; when no row matches,
                ' that table has its columns but zero rows.
                Da_.Fill(Ds_)

            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch Exp_ As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                ' Closes the connection only if it is open, so a failed Open does not raise a
                ' second error inside Finally.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' If Open or Fill failed, Ds_ holds no table and the caller gets a new DataTable with
            ' no columns rather than Nothing. Callers should check Rows.Count or Err_, not test
            ' for Nothing.
            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists one loan's follow rows in the current company with lookup names attached, narrowed
        ''' by active state and by Where_. Where_ is appended as given after "WHERE (1=1)", so it
        ''' must be empty or start with AND or OR, and it may use the outer aliases such as
        ''' GN_Person_ID_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Loan_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet

            Dim Da_ As New SqlClient.SqlDataAdapter

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)

            Dim Cm_ As New SqlClient.SqlCommand
            Try
                Dim IsActive_Str As String = ""
                ' All adds no filter, Active adds IsActive=1 and DeActive adds IsActive=0. Any
                ' other value leaves the string empty and so behaves like All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Str = ""
                    Case Enums.IsActive.Active
                        IsActive_Str = "and (A." & BN_LoanFollow.IsActive & "=1)"
                    Case Enums.IsActive.DeActive
                        IsActive_Str = "and (A." & BN_LoanFollow.IsActive & "=0)"
                End Select


                ' The inner query returns every column of A plus names looked up through LEFT
                ' JOINs, so a row with a NULL customer, type or user still appears, with NULL in
                ' the matching name column. The customer reaches a person through
                ' BN_Customer.GN_Person_ID, and SC_UserInfo is joined three times, as UI, U1 and
                ' U2, for SC_UserInfo_ID, InsertedBy and UpdatedBy.
                Dim Str_Select As String = "" _
                                             & "SELECT A.*" & vbCrLf _
                                             & ",FLFT." & BN_Fix_LoanFollowType.Caption & " AS BN_Fix_LoanFollowType_ID_N" & vbCrLf _
                                             & ",LFT." & BN_LoanFollowType.RowName & " AS BN_LoanFollowType_ID_N" & vbCrLf _
                                             & ",P." & GN_Person.RowCode & " AS GN_Person_ID_C" & vbCrLf _
                                             & ",P." & GN_Person.RowName & " AS GN_Person_ID_N" & vbCrLf _
                                             & ",UI." & SC_UserInfo.RowName & " AS SC_UserInfo_ID_N" & vbCrLf _
                                             & ",U1." & SC_UserInfo.RowName & " AS InsertedBy_N" & vbCrLf _
                                             & ",U2." & SC_UserInfo.RowName & " AS UpdatedBy_N" & vbCrLf _
                                         & "FROM " & TableName_ & " A " & vbCrLf _
                                             & "LEFT JOIN " & BN_Fix_LoanFollowType.TableName_ & " FLFT ON A." & BN_LoanFollow.BN_Fix_LoanFollowType_ID & " = FLFT." & BN_Fix_LoanFollowType.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_LoanFollowType.TableName_ & " LFT ON A." & BN_LoanFollow.BN_LoanFollowType_ID & " = LFT." & BN_LoanFollowType.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_Customer.TableName_ & " C ON A." & BN_LoanFollow.BN_Customer_ID & " = C." & BN_Customer.RowID & vbCrLf _
                                             & "LEFT JOIN " & GN_Person.TableName_ & " P ON C." & BN_Customer.GN_Person_ID & " = P." & GN_Person.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " UI ON A." & BN_LoanFollow.SC_UserInfo_ID & " = UI." & SC_UserInfo.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " U1 ON A." & BN_LoanFollow.InsertedBy & " = U1." & SC_UserInfo.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " U2 ON A." & BN_LoanFollow.UpdatedBy & " = U2." & SC_UserInfo.RowID & vbCrLf _
                                         & "WHERE " & " (A." & BN_LoanFollow.GN_Company_ID & " = @" & BN_LoanFollow.GN_Company_ID & ")" & vbCrLf _
                                                   & " AND (A." & BN_LoanFollow.BN_Loan_ID & " = @" & BN_LoanFollow.BN_Loan_ID & ")" & vbCrLf _
                                         & IsActive_Str & vbCrLf
                ' Wrapping the select as derived table Q lets Where_ and ORDER BY use the aliased
                ' columns, which the inner WHERE cannot see. ORDER BY sits outside because SQL
                ' Server rejects ORDER BY in a derived table without TOP. READ UNCOMMITTED makes
                ' this batch read without shared locks, so it can return rows from transactions
                ' that are not yet committed, including a pending Insert_ made through this class.
                Dim Str_Cm As String = "" _
                                         & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf _
                                         & "SELECT * FROM " & vbCrLf _
                                         & "(" & Str_Select & ")Q" & vbCrLf _
                                         & "WHERE " & " (1=1) " & vbCrLf _
                                         & Where_ & vbCrLf _
                                         & "ORDER BY " & BN_LoanFollow.FDateDeadline & " ASC" & vbCrLf

                ' The connection opens only after the SQL text is built, so a failure while
                ' building the text never leaves a connection open.
                Cn_.Open()
                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Cm
                With Cm_.Parameters
                    ' The company comes from the session, not from a parameter, so only the
                    ' current company's rows are returned, whatever Where_ says about other
                    ' columns.
                    .AddWithValue("@" & BN_LoanFollow.GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & BN_LoanFollow.BN_Loan_ID, BN_Loan_ID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch Exp_ As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Company-wide report of follow rows across all loans, adding the account number, the
        ''' default owner's name and loan figures. IsFilter_FDate_ adds an inclusive BETWEEN on the
        ''' column named by FDate_FieldName_. Where_ follows the same rules as in Select_All, and
        ''' without an ORDER BY the row order is left to the server.
        ''' </summary>
        Public Function Report_All(ByVal IsActive_ As Enums.IsActive, ByVal IsFilter_FDate_ As Boolean, ByVal FDate_FieldName_ As String, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet

            Dim Da_ As New SqlClient.SqlDataAdapter

            Dim Cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)

            Dim Cm_ As New SqlClient.SqlCommand
            Try
                Dim IsActive_Str As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Str = ""
                    Case Enums.IsActive.Active
                        IsActive_Str = "and (A." & BN_LoanFollow.IsActive & "=1)"
                    Case Enums.IsActive.DeActive
                        IsActive_Str = "and (A." & BN_LoanFollow.IsActive & "=0)"
                End Select

                ' Wraps the caller's column name in brackets and doubles each "]", so the text is
                ' read as a single bracketed identifier: FDateDeadline becomes [FDateDeadline] and
                ' a]b becomes [a]]b].
                Dim FDate_FieldName_Safe As String = "[" & Replace(FDate_FieldName_, "]", "]]") & "]"

                ' The join chain runs from the follow row to loan L, request detail LRD, request
                ' header LRH and account BA. It continues to owner BAOW, limited to IsDefaultOwner
                ' = 'True', then to customer C2 and person P2. An account with two owners flagged
                ' as default lists the follow row twice, and one with no default owner gives NULL
                ' in BAOW_GN_Person_ID_N.
                Dim Str_Select As String = "" _
                                             & "SELECT A.*" & vbCrLf _
                                             & ",FLFT." & BN_Fix_LoanFollowType.Caption & " AS BN_Fix_LoanFollowType_ID_N" & vbCrLf _
                                             & ",LFT." & BN_LoanFollowType.RowName & " AS BN_LoanFollowType_ID_N" & vbCrLf _
                                             & ",P." & GN_Person.RowCode & " AS GN_Person_ID_C" & vbCrLf _
                                             & ",P." & GN_Person.RowName & " AS GN_Person_ID_N" & vbCrLf _
                                             & ",BA." & BN_Account.AccountNo & vbCrLf _
                                             & ",P2." & GN_Person.RowName & " AS BAOW_GN_Person_ID_N" & vbCrLf _
                                             & ",L." & BN_Loan.LoanNo & vbCrLf _
                                             & ",L." & BN_Loan.LoanTot & vbCrLf _
                                             & ",L." & BN_Loan.PaymentCount & vbCrLf _
                                             & ",L." & BN_Loan.PaymentTot & vbCrLf _
                                             & ",L." & BN_Loan.PaidFDate & vbCrLf _
                                             & ",UI." & SC_UserInfo.RowName & " AS SC_UserInfo_ID_N" & vbCrLf _
                                             & ",U1." & SC_UserInfo.RowName & " AS InsertedBy_N" & vbCrLf _
                                             & ",U2." & SC_UserInfo.RowName & " AS UpdatedBy_N" & vbCrLf _
                                         & "FROM " & TableName_ & " A " & vbCrLf _
                                             & "LEFT JOIN " & BN_Fix_LoanFollowType.TableName_ & " FLFT ON A." & BN_LoanFollow.BN_Fix_LoanFollowType_ID & " = FLFT." & BN_Fix_LoanFollowType.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_LoanFollowType.TableName_ & " LFT ON A." & BN_LoanFollow.BN_LoanFollowType_ID & " = LFT." & BN_LoanFollowType.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_Customer.TableName_ & " C ON A." & BN_LoanFollow.BN_Customer_ID & " = C." & BN_Customer.RowID & vbCrLf _
                                             & "LEFT JOIN " & GN_Person.TableName_ & " P ON C." & BN_Customer.GN_Person_ID & " = P." & GN_Person.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " UI ON A." & BN_LoanFollow.SC_UserInfo_ID & " = UI." & SC_UserInfo.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_Loan.TableName_ & " L ON A." & BN_LoanFollow.BN_Loan_ID & " = L." & BN_Loan.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_LoanRequestD.TableName_ & " LRD ON L." & BN_Loan.BN_LoanRequestD_ID & " = LRD." & BN_LoanRequestD.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_LoanRequestH.TableName_ & " LRH ON LRD." & BN_LoanRequestD.BN_LoanRequestH_ID & " = LRH." & BN_LoanRequestH.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_Account.TableName_ & " BA ON LRH." & BN_LoanRequestH.BN_Account_ID & " = BA." & BN_Account.RowID & vbCrLf _
                                             & "LEFT JOIN " & BN_AccountOwner.TableName_ & " BAOW ON BAOW." & BN_AccountOwner.BN_Account_ID & " = BA." & BN_Account.RowID & " AND BAOW." & BN_AccountOwner.IsDefaultOwner & " = 'True'" & vbCrLf _
                                             & "LEFT JOIN " & BN_Customer.TableName_ & " C2 ON BAOW." & BN_AccountOwner.BN_Customer_ID & " = C2." & BN_Customer.RowID & vbCrLf _
                                             & "LEFT JOIN " & GN_Person.TableName_ & " P2 ON C2." & BN_Customer.GN_Person_ID & " = P2." & GN_Person.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " U1 ON A." & BN_LoanFollow.InsertedBy & " = U1." & SC_UserInfo.RowID & vbCrLf _
                                             & "LEFT JOIN " & SC_UserInfo.TableName_ & " U2 ON A." & BN_LoanFollow.UpdatedBy & " = U2." & SC_UserInfo.RowID & vbCrLf _
                                         & "WHERE " & " (A." & BN_LoanFollow.GN_Company_ID & " = @" & BN_LoanFollow.GN_Company_ID & ")" & vbCrLf _
                                                   & If(IsFilter_FDate_, "AND (A." & FDate_FieldName_Safe & " BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf, "") _
                                        & IsActive_Str & vbCrLf

                ' Uses the same derived-table wrapping as Select_All, so Where_ can refer to outer
                ' names such as LoanNo or BAOW_GN_Person_ID_N.
                Dim Str_Cm As String = "" _
                                         & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf _
                                         & "SELECT * FROM " & vbCrLf _
                                         & "(" & Str_Select & ")Q" & vbCrLf _
                                         & "WHERE " & " (1=1) " & vbCrLf _
                                         & Where_ & vbCrLf _
                                         & vbCrLf

                Cn_.Open()
                Cm_.Connection = Cn_
                Cm_.CommandType = CommandType.Text
                Cm_.CommandText = Str_Cm
                With Cm_.Parameters
                    .AddWithValue("@" & BN_LoanFollow.GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
                    ' Both date parameters are added as strings even when IsFilter_FDate_ is
                    ' False; the text then never references them, and SQL Server accepts
                    ' parameters that the text does not use.
                    .AddWithValue("@FDate_1", FDate_1_)
                    .AddWithValue("@FDate_2", FDate_2_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp_.Message
                    .ErrNumber = Err.Number & "/" & SqlExp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Report_All"
                End With
            Catch Exp_ As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Report_All"
                End With
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            ' Same fallback as the other reads: a failed query returns a new column-less
            ' DataTable, with details in Err_.
            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Clears any earlier error in PublicVariables.Err_ and returns True whatever RowID_ is.
        ''' The MsgErr call is tied to a False result with IsShowErrMsg_ set.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            PublicVariables.Err_.ClearErr()
            Result_ = True

            If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Result_
        End Function

        ''' <summary>
        ''' Same pattern as CanEdit: callers get True and a cleared Err_ for any RowID_ before
        ''' calling Delete_.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            PublicVariables.Err_.ClearErr()
            Result_ = True

            If Not Result_ And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return Result_
        End Function

    End Class
End Namespace
