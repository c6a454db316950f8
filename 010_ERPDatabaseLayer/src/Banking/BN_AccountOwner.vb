Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary

Namespace Banking
''' <summary>
''' Data access for the BN_AccountOwner table, which links a BN_Account row to a BN_Customer row.
''' Write methods (insert, update, delete, default-owner reset) run on the caller's Connection and
''' Transaction. Read methods each open their own connection from PublicVariables.CnString and close
''' it before returning. No method throws to its caller: failures are written to Err_, and the
''' method returns its starting value (False, -1 or an empty DataTable).
''' </summary>
Public Class BN_AccountOwner
   Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountOwner."
   ''' <summary>
   ''' Used as the target table for every SQL_Builder call. The column-name constants below are the
   ''' field names passed to the builder and also name the result columns that callers read from the
   ''' returned DataTables.
   ''' </summary>
   Public Const TableName_ As String = "BN_AccountOwner"
   Public Const RowID As String = "RowID"
   Public Const GN_Company_ID As String = "GN_Company_ID"
   Public Const BN_Account_ID As String = "BN_Account_ID"
   Public Const BN_Customer_ID As String = "BN_Customer_ID"
   Public Const LegalPost As String = "LegalPost"
   Public Const IsDefaultOwner As String = "IsDefaultOwner"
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
   ''' Backing field for Transaction. Every write command is enlisted in it. It can be Nothing only
   ''' when the connection has no pending local transaction, because SqlClient rejects a command
   ''' whose Transaction does not match the connection's pending transaction.
   ''' </summary>
   Dim Transaction_ As SqlClient.SqlTransaction
   Property Transaction() As SqlClient.SqlTransaction
      Get
         Return (Transaction_)
      End Get
      Set(ByVal Value As SqlClient.SqlTransaction)
         Transaction_ = Value
      End Set
   End Property
   ''' <summary>
   ''' Backing field for Connection. Insert_, Update_, Update_IsDefaultOwner and both deletes
   ''' execute on it and never open or close it, so the caller must hand in an already open
   ''' connection. The read methods ignore this field.
   ''' </summary>
   Dim Connection_ As SqlClient.SqlConnection
   Property Connection() As SqlClient.SqlConnection
      Get
         Return (Connection_)
      End Get
      Set(ByVal Value As SqlClient.SqlConnection)
         Connection_ = Value
      End Set
   End Property

   ''' <summary>
   ''' Binds the instance to an open connection and, optionally, a transaction. Several write calls
   ''' can then commit or roll back together under the caller's control.
   ''' </summary>
   Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
      Transaction_ = _Transaction
      Connection_ = _Connection
   End Sub
   ''' <summary>
   ''' With this constructor, the Connection property (and Transaction, when one is pending) must be
   ''' set before any write method is called. Otherwise ExecuteNonQuery fails, the catch block
   ''' records the error, and the method returns False.
   ''' </summary>
   Public Sub New()
   End Sub
#Region "Insert"
   ''' <summary>
   ''' Adds one owner row and returns True only if ExecuteNonQuery completed without an exception.
   ''' The company, inserting user and insert date and time are filled in here from the session, not
   ''' taken from the caller. IsDefaultOwner and IsActive are not among the inserted fields, so
   ''' their values come from whatever the table supplies.
   ''' </summary>
   Public Function Insert_(ByVal BN_Account_ID_ As Int64, ByVal BN_Customer_ID_ As Int64, ByVal LegalPost_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
      ' Starts as False so every failure path, including a failure in the builder or in the CInt
      ' conversions below, returns False without further assignment.
      Insert_ = False
      Dim SqlCommand_ As New SqlClient.SqlCommand
      Try
         ' CInt narrows the session company and user IDs to Int32. A value outside the Int32 range
         ' raises an overflow, which the general catch turns into a False result.
         Dim CurrentCompany As Int32 = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
         Dim CurrentUserID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
         ' The insert date is stored as a string from FarsiDate.strFarsiDate and the time as a
         ' string from MyFormatTime, in FDateInsert and FTimeInsert respectively.
         Dim StrFarsiDate_ As String = FarsiDate.strFarsiDate
         Dim MyFormatTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
         ' Fields and Values are matched by position, so both arrays must keep the same length and
         ' order. For example, the fourth field LegalPost receives the fourth value LegalPost_.
         Dim Fields() As Object = {GN_Company_ID, BN_Account_ID, BN_Customer_ID, LegalPost, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
         Dim Values() As Object = {CurrentCompany, BN_Account_ID_, BN_Customer_ID_, LegalPost_, RowDesc_, CurrentUserID, StrFarsiDate_, MyFormatTime_, UniqueIdentifierValue_}

         ' The builder returns a new command that replaces the one created at the top. Connection,
         ' transaction and timeout must therefore be set after this call, not before.
         SqlCommand_ = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)

         SqlCommand_.Connection = Connection_
         SqlCommand_.Transaction = Transaction_
         ' 300 seconds for the insert. Update_ and Update_IsDefaultOwner do not set this, so they
         ' keep the SqlCommand default.
         SqlCommand_.CommandTimeout = 300
         SqlCommand_.ExecuteNonQuery()
         Insert_ = True

      Catch ex As SqlClient.SqlException
         Err_.ErrDesc = ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Insert_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Insert_"

      Finally
         ' Runs on both success and failure paths.
         SqlCommand_.Dispose()
      End Try
   End Function
#End Region

#Region "Update"
   ''' <summary>
   ''' Rewrites the editable columns of the row identified by RowID_ and stamps the updating user,
   ''' date and time. GN_Company_ID and the insert stamps are left untouched. Returns True when the
   ''' statement ran without error, even if no row matched RowID_.
   ''' </summary>
   Public Function Update_(ByVal RowID_ As Int64, ByVal BN_Account_ID_ As Int64, ByVal BN_Customer_ID_ As Int64, ByVal LegalPost_ As String, ByVal RowDesc_ As String) As Boolean
      Update_ = False
      Dim SqlCommand_ As New SqlClient.SqlCommand
      Try
         Dim CurrentUserID As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
         Dim StrFarsiDate_ As String = FarsiDate.strFarsiDate
         Dim MyFormatTime_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

         ' The server date-time and the version increment are passed as strings that carry the
         ' "<<Sql_Keyword>>" marker followed by SQL text (GETDATE() and RowUpdateVersion + 1). The
         ' other entries in Values are plain data.
         Dim ServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
         Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

         ' Fields and Values are again paired by position. UpdateServerDateTime pairs with
         ' ServerDateTime_ and RowUpdateVersion pairs with RowUpdateVersion_, so reordering one
         ' array without the other writes values into the wrong columns.
         Dim Fields() As Object = {BN_Account_ID, BN_Customer_ID, LegalPost, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
         Dim Values() As Object = {BN_Account_ID_, BN_Customer_ID_, LegalPost_, RowDesc_, CurrentUserID, StrFarsiDate_, MyFormatTime_, ServerDateTime_, RowUpdateVersion_}

         ' The WHERE text refers to @RowID, which is added to the command below. The parameter
         ' must be added after the builder returns, because the builder's command replaces the
         ' original one.
         SqlCommand_ = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")

         SqlCommand_.Connection = Connection_
         SqlCommand_.Transaction = Transaction_
         SqlCommand_.Parameters.AddWithValue("@RowID", RowID_)
         SqlCommand_.ExecuteNonQuery()
         Update_ = True

      Catch ex As SqlClient.SqlException
         Err_.ErrDesc = ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Update_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Update_"

      Finally
         SqlCommand_.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Resets the default-owner flag for one account so that exactly the owner with the smallest
   ''' RowID is marked True. Example: owners with RowIDs 12, 15 and 20 all become False, then row 12
   ''' becomes True. With no owners, both statements affect zero rows and the method still returns
   ''' True.
   ''' </summary>
   Public Function Update_IsDefaultOwner(ByVal BN_Account_ID_ As Int64) As Boolean
      Update_IsDefaultOwner = False
      Dim SqlCommand_ As New SqlClient.SqlCommand
      Try
         Dim SqlStr_ As String = ""
         ' Two UPDATE statements are sent as one batch on the caller's connection and transaction.
         ' The clear-all step must come first; reversing the order would leave every owner False.
         SqlStr_ += "UPDATE BN_AccountOwner" & vbCrLf
         SqlStr_ += "SET IsDefaultOwner = 'False' " & vbCrLf
         SqlStr_ += "WHERE (BN_Account_ID = @BN_Account_ID)" & vbCrLf
         SqlStr_ += vbCrLf
         SqlStr_ += "UPDATE BN_AccountOwner" & vbCrLf
         SqlStr_ += "SET IsDefaultOwner = 'True' " & vbCrLf
         SqlStr_ += "WHERE (BN_Account_ID = @BN_Account_ID)" & vbCrLf
         ' The subquery picks the lowest RowID among this account's owners. Which customer becomes
         ' default therefore depends on insertion order, not on any value the caller passes.
         SqlStr_ += "AND (RowID = (SELECT MIN(BAOW.RowID) FROM BN_AccountOwner BAOW WHERE (BAOW.BN_Account_ID = @BN_Account_ID) ))" & vbCrLf
         SqlStr_ += vbCrLf

         ' Runs inside Transaction_ when one is set, so the clear and the set commit or roll back
         ' together with the caller's other work.
         SqlCommand_.Connection = Connection_
         SqlCommand_.Transaction = Transaction_
         SqlCommand_.CommandType = CommandType.Text
         SqlCommand_.CommandText = SqlStr_

         ' Both statements reference @BN_Account_ID, and one parameter serves all three uses in
         ' the batch.
         SqlCommand_.Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
         SqlCommand_.ExecuteNonQuery()
         Update_IsDefaultOwner = True

      Catch ex As SqlClient.SqlException
         Err_.ErrDesc = ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Update_IsDefaultOwner"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Update_IsDefaultOwner"

      Finally
         SqlCommand_.Dispose()
      End Try
   End Function

#End Region

#Region "Delete"
   ''' <summary>
   ''' Deletes one owner row by RowID through SQL_Builder, on the caller's connection and
   ''' transaction. The condition uses only RowID, with no company check. Returns True when the
   ''' command ran, whether or not a row existed.
   ''' </summary>
   Public Function Delete_(ByVal RowID_ As Int64) As Boolean
      Delete_ = False
      Dim SqlCommand_ As New SqlClient.SqlCommand
      Try
         Dim Fields() As Object = {RowID}
         Dim Values() As Object = {RowID_}

         ' The one-element Fields and Values arrays produce a delete matched on RowID alone.
         SqlCommand_ = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
         SqlCommand_.Connection = Connection_
         SqlCommand_.Transaction = Transaction_
         SqlCommand_.CommandTimeout = 300
         SqlCommand_.ExecuteNonQuery()
         Delete_ = True

      Catch ex As SqlClient.SqlException
         Err_.ErrDesc = ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Delete_"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Delete_"

      Finally
         SqlCommand_.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Removes every owner row of the given account in one statement, again without a company
   ''' condition. If this is combined with Update_IsDefaultOwner in the same transaction, the
   ''' account is left with no default owner.
   ''' </summary>
   Public Function Delete_By_BN_Account_ID(ByVal BN_Account_ID_ As Int64) As Boolean
      Delete_By_BN_Account_ID = False
      Dim SqlCommand_ As New SqlClient.SqlCommand
      Try
         Dim Fields() As Object = {BN_Account_ID}
         Dim Values() As Object = {BN_Account_ID_}

         ' Same builder call as in Delete_, but keyed on BN_Account_ID, so it can remove many
         ' rows.
         SqlCommand_ = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
         SqlCommand_.Connection = Connection_
         SqlCommand_.Transaction = Transaction_
         SqlCommand_.CommandTimeout = 300
         SqlCommand_.ExecuteNonQuery()
         Delete_By_BN_Account_ID = True

      Catch ex As SqlClient.SqlException
         Err_.ErrDesc = ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Delete_By_BN_Account_ID"

      Catch ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Delete_By_BN_Account_ID"

      Finally
         SqlCommand_.Dispose()
      End Try
   End Function
#End Region

#Region "Select"
   ''' <summary>
   ''' Returns the raw BN_AccountOwner row for RowID_, or an empty DataTable when nothing matches or
   ''' the query fails. Unlike the other reads, it does not switch the isolation level. It runs on a
   ''' fresh connection, outside any transaction held by the caller.
   ''' </summary>
   Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
      Dim Ds As New DataSet
      Dim Da As New SqlClient.SqlDataAdapter
      ' A separate connection means rows written by an uncommitted caller transaction may not be
      ' visible here, or may block, depending on the locks that transaction holds.
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Try
         Cn.Open()
         ' The filter text names @RowID, and the parameter is added after the command is built.
         Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

         Cmd.Connection = Cn
         ' 2000 seconds. The joined list queries below leave the timeout at the SqlCommand
         ' default.
         Cmd.CommandTimeout = 2000
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         Da.SelectCommand = Cmd

         ' Fill opens nothing itself here because Cn is already open. It adds one table to Ds when
         ' the query succeeds.
         Da.Fill(Ds)
      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_By_RowID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_By_RowID"
      Finally
         Cmd.Dispose()
         Da.Dispose()
         ' Closes only if the connection reached the Open state, so a failed Open does not cause a
         ' second error in Finally.
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      ' Ds has no tables when an exception occurred before or during Fill. Returning a new empty
      ' DataTable lets callers test Rows.Count without checking for Nothing.
      If Ds.Tables.Count = 0 Then Return New DataTable
      Return Ds.Tables(0)
   End Function


   ''' <summary>
   ''' Lists the owners of one account in the current company, with customer, person, account,
   ''' lookup captions and user names joined in. IsActive_ filters on the owner row's IsActive.
   ''' Where_ is extra SQL applied to the outer query.
   ''' </summary>
   Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Account_ID_ As Int64, ByVal Where_ As String) As DataTable
      Dim Ds As New DataSet
      Dim Da As New SqlClient.SqlDataAdapter
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Try
         'Prepare Where String
         Dim StrIsActive As String = ""
         ' An IsActive_ value outside the three handled cases leaves StrIsActive empty, which
         ' behaves like All.
         Select Case IsActive_
         Case ERP_Common.Enums.IsActive.All
            StrIsActive = ""
         Case ERP_Common.Enums.IsActive.OnlyActive
            StrIsActive = "and (A.IsActive=1)"
         Case ERP_Common.Enums.IsActive.OnlyNonActive
            StrIsActive = "and (A.IsActive=0)"
         End Select

         ' Every join is a LEFT JOIN, so an owner row still appears when its customer, person,
         ' account or lookup rows are missing; the joined columns are then NULL.
         Dim SqlStr_Select_Part As String = ""
         SqlStr_Select_Part += "SELECT A.*" & vbCrLf
         SqlStr_Select_Part += ",C.GN_Person_ID" & vbCrLf
         SqlStr_Select_Part += ",BA.AccountNo" & vbCrLf
         SqlStr_Select_Part += ",BA.FDateOpen" & vbCrLf
         SqlStr_Select_Part += ",BA.RowDesc AS BA_RowDesc" & vbCrLf
         ' The _C and _N aliases give the person's code and name under column names derived from
         ' the foreign key. Callers and Where_ filters refer to these alias names.
         SqlStr_Select_Part += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
         SqlStr_Select_Part += ",P.RowName AS GN_Person_ID_N" & vbCrLf
         SqlStr_Select_Part += ",P.FatherName" & vbCrLf
         SqlStr_Select_Part += ",P.NationalNumber" & vbCrLf
         SqlStr_Select_Part += ",P.IdNumber" & vbCrLf
         SqlStr_Select_Part += ",P.DateOfBirth" & vbCrLf
         SqlStr_Select_Part += ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",U1.RowName AS InsertedBy_N" & vbCrLf
         SqlStr_Select_Part += ",U2.RowName AS UpdatedBy_N" & vbCrLf
         SqlStr_Select_Part += "FROM BN_AccountOwner A " & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON BA.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_LegalAccountType FLAT ON BA.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_LegalAccountType LAT ON BA.BN_LegalAccountType_ID = LAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         ' The company always comes from the session, not from a parameter, so the same account ID
         ' never returns rows of another company.
         SqlStr_Select_Part += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         SqlStr_Select_Part += "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf


         ' The IsActive condition is appended inside the inner query, where the alias A is still
         ' visible; it could not go in the outer query.
         SqlStr_Select_Part = SqlStr_Select_Part & StrIsActive & vbCrLf

         Dim SqlStr_Where_Part As String = ""
         ' The isolation level is set at the start of the same batch, so this read can return rows
         ' from other sessions' uncommitted transactions instead of waiting on their locks.
         SqlStr_Where_Part += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlStr_Where_Part += "SELECT * FROM " & vbCrLf
         ' The joined query is wrapped as derived table Q. Where_ can then filter on the aliased
         ' output columns, such as GN_Person_ID_N or BA_RowDesc, which are not addressable in the
         ' inner WHERE.
         SqlStr_Where_Part += "(" & SqlStr_Select_Part & ")Q" & vbCrLf
         ' WHERE (1=1) makes any Where_ text valid when it starts with AND or OR. An empty Where_
         ' leaves the query unfiltered beyond the inner conditions, e.g. Where_ = "AND
         ' (IsDefaultOwner = 1)".
         SqlStr_Where_Part += "WHERE (1=1) " & vbCrLf
         ' Where_ is inserted as SQL text, not as a parameter, so any value inside it must already
         ' be formatted as SQL.
         SqlStr_Where_Part += Where_ & vbCrLf
         SqlStr_Where_Part += vbCrLf

         ' The connection is opened only after the SQL text is complete, so a string-building
         ' error never leaves an open connection behind.
         Cn.Open()

         With Cmd
            .Connection = Cn
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr_Where_Part
            With .Parameters
               ' Both parameters are bound here, matching the @GN_Company_ID and @BN_Account_ID
               ' placeholders in the inner query.
               .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
               .AddWithValue("@BN_Account_ID", BN_Account_ID_)

            End With
         End With

         Da.SelectCommand = Cmd

         Da.Fill(Ds)
      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All"
      Finally
         Cmd.Dispose()
         Da.Dispose()
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      If Ds.Tables.Count = 0 Then Return New DataTable
      Return Ds.Tables(0)
   End Function

   ''' <summary>
   ''' Free-text search over all owner rows of the current company, not limited to one account. Each
   ''' word of SearchValue_ must match at least one of the listed columns. The result adds
   ''' BA.LegalAccCaption and omits C.GN_Person_ID compared with Select_All.
   ''' </summary>
   Public Function Select_All_2(ByVal IsActive_ As Enums.IsActive, ByVal SearchValue_ As String, ByVal Where_ As String) As DataTable
      Dim Ds As New DataSet
      Dim Da As New SqlClient.SqlDataAdapter
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Try
         ' A SearchValue_ of Nothing makes Trim throw; the general catch records it and the method
         ' returns an empty DataTable.
         SearchValue_ = SearchValue_.Trim
         SearchValue_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetRemoveExtraBlank(SearchValue_)
         ' After trimming and removing repeated blanks, splitting on a single space yields one
         ' word per term. For example, "ali  1360" becomes Words = {"ali", "1360"}. An empty
         ' string gives a one-element array holding "".
         Dim Words() As String = Split(SearchValue_, " ")

         'Prepare Where String
         Dim StrIsActive As String = ""
         Select Case IsActive_
         Case ERP_Common.Enums.IsActive.All
            StrIsActive = ""
         Case ERP_Common.Enums.IsActive.OnlyActive
            StrIsActive = "and (A.IsActive=1)"
         Case ERP_Common.Enums.IsActive.OnlyNonActive
            StrIsActive = "and (A.IsActive=0)"
         End Select

         Dim SqlStr_Select_Part As String = ""
         SqlStr_Select_Part += "SELECT A.*" & vbCrLf
         SqlStr_Select_Part += ",BA.AccountNo" & vbCrLf
         SqlStr_Select_Part += ",BA.FDateOpen" & vbCrLf
         SqlStr_Select_Part += ",BA.LegalAccCaption" & vbCrLf
         SqlStr_Select_Part += ",BA.RowDesc AS BA_RowDesc" & vbCrLf
         SqlStr_Select_Part += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
         SqlStr_Select_Part += ",P.RowName AS GN_Person_ID_N" & vbCrLf
         SqlStr_Select_Part += ",P.FatherName" & vbCrLf
         SqlStr_Select_Part += ",P.NationalNumber" & vbCrLf
         SqlStr_Select_Part += ",P.IdNumber" & vbCrLf
         SqlStr_Select_Part += ",P.DateOfBirth" & vbCrLf
         SqlStr_Select_Part += ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",U1.RowName AS InsertedBy_N" & vbCrLf
         SqlStr_Select_Part += ",U2.RowName AS UpdatedBy_N" & vbCrLf
         SqlStr_Select_Part += "FROM BN_AccountOwner A " & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON BA.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_LegalAccountType FLAT ON BA.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_LegalAccountType LAT ON BA.BN_LegalAccountType_ID = LAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         SqlStr_Select_Part += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

         ' The search clauses are added only for a non-empty search. With an empty search, the
         ' query returns all company rows that pass the IsActive and Where_ filters.
         If SearchValue_.Trim.Length > 0 Then
            For I As Int32 = LBound(Words) To UBound(Words)
               Dim SingleWord As String = Words(I)
               ' Each word opens its own AND group of OR'd LIKE tests. Two words therefore mean a
               ' row must contain "ali" in some column and "1360" in some column, not necessarily
               ' the same column.
               SqlStr_Select_Part += "AND ( " & vbCrLf
               ' RowID is cast to NVARCHAR so a typed number can match the row ID as a substring;
               ' for example, "13" matches RowIDs 13, 113 and 1300.
               SqlStr_Select_Part += "(CAST(A.RowID AS NVARCHAR(50))  LIKE '%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               ' The word is passed as @SearchValueN and wrapped in % on both sides, so it is
               ' matched as a substring. Any % or _ inside the word still acts as a LIKE wildcard.
               SqlStr_Select_Part += "OR (BA.AccountNo LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (BA.FDateOpen LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (BA.LegalAccCaption LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (BA.RowDesc LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (FAT1.Caption LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (FAT2.Caption LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (FAPT.Caption LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (FLAT.Caption LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (LAT.RowName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.RowCode LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.RowName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.NationalNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.DateOfBirth LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.FatherName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               ' The person's address, phone, mobile, e-mail, web and identity columns are
               ' searched but are not returned in the select list, so a row can match on a column
               ' the caller cannot see.
               SqlStr_Select_Part += "OR (P.HomeAddress LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.HomeMobileNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.IdNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.IdSerial LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.IdSeri LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.ReagentRowName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.MobileForSMS LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.PlaceOfBirth LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.EmailAddress LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.WebSiteAddress LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.BlogAddress LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.HomePhoneNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.WorkPhoneNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.FaxNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.WorkAddress LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.WorkMobileNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.InLatinName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.HomePostalCode LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.EconomicNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.NationalIdLegal LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.RegistrationNumber LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (P.RowDesc LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (U1.RowName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += "OR (U2.RowName LIKE N'%' + @SearchValue" & I.ToString & " + '%')" & vbCrLf
               SqlStr_Select_Part += ") " & vbCrLf
            Next I
         End If

         ' Appended after the search groups, inside the inner query, for the same alias-scope
         ' reason as in Select_All.
         SqlStr_Select_Part = SqlStr_Select_Part & StrIsActive & vbCrLf

         Dim SqlStr_Where_Part As String = ""
         SqlStr_Where_Part += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlStr_Where_Part += "SELECT * FROM " & vbCrLf
         SqlStr_Where_Part += "(" & SqlStr_Select_Part & ")Q" & vbCrLf
         SqlStr_Where_Part += "WHERE (1=1) " & vbCrLf
         SqlStr_Where_Part += Where_ & vbCrLf
         SqlStr_Where_Part += vbCrLf

         Cn.Open()

         With Cmd
            .Connection = Cn
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr_Where_Part
            With .Parameters
               .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


               ' One parameter is bound per word, using the same index as the SQL loop, so
               ' @SearchValue0 carries Words(0) and so on. This loop runs even when the search
               ' clauses were skipped; @SearchValue0 is then bound to an empty string that the SQL
               ' does not use.
               For I As Int32 = LBound(Words) To UBound(Words)
                  .AddWithValue("@SearchValue" & I.ToString, Words(I))
               Next
            End With
         End With

         Da.SelectCommand = Cmd

         Da.Fill(Ds)
      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All_2"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All_2"
      Finally
         Cmd.Dispose()
         Da.Dispose()
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      If Ds.Tables.Count = 0 Then Return New DataTable
      Return Ds.Tables(0)
   End Function

   ''' <summary>
   ''' Lists the accounts owned by one customer in the current company, with the same joins as
   ''' Select_All plus the remaining balance from the account's last transaction. Filtering and the
   ''' Where_ rules are the same as in Select_All.
   ''' </summary>
   Public Function Select_All_By_BN_Customer_ID(ByVal IsActive_ As Enums.IsActive, ByVal BN_Customer_ID_ As Int64, ByVal Where_ As String) As DataTable
      Dim Ds As New DataSet
      Dim Da As New SqlClient.SqlDataAdapter
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Try
         'Prepare Where String
         Dim StrIsActive As String = ""
         Select Case IsActive_
         Case ERP_Common.Enums.IsActive.All
            StrIsActive = ""
         Case ERP_Common.Enums.IsActive.OnlyActive
            StrIsActive = "and (A.IsActive=1)"
         Case ERP_Common.Enums.IsActive.OnlyNonActive
            StrIsActive = "and (A.IsActive=0)"
         End Select

         Dim SqlStr_Select_Part As String = ""
         SqlStr_Select_Part += "SELECT A.*" & vbCrLf
         SqlStr_Select_Part += ",BA.AccountNo" & vbCrLf
         SqlStr_Select_Part += ",BA.FDateOpen" & vbCrLf
         SqlStr_Select_Part += ",BA.RowDesc AS BA_RowDesc" & vbCrLf
         SqlStr_Select_Part += ",P.RowCode AS GN_Person_ID_C" & vbCrLf
         SqlStr_Select_Part += ",P.RowName AS GN_Person_ID_N" & vbCrLf
         SqlStr_Select_Part += ",P.FatherName" & vbCrLf
         SqlStr_Select_Part += ",P.NationalNumber" & vbCrLf
         SqlStr_Select_Part += ",P.IdNumber" & vbCrLf
         SqlStr_Select_Part += ",P.DateOfBirth" & vbCrLf
         SqlStr_Select_Part += ",FAT1.Caption AS BN_Fix_AccountType1_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAT2.Caption AS BN_Fix_AccountType2_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FAPT.Caption AS BN_Fix_AccountPaymentType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",FLAT.Caption AS BN_Fix_LegalAccountType_ID_N" & vbCrLf
         SqlStr_Select_Part += ",LAT.RowName AS BN_LegalAccountType_ID_N" & vbCrLf
         ' RemainedPrice comes from the BN_AccountTransaction row that
         ' BN_Account.BN_AccountTransaction_ID_Last points to. It is NULL for an account with no
         ' such transaction, because the join is a LEFT JOIN.
         SqlStr_Select_Part += ",BAT.RemainedPrice" & vbCrLf
         SqlStr_Select_Part += ",U1.RowName AS InsertedBy_N" & vbCrLf
         SqlStr_Select_Part += ",U2.RowName AS UpdatedBy_N" & vbCrLf
         SqlStr_Select_Part += "FROM BN_AccountOwner A " & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountType2 FAT2 ON BA.BN_Fix_AccountType2_ID = FAT2.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_AccountPaymentType FAPT ON BA.BN_Fix_AccountPaymentType_ID = FAPT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_Fix_LegalAccountType FLAT ON BA.BN_Fix_LegalAccountType_ID = FLAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_LegalAccountType LAT ON BA.BN_LegalAccountType_ID = LAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN BN_AccountTransaction BAT ON BA.BN_AccountTransaction_ID_Last = BAT.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
         SqlStr_Select_Part += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
         SqlStr_Select_Part += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         ' Filters on the customer instead of the account, so one row is returned per account this
         ' customer owns.
         SqlStr_Select_Part += "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf

         SqlStr_Select_Part = SqlStr_Select_Part & StrIsActive & vbCrLf

         Dim SqlStr_Where_Part As String = ""
         SqlStr_Where_Part += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlStr_Where_Part += "SELECT * FROM " & vbCrLf
         SqlStr_Where_Part += "(" & SqlStr_Select_Part & ")Q" & vbCrLf
         SqlStr_Where_Part += "WHERE (1=1) " & vbCrLf
         SqlStr_Where_Part += Where_ & vbCrLf
         SqlStr_Where_Part += vbCrLf

         Cn.Open()

         With Cmd
            .Connection = Cn
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr_Where_Part
            With .Parameters
               .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
               .AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
            End With
         End With
         Da.SelectCommand = Cmd

         Da.Fill(Ds)
      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         ' The routine name recorded in Err_ is the text "Select_All".
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Select_All"
      Finally
         Cmd.Dispose()
         Da.Dispose()
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      If Ds.Tables.Count = 0 Then Return New DataTable
      Return Ds.Tables(0)
   End Function

   ''' <summary>
   ''' Returns True when no other owner row in the current company links the same customer to the
   ''' same account. RowID_ excludes the row being edited from the count. Example: account 7 already
   ''' has customer 30 at RowID 12. Checking with RowID_ = 12 counts 0 and returns True; checking
   ''' with a RowID_ that matches no row counts 1 and returns False. Errors return False.
   ''' </summary>
   Public Function IsUnique_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64, ByVal BN_Account_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
      IsUnique_BN_Customer_ID = False
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim RecordsCount As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlStr += "SELECT COUNT(*) " & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         SqlStr += "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
         SqlStr += "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
         ' Excluding RowID_ lets an unchanged row pass its own uniqueness check during an update.
         SqlStr += "AND (A.RowID <> @RowID)" & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            With .Parameters
               .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
               .AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
               .AddWithValue("@BN_Account_ID", BN_Account_ID_)
               .AddWithValue("@RowID", RowID_)

            End With

            ' COUNT(*) always yields one value. It is converted through GetNumericValue with 0 as
            ' the second argument and then cast to Int64.
            RecordsCount = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0), Int64)
         End With
         ' Only an exact count of zero is unique; any existing duplicate, one or more, gives
         ' False.
         If RecordsCount = 0 Then
            IsUnique_BN_Customer_ID = True
         Else
            IsUnique_BN_Customer_ID = False
         End If

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.IsUnique_BN_Customer_ID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.IsUnique_BN_Customer_ID"
      Finally
         ' The command is released by dropping the reference, not by Dispose, and the connection
         ' is closed only if it was opened.
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function

   ''' <summary>
   ''' True when the customer appears as an owner of at least one account in the current company,
   ''' whatever the row's IsActive or IsDefaultOwner value. Errors return False.
   ''' </summary>
   Public Function IsExist_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64) As Boolean
      IsExist_BN_Customer_ID = False
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim RecordsCount As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         SqlStr += "SELECT COUNT(*) " & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         SqlStr += "AND (A.BN_Customer_ID = @BN_Customer_ID) " & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            With .Parameters
               .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
               .AddWithValue("@BN_Customer_ID", BN_Customer_ID_)

            End With

            RecordsCount = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0), Int64)
         End With
         ' Any positive count means the customer exists; the number of owned accounts is not
         ' returned.
         If RecordsCount > 0 Then
            IsExist_BN_Customer_ID = True
         Else
            IsExist_BN_Customer_ID = False
         End If

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.IsExist_BN_Customer_ID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.IsExist_BN_Customer_ID"
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function

   ''' <summary>
   ''' Returns the customer flagged as default owner of the account, or -1 on error. This lookup has
   ''' no company condition. It relies on IsDefaultOwner being maintained, for example by
   ''' Update_IsDefaultOwner, which marks the lowest RowID.
   ''' </summary>
   Public Function Get_BN_Customer_ID(ByVal BN_Account_ID_ As Int64) As Int64
      Get_BN_Customer_ID = -1
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim BN_Customer_ID As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         ' If more than one row is flagged, ORDER BY RowID with TOP 1 returns the flagged row with
         ' the lowest RowID.
         SqlStr += "SELECT TOP 1 A.BN_Customer_ID " & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
         ' IsDefaultOwner is compared with the string 'True', which SQL Server converts to 1 when
         ' the column is a bit.
         SqlStr += "AND (A.IsDefaultOwner = 'True')" & vbCrLf
         SqlStr += "ORDER BY A.RowID ASC" & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            ' When no owner is flagged, ExecuteScalar returns Nothing, which is passed to
            ' GetNumericValue together with -1.
            BN_Customer_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1), Int64)
         End With
         Get_BN_Customer_ID = BN_Customer_ID

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Customer_ID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Customer_ID"
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function

   ''' <summary>
   ''' Returns the customer of a single owner row identified by RowID_, or -1 on error; no company
   ''' or active filter applies.
   ''' </summary>
   Public Function Get_BN_Customer_ID_2(ByVal RowID_ As Int64) As Int64
      Get_BN_Customer_ID_2 = -1
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim BN_Customer_ID As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         ' RowID identifies one row, so no TOP or ORDER BY is needed to get a single scalar.
         SqlStr += "SELECT A.BN_Customer_ID " & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "WHERE (A.RowID = @RowID)" & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            .Parameters.AddWithValue("@RowID", RowID_)
            BN_Customer_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1), Int64)
         End With
         Get_BN_Customer_ID_2 = BN_Customer_ID

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Customer_ID_2"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Customer_ID_2"
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function

   ''' <summary>
   ''' Returns the person behind the account's first owner by RowID, regardless of the default-owner
   ''' flag, or -1 on error. This can therefore differ from the person of Get_BN_Customer_ID when
   ''' the flag is on another row.
   ''' </summary>
   Public Function Get_GN_Person_ID(ByVal BN_Account_ID_ As Int64) As Int64
      Get_GN_Person_ID = -1
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim GN_Person_ID As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         ' The LEFT JOIN keeps the owner row even when its customer row is missing; C.GN_Person_ID
         ' is then NULL for that row.
         SqlStr += "SELECT TOP 1 C.GN_Person_ID " & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
         SqlStr += "WHERE (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
         ' Ascending RowID makes TOP 1 deterministic: the earliest inserted owner wins.
         SqlStr += "ORDER BY A.RowID ASC" & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
            GN_Person_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1), Int64)
         End With
         Get_GN_Person_ID = GN_Person_ID

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_GN_Person_ID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_GN_Person_ID"
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function

   ''' <summary>
   ''' Returns one account owned by the customer, across all companies, or -1 on error.
   ''' </summary>
   Public Function Get_BN_Account_ID_By_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64) As Int64
      Get_BN_Account_ID_By_BN_Customer_ID = -1
      Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlClient.SqlCommand
      Dim SqlStr As String
      Dim RowID As Int64
      Try
         SqlStr = ""
         SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         ' With no ORDER BY, which account is returned for a customer who owns several is up to
         ' the server and may vary between runs.
         SqlStr += "SELECT TOP(1) A.BN_Account_ID" & vbCrLf
         SqlStr += "FROM BN_AccountOwner A" & vbCrLf
         SqlStr += "WHERE (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
         SqlStr += vbCrLf

         Cn.Open()
         With Cmd
            .Connection = Cn
            .CommandTimeout = 2000
            .CommandType = System.Data.CommandType.Text
            .CommandText = SqlStr
            .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
            ' The local named RowID holds the account ID and shadows the RowID constant only
            ' inside this method.
            RowID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1), Int64)
         End With
         Get_BN_Account_ID_By_BN_Customer_ID = RowID

      Catch Ex As SqlClient.SqlException
         Err_.ErrDesc = Ex.Message
         Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Account_ID_By_BN_Customer_ID"
      Catch Ex As Exception
         Err_.ErrDesc = Err.Description
         Err_.ErrNumber = CStr(Err.Number)
         Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountOwner.Get_BN_Account_ID_By_BN_Customer_ID"
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
   End Function


#End Region


End Class
End Namespace
