Option Explicit On


Namespace Banking
#Region "BN_LoanSponsor"
	''' <summary>
	''' Data access for the BN_LoanSponsor table, which ties a customer to a loan with an acceptance
	''' status. Insert, update and delete methods run on the connection and transaction held by this
	''' instance. They report failure by returning False, or -1 for counts, after filling the shared
	''' Err_ record. The two Select methods open their own connection from the shared connection
	''' string and rethrow after logging.
	''' </summary>
	Public Class BN_LoanSponsor
		''' <summary>
		''' Prefix for ErrRutine. Each method appends its own name so the shared error record shows
		''' which routine failed, e.g. "ERP_DatabaseLayer.Banking.BN_LoanSponsor.Insert_".
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_LoanSponsor."
		Public Const TableName_ As String = "BN_LoanSponsor"
		Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const BN_Loan_ID As String = "BN_Loan_ID"
		Public Const BN_Customer_ID As String = "BN_Customer_ID"
		Public Const BN_Fix_LoanAcceptStatus_ID As String = "BN_Fix_LoanAcceptStatus_ID"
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

#Region "Property & Variable"
		''' <summary>
		''' Transaction used by every write method. It must belong to Connection_; otherwise
		''' execution throws, the general catch records the error and the method returns False.
		''' </summary>
		Private Transaction_ As System.Data.SqlClient.SqlTransaction
		Property Transaction() As System.Data.SqlClient.SqlTransaction
			Get
				Transaction = Transaction_
			End Get
			Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
				Transaction_ = Value
			End Set
		End Property

		''' <summary>
		''' Connection used by the write methods. It is never opened or closed here, so the caller
		''' must open it before any Insert_, Update_ or Delete_ call and owns its lifetime. The
		''' select and count methods ignore it.
		''' </summary>
		Private Connection_ As System.Data.SqlClient.SqlConnection
		Property Connection() As System.Data.SqlClient.SqlConnection
			Get
				Connection = Connection_
			End Get
			Set(ByVal Value As System.Data.SqlClient.SqlConnection)
				Connection_ = Value
			End Set
		End Property
#End Region

		''' <summary>
		''' Usual constructor for writes. Pass the open connection and its transaction so that
		''' several writes commit or roll back together.
		''' </summary>
		Public Sub New(ByVal _Transaction As System.Data.SqlClient.SqlTransaction, ByVal _Connection As System.Data.SqlClient.SqlConnection)
			Transaction_ = _Transaction
			Connection_ = _Connection
		End Sub

		''' <summary>
		''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select and count
		''' methods, which build their own connection. Write methods then fail on execute and return
		''' False unless both properties are set first.
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Inserts one sponsor row stamped with the current company, current user and current date
		''' and time strings. It returns True once ExecuteNonQuery completes and False after
		''' recording any exception in Err_. The caller's transaction decides whether the row is
		''' kept.
		''' </summary>
		Public Function Insert_(ByVal BN_Loan_ID_ As Int64, ByVal BN_Customer_ID_ As Int64, ByVal BN_Fix_LoanAcceptStatus_ID_ As Int32, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
			' Preset to False so that every exit path other than a completed execute reports
			' failure.
			Insert_ = False
			' Created up front so Finally always has a command to dispose, even if the builder
			' throws before SP is replaced.
			Dim SP As New System.Data.SqlClient.SqlCommand

			Try
                ' Company and user come from the shared session objects, not from parameters. The
                ' row therefore belongs to whoever is logged in when the call is made.
                Dim CompanyID As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
                Dim UserID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim strTimeFormat As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' The name array and value array are matched by position: the fifth name, RowDesc,
                ' receives RowDesc_, and so on. A new column must go at the same index in both
                ' arrays. IsActive, the server timestamps, RowUpdateVersion and the transfer
                ' fields get no value from this insert.
                SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command( _
                    TableName_, _
                    New Object() _
                        { _
                        GN_Company_ID, _
                        BN_Loan_ID, _
                        BN_Customer_ID, _
                        BN_Fix_LoanAcceptStatus_ID, _
                        RowDesc, _
                        InsertedBy, _
                        FDateInsert, _
                        FTimeInsert, _
                        UniqueIdentifierValue _
                        }, _
                    New Object() _
                        { _
                        CompanyID, _
                        BN_Loan_ID_, _
                        BN_Customer_ID_, _
                        BN_Fix_LoanAcceptStatus_ID_, _
                        RowDesc_, _
                        UserID, _
                        strFarsiDate, _
                        strTimeFormat, _
                        UniqueIdentifierValue_ _
                        } _
                    )
                SP.Connection = Connection_
                SP.Transaction = Transaction_
                ' Allows up to 300 seconds before timing out. The update methods keep the
                ' command's default timeout.
                SP.CommandTimeout = 300
                SP.ExecuteNonQuery()
                Insert_ = True
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					' For SQL errors the number combines the VB Err.Number and the SqlException
					' ErrorCode, separated by "/". The general catch below stores Err.Number
					' alone, with Err.Description as the text.
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
					.ErrRutine = ClassFullName_ & "Insert_"
				End With
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Insert_"
				End With
			Finally
				SP.Dispose()
			End Try
		End Function

		''' <summary>
		''' Changes the status and description of the row with RowID_ and stamps the updating user,
		''' date and time. It returns True even when no row has that RowID, because the affected
		''' count is not checked.
		''' </summary>
		Public Function Update_(ByVal RowID_ As Int64, ByVal BN_Fix_LoanAcceptStatus_ID_ As Int32, ByVal RowDesc_ As String) As Boolean
			Update_ = False
			Dim SP As New System.Data.SqlClient.SqlCommand

			Try
                Dim UserID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
                Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim strTimeFormat As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Both values are SQL text behind a marker prefix rather than values computed
                ' here. The version text (RowUpdateVersion + 1) takes a row at version 3 to
                ' version 4.
                Dim UpdateServerDateTime_Value As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_Value As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' The third argument is the WHERE text. It holds only the placeholder, and the
                ' value is bound on the command afterwards, so the name "@RowID" must match in
                ' both places.
                SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command( _
                    TableName_, _
                    New Object() _
                        { _
                        BN_Fix_LoanAcceptStatus_ID, _
                        RowDesc, _
                        UpdatedBy, _
                        FDateUpdate, _
                        FTimeUpdate, _
                        UpdateServerDateTime, _
                        RowUpdateVersion _
                        }, _
                    New Object() _
                        { _
                        BN_Fix_LoanAcceptStatus_ID_, _
                        RowDesc_, _
                        UserID, _
                        strFarsiDate, _
                        strTimeFormat, _
                        UpdateServerDateTime_Value, _
                        RowUpdateVersion_Value _
                        }, _
                    "(" & RowID & " = @" & RowID & ")" _
                )

                SP.Connection = Connection_
                SP.Transaction = Transaction_
                ' Binds the placeholder from the WHERE text above. Without it execution fails on
                ' the missing parameter and the method returns False.
                SP.Parameters.AddWithValue("@" & RowID, RowID_)
                SP.ExecuteNonQuery()
                Update_ = True
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Finally
				SP.Dispose()
			End Try
		End Function

		''' <summary>
		''' Works like Update_ but leaves RowDesc untouched. It still stamps user, date, time,
		''' server time and version, so a status change alone is recorded as an edit.
		''' </summary>
		Public Function Update_BN_Fix_LoanAcceptStatus_ID(ByVal RowID_ As Int64, ByVal BN_Fix_LoanAcceptStatus_ID_ As Int32) As Boolean
			Update_BN_Fix_LoanAcceptStatus_ID = False

			Dim SP As New System.Data.SqlClient.SqlCommand
			Try
				Dim UserID As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
				Dim strFarsiDate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
				Dim strTimeFormat As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                Dim UpdateServerDateTime_Value As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_Value As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

				SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
				 New Object() {BN_Fix_LoanAcceptStatus_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
				 New Object() {BN_Fix_LoanAcceptStatus_ID_, UserID, strFarsiDate, strTimeFormat, UpdateServerDateTime_Value, RowUpdateVersion_Value}, _
				"(" & RowID & " = @" & RowID & ")")

				SP.Connection = Connection_
				SP.Transaction = Transaction_
				SP.Parameters.AddWithValue("@" & RowID, RowID_)
				SP.ExecuteNonQuery()
				Update_BN_Fix_LoanAcceptStatus_ID = True
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
					.ErrRutine = ClassFullName_ & "Update_BN_Fix_LoanAcceptStatus_ID"
				End With
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Update_BN_Fix_LoanAcceptStatus_ID"
				End With
			Finally
				SP.Dispose()
			End Try
		End Function

        ''' <summary>
        ''' Sets only the IsTransfered flag. UpdatedBy, the update dates and RowUpdateVersion stay
        ''' as they were, so this change leaves no edit trace in those columns.
        ''' </summary>
        Public Function Update_IsTransfered(ByVal RowID_ As Int64, ByVal IsTransfered_ As Boolean) As Boolean
            Update_IsTransfered = False

            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                 New Object() {IsTransfered}, _
                 New Object() {IsTransfered_}, _
                "(" & RowID & " = @" & RowID & ")")

                SP.Connection = Connection_
                SP.Transaction = Transaction_
                SP.Parameters.AddWithValue("@" & RowID, RowID_)
                ' Unlike the other writes, success needs at least one affected row. A RowID_ that
                ' matches nothing returns False while Err_ is left as it was, so Err_ cannot
                ' explain that case.
                If SP.ExecuteNonQuery() > 0 Then
                    Update_IsTransfered = True
                End If
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_IsTransfered"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_IsTransfered"
                End With
            Finally
                SP.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Stores the transfer user name on one row, also without audit stamps. True again requires
        ''' an affected row.
        ''' </summary>
        Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
            Update_Transfer_UserName = False

            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, _
                 New Object() {Transfer_UserName}, _
                 New Object() {Transfer_UserName_}, _
                "(" & RowID & " = @" & RowID & ")")

                SP.Connection = Connection_
                SP.Transaction = Transaction_
                SP.Parameters.AddWithValue("@" & RowID, RowID_)
                If SP.ExecuteNonQuery() > 0 Then
                    Update_Transfer_UserName = True
                End If
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_Transfer_UserName"
                End With
            Finally
                SP.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes by RowID through the builder's column and value arrays, so no parameter is added
        ''' here. It returns True even when no row matched.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
			Delete_ = False
			Dim SP As New System.Data.SqlClient.SqlCommand

			Try
				SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
				 New Object() {RowID}, _
				 New Object() {RowID_})

				SP.Connection = Connection_
				SP.Transaction = Transaction_
				SP.CommandTimeout = 300
				SP.ExecuteNonQuery()
				Delete_ = True
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
					.ErrRutine = ClassFullName_ & "Delete_"
				End With
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Delete_"
				End With
			Finally
				SP.Dispose()
			End Try
		End Function

        ''' <summary>
        ''' Removes every sponsor row of the given loan in one statement inside the caller's
        ''' transaction. It returns True whether zero or many rows were deleted.
        ''' </summary>
        Public Function Delete_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Boolean
			Delete_By_BN_Loan_ID = False
			Dim SP As New System.Data.SqlClient.SqlCommand

			Try
				SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, _
				 New Object() {BN_Loan_ID}, _
                 New Object() {BN_Loan_ID_})

				SP.Connection = Connection_
				SP.Transaction = Transaction_
				SP.CommandTimeout = 300
				SP.ExecuteNonQuery()
                Delete_By_BN_Loan_ID = True
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
				End With
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_By_BN_Loan_ID"
				End With
			Finally
				SP.Dispose()
			End Try
		End Function

		''' <summary>
		''' Reads one row by RowID on a new connection built from the shared connection string.
		''' Because it runs outside Transaction_, it reads under that connection's default isolation
		''' rather than through the caller's transaction.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Int64) As System.Data.DataTable
			Dim Ds_ As New DataSet
			Dim Da_ As New System.Data.SqlClient.SqlDataAdapter
			Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim SP As New System.Data.SqlClient.SqlCommand

			Try
				Cn.Open()
				Dim Where_ As String = RowID & " = @" & RowID

				SP = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
				SP.Connection = Cn
				SP.CommandTimeout = 2000
				SP.Parameters.AddWithValue("@" & RowID, RowID_)
				Da_.SelectCommand = SP
				' Fill still adds a table when no row matches, so an unknown RowID gives an empty
				' table rather than an error at Tables(0).
				Da_.Fill(Ds_)
			Catch ex As System.Data.SqlClient.SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = ex.Message
					.ErrNumber = Err.Number & "/" & ex.ErrorCode
					.ErrRutine = ClassFullName_ & "Select_By_RowID"
				End With
				' Rethrows after logging, so unlike the write methods the caller sees the
				' exception and the Return below is not reached.
				Throw
			Catch ex As System.Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = ClassFullName_ & "Select_By_RowID"
				End With
				Throw
			Finally
				SP.Dispose()
				Da_.Dispose()
				' Closes the private connection whether the query succeeded or not, so no
				' connection is left open by this method.
				If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
			End Try

			Return Ds_.Tables(0)
		End Function

        ''' <summary>
        ''' Lists the sponsors of one loan in the current company. Each row carries the person's
        ''' code, name and contact fields, the status caption, the default account number with the
        ''' balance from its last transaction, and the names of the inserting and updating users.
        ''' IsActive_ filters on A.IsActive and Where_ adds further conditions.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal BN_Loan_ID_ As Int64, ByVal Where_ As String) As System.Data.DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New System.Data.SqlClient.SqlDataAdapter
            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand

            Try
                Dim sqlIsActiveString As String = ""
                ' An IsActive_ value outside the three cases leaves the string empty, which
                ' behaves like All. Each non-empty string begins with "and" because it follows the
                ' company and loan conditions.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        sqlIsActiveString = ""
                    Case ERP_Common.Enums.IsActive.OnlyActives
                        sqlIsActiveString = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.OnlyInActives
                        sqlIsActiveString = "and (A.IsActive=0)"
                End Select

                Dim StrSql As String = ""
                StrSql &= "SELECT A.*" & vbCrLf
                StrSql &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                StrSql &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                '//---------- MobileForSMS
                StrSql &= ",P.MobileForSMS" & vbCrLf ' ----> تلفن همراه
                StrSql &= ",P.HomeAddress" & vbCrLf ' ----> آدرس منزل
                StrSql &= ",P.WorkAddress" & vbCrLf ' ----> آدرس محل کار
                StrSql &= ",P.HomePhoneNumber" & vbCrLf ' ----> تلفن منزل
                StrSql &= ",P.WorkPhoneNumber" & vbCrLf ' ----> تلفن محل کار
                StrSql &= ",P.HomeMobileNumber " & vbCrLf ' ----> تلفن همراه منزل
                StrSql &= ",P.WorkMobileNumber " & vbCrLf ' ----> تلفن همراه محل کار
                '//----------
                StrSql &= ",FLAS.Caption AS BN_Fix_LoanAcceptStatus_ID_N" & vbCrLf

                StrSql &= ",BA.AccountNo" & vbCrLf
                StrSql &= ",AT.RemainedPrice" & vbCrLf

                StrSql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                StrSql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                ' Every join is LEFT, so a sponsor row still appears with nulls when its customer,
                ' person, status, account or user rows are missing.
                StrSql &= "FROM BN_LoanSponsor A " & vbCrLf
                StrSql &= "LEFT JOIN BN_Customer C ON A.BN_Customer_ID = C.RowID" & vbCrLf
                StrSql &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                StrSql &= "LEFT JOIN BN_Fix_LoanAcceptStatus FLAS ON A.BN_Fix_LoanAcceptStatus_ID = FLAS.RowID" & vbCrLf

                ' Only account-owner rows marked as default are joined. A customer with no default
                ' owner gives null AccountNo and RemainedPrice, and each extra default-owner row
                ' gives an extra result row for the same sponsor.
                StrSql &= "LEFT JOIN BN_AccountOwner BAO ON BAO.BN_Customer_ID = A.BN_Customer_ID AND BAO.IsDefaultOwner = 'True'" & vbCrLf
                StrSql &= "LEFT JOIN BN_Account BA ON BAO.BN_Account_ID = BA.RowID" & vbCrLf
                ' RemainedPrice is read from the single transaction the account marks as its last,
                ' not summed over its history.
                StrSql &= "LEFT JOIN BN_AccountTransaction AT ON BA.BN_AccountTransaction_ID_Last = AT.RowID" & vbCrLf

                StrSql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                StrSql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                StrSql &= "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf

                StrSql &= sqlIsActiveString & vbCrLf

                Dim StrSql_Where As String = ""
                ' READ UNCOMMITTED lets the list include rows other transactions have not yet
                ' committed, and the query does not wait on their locks.
                StrSql_Where &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                ' The whole query is wrapped as derived table Q so Where_ can filter on computed
                ' aliases such as GN_Person_ID_N or AccountNo, which the inner WHERE cannot
                ' reference.
                StrSql_Where &= "SELECT * FROM " & vbCrLf
                StrSql_Where &= "(" & StrSql & ")Q" & vbCrLf
                StrSql_Where &= "WHERE " & "(1=1) " & vbCrLf
                ' Where_ is appended verbatim after "(1=1)", not as a parameter. It must be empty
                ' or start with AND/OR, e.g. "AND BN_Customer_ID = 5".
                StrSql_Where &= Where_ & vbCrLf
                StrSql_Where &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql_Where
                With SP
                    ' The company comes from the session, so a loan ID from another company
                    ' returns no rows.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                End With
                Da_.SelectCommand = SP
                Da_.Fill(Ds_)
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                SP.Dispose()
                Da_.Dispose()
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company links the same customer to the
        ''' same loan. Suppose row 7 holds customer 5 on loan 10: calling with (5, 10, 7) counts 0
        ''' and returns True, while (5, 10, 0) counts row 7 and returns False. Any exception also
        ''' yields False.
        ''' </summary>
        Public Function IsUnique_BN_Customer_ID(ByVal BN_Customer_ID_ As Int64, ByVal BN_Loan_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
            IsUnique_BN_Customer_ID = False

            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                Dim StrSql As String = ""
                ' READ UNCOMMITTED makes the count include rows not yet committed by other
                ' transactions, including one still open on Connection_.
                StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql &= "SELECT COUNT(*) " & vbCrLf
                StrSql &= "FROM BN_LoanSponsor A" & vbCrLf
                StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                StrSql &= "AND (A.BN_Customer_ID = @BN_Customer_ID)" & vbCrLf
                StrSql &= "AND (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
                StrSql &= "AND (A.RowID <> @RowID)" & vbCrLf
                StrSql &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandTimeout = 2000
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql
                With SP
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Customer_ID", BN_Customer_ID_)
                    .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' The scalar goes through GetNumericValue with 0 as its second argument before the
                ' comparison. Only a count of exactly 0 means unique.
                If CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SP.ExecuteScalar(), 0), Int64) = 0 Then IsUnique_BN_Customer_ID = True Else IsUnique_BN_Customer_ID = False
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "IsUnique_BN_Customer_ID"
                End With
            Finally
                SP = Nothing
                ' SP is released only by dropping the reference. The connection is closed here
                ' whether the count succeeded or not.
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Counts every sponsor row of a loan with no company filter. A result of -1 signals an
        ''' error recorded in Err_, so callers must test for it before using the value as a count.
        ''' </summary>
        Public Function Get_Count_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Int32
            Get_Count_By_BN_Loan_ID = -1
            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                Dim StrSql As String = ""
                StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql &= "SELECT COUNT(*) " & vbCrLf
                StrSql &= "FROM BN_LoanSponsor A" & vbCrLf
                StrSql &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
                StrSql &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandTimeout = 2000
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql
                SP.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                Get_Count_By_BN_Loan_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SP.ExecuteScalar(), -1), Int32)
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
                End With
            Finally
                SP = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
        End Function


        ''' <summary>
        ''' Counts sponsors across every loan whose BN_LoanRequestD_ID matches. The WHERE on L drops
        ''' rows whose loan is missing, so the LEFT JOIN acts as an inner join here.
        ''' </summary>
        Public Function Get_Count_By_BN_LoanRequestD_ID(ByVal BN_LoanRequestD_ID_ As Int64) As Int32
            Get_Count_By_BN_LoanRequestD_ID = -1
            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                Dim StrSql As String = ""
                StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql &= "SELECT COUNT(*) " & vbCrLf
                StrSql &= "FROM BN_LoanSponsor A" & vbCrLf
                StrSql &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                StrSql &= "WHERE (L.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
                StrSql &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandTimeout = 2000
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql
                SP.Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                Get_Count_By_BN_LoanRequestD_ID = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SP.ExecuteScalar(), -1), Int32)
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID"
                End With
            Finally
                SP = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
        End Function


        ''' <summary>
        ''' Counts a loan's sponsors whose status ID is 1 or 4. It returns -1 on error.
        ''' </summary>
        Public Function Get_Count_By_BN_Loan_ID_NotAccepted(ByVal BN_Loan_ID_ As Int64) As Int32
            Get_Count_By_BN_Loan_ID_NotAccepted = -1
            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                Dim StrSql As String = ""
                StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql &= "SELECT COUNT(*) " & vbCrLf
                StrSql &= "FROM BN_LoanSponsor A" & vbCrLf
                StrSql &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
                ' These status IDs are literals that must match rows in BN_Fix_LoanAcceptStatus.
                ' The same list appears in Get_Count_By_BN_LoanRequestD_ID_NotAccepted, so the two
                ' must change together.
                StrSql &= "AND (A.BN_Fix_LoanAcceptStatus_ID IN(1,4) )" & vbCrLf
                StrSql &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandTimeout = 2000
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql
                SP.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                Get_Count_By_BN_Loan_ID_NotAccepted = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SP.ExecuteScalar(), -1), Int32)
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_Loan_ID"
                End With
            Finally
                SP = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Applies the same status filter across all loans of one loan request detail through the
        ''' BN_Loan join. It returns -1 on error.
        ''' </summary>
        Public Function Get_Count_By_BN_LoanRequestD_ID_NotAccepted(ByVal BN_LoanRequestD_ID_ As Int64) As Int32
            Get_Count_By_BN_LoanRequestD_ID_NotAccepted = -1
            Dim Cn As New System.Data.SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SP As New System.Data.SqlClient.SqlCommand
            Try
                Dim StrSql As String = ""
                StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql &= "SELECT COUNT(*) " & vbCrLf
                StrSql &= "FROM BN_LoanSponsor A" & vbCrLf
                StrSql &= "LEFT JOIN BN_Loan L ON A.BN_Loan_ID = L.RowID" & vbCrLf
                StrSql &= "WHERE (L.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
                StrSql &= "AND (A.BN_Fix_LoanAcceptStatus_ID IN(1,4) )" & vbCrLf
                StrSql &= "" & vbCrLf
                Cn.Open()
                SP.Connection = Cn
                SP.CommandTimeout = 2000
                SP.CommandType = CommandType.Text
                SP.CommandText = StrSql
                SP.Parameters.AddWithValue("@BN_LoanRequestD_ID", BN_LoanRequestD_ID_)
                Get_Count_By_BN_LoanRequestD_ID_NotAccepted = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(SP.ExecuteScalar(), -1), Int32)
            Catch ex As System.Data.SqlClient.SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID_NotAccepted"
                End With
            Catch ex As System.Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_By_BN_LoanRequestD_ID_NotAccepted"
                End With
            Finally
                SP = Nothing
                If Cn.State = System.Data.ConnectionState.Open Then Cn.Close()
            End Try
        End Function

		''' <summary>
		''' Clears any earlier error from the shared Err_ and returns True for any RowID_, so no
		''' message is shown whatever IsShowErrMsg_ is.
		''' </summary>
		Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			CanEdit = False
			ERP_Common.PublicVariables.Err_.ClearErr()

			CanEdit = True

			If Not CanEdit And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
		End Function

		''' <summary>
		''' Works the same way for deletion: Err_ is cleared and the result is True, and MsgErr runs
		''' only when the result is False.
		''' </summary>
		Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			CanDelete = False
			ERP_Common.PublicVariables.Err_.ClearErr()

			CanDelete = True

			If Not CanDelete And IsShowErrMsg_ Then ERP_Common.PublicVariables.Err_.MsgErr()
		End Function
	End Class
#End Region
End Namespace
