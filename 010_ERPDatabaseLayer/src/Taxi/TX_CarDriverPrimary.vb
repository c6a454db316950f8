Option Strict On
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace Taxi
	''' <summary>
	''' Data access for rows of TX_CarDriverPrimary, each linking a car (TX_Car_ID) to a driver
	''' (TX_Driver_ID) with ownership dates, plate and a current flag. Insert_, the Update_ methods
	''' and Delete_ run on the shared Connection_ and Transaction_. The Select methods open their
	''' own connection from CnString. Failures are recorded in Err_. Write methods and
	''' Get_TX_Driver_ID report failure through their return value, while Select_By_RowID and
	''' Select_All rethrow.
	''' </summary>
	Public Class TX_CarDriverPrimary
		''' <summary>
		''' Prefix for Err_.ErrRutine; each method appends its own name, so a failure in Update_ is
		''' reported as "ERP_DatabaseLayer.Taxi.TX_CarDriverPrimary.Update_".
		''' </summary>
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Taxi.TX_CarDriverPrimary."
		
		Public Const TableName_ As String = "TX_CarDriverPrimary"
		
		''' <summary>
		''' Column-name constants passed to the SQL builders as column lists. Each must match a real
		''' column of TX_CarDriverPrimary, or the built command fails when executed.
		''' </summary>
		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const TX_Car_ID As String = "TX_Car_ID"
		Public Const TX_Driver_ID As String = "TX_Driver_ID"
		Public Const FDateStartOwnership As String = "FDateStartOwnership"
		Public Const FDateEndOwnership As String = "FDateEndOwnership"
		Public Const IsCurrent As String = "IsCurrent"
		Public Const LicensePlate As String = "LicensePlate"
		Public Const OwnershipType As String = "OwnershipType"
		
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
		
		'Sync
		Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
		
		''' <summary>
		''' Shared by Insert_, Update_, Update_IsCurrent, Update_IsCurrentToFalse and Delete_, which
		''' attach both to their commands. Both must be set before those calls, and committing or
		''' rolling back Transaction_ is left to the caller.
		''' </summary>
		Private Transaction_ As SqlTransaction
		Private Connection_ As SqlConnection
		Public Property Transaction() As SqlTransaction
			Get
				Return Transaction_
			End Get
			Set(ByVal Value As SqlTransaction)
				Transaction_ = Value
			End Set
		End Property

		Public Property Connection() As SqlConnection
			Get
				Return Connection_
			End Get
			Set(ByVal Value As SqlConnection)
				Connection_ = Value
			End Set
		End Property

		#Region "Constructor"
        ''' <summary>
        ''' Use this constructor when the writes must join an open transaction on an open
        ''' connection.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
		End Sub
		
		''' <summary>
		''' With this constructor, Connection and Transaction stay Nothing until assigned, so set
		''' them before any write; the Select methods do not need them.
		''' </summary>
		Sub New()
		End Sub
		
		#End Region
		
		#Region "Insert"
		''' <summary>
		''' Adds one row. Returns True only when ExecuteNonQuery completes without an exception. Any
		''' failure, including a conversion overflow before the command is built, is written to Err_
		''' and yields False; nothing is thrown.
		''' </summary>
		Public Function Insert_(ByVal TX_Car_ID_ As Int64 _
								, ByVal TX_Driver_ID_ As Int64 _
								, ByVal FDateStartOwnership_ As String _
								, ByVal FDateEndOwnership_ As String _
								, ByVal LicensePlate_ As String _
								, ByVal OwnershipType_ As String _
								, ByVal RowDesc_ As String _
								, ByVal UniqueIdentifierValue_ As String _
									) As Boolean
			
			Dim ExitValue As Boolean = False
			Dim Obj_Command As SqlCommand = Nothing
			
			Try
				#Region "Get Values And Validating"
				
				#End Region	
				
				' A new row is always inserted with IsCurrent = False; marking it current needs a
				' later Update_IsCurrent call. IsActive is not in the column list, so its value on
				' insert comes from the table itself.
				Dim tmpIsCurrent As Boolean = False

                ' CInt narrows the RowID values to Integer; a value outside Int32 range throws
                ' OverflowException, which the general Catch turns into a False result.
                Dim tmpGN_Company_ID As Integer = CInt(CurrentCompanyInfo_.RowID)

                Dim tmpInsertedBy As Integer = CInt(CurrentUserInfo_.RowID)
                ' Audit date and time strings are taken at call time from strFarsiDate and
                ' MyFormatTime; only the insert fields are filled, and the update fields stay
                ' untouched until an Update_ call.
                Dim tmpFDateInsert As String = strFarsiDate
                Dim tmpFTimeInsert As String = MyFormatTime()
				
				' Columns and values pair by position, so both arrays must keep the same order and
				' length. For example, index 6 pairs IsCurrent with tmpIsCurrent (False), and
				' index 8 pairs GN_Company_ID with tmpGN_Company_ID.
				Dim Sql_Insert_ObjColumns() As Object = { _
														 TX_Car_ID _
														, TX_Driver_ID _
														, FDateStartOwnership _
														, FDateEndOwnership _
														, LicensePlate _
														, OwnershipType _
														, IsCurrent _
														, RowDesc _
														, GN_Company_ID _
														, InsertedBy _
														, FDateInsert _
														, FTimeInsert _
														, UniqueIdentifierValue _
														}
				
				Dim Sql_Insert_ObjColumnsValues() As Object = { _
															 TX_Car_ID_ _
															, TX_Driver_ID_ _
															, FDateStartOwnership_ _
															, FDateEndOwnership_ _
															, LicensePlate_ _
															, OwnershipType_ _
															, tmpIsCurrent _
															, RowDesc_ _
															, tmpGN_Company_ID _
															, tmpInsertedBy _
															, tmpFDateInsert _
															, tmpFTimeInsert _
															, UniqueIdentifierValue_ _
															}
				
				' Connection and Transaction are assigned after the builder returns the command,
				' so the command runs inside the caller's transaction rather than on its own.
				Obj_Command = Build_Insert_Command(TableName_, Sql_Insert_ObjColumns, Sql_Insert_ObjColumnsValues)
				Obj_Command.Connection = Connection_
				Obj_Command.Transaction = Transaction_
				Obj_Command.ExecuteNonQuery()
				
				ExitValue = True
			Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    ' In a VB Catch block the Err object is filled from the exception, so
                    ' ErrNumber combines Err.Number with the SqlException HRESULT as "number /
                    ' code".
                    .ErrNumber = CStr(Err.Number) & " / " & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
			Finally
				' Obj_Command stays Nothing if Build_Insert_Command itself threw, hence the check
				' before Dispose.
				If Obj_Command IsNot Nothing Then Obj_Command.Dispose()
			End Try

			Return ExitValue
		End Function
		
		#End Region
		
		#Region "Update"
		''' <summary>
		''' Rewrites every editable column of one row chosen by RowID, along with the update audit
		''' fields. GN_Company_ID, InsertedBy and UniqueIdentifierValue keep their insert-time
		''' values. Returns True only if at least one row was changed.
		''' </summary>
		Public Function Update_(ByVal RowID_ As Int64 _
								, ByVal TX_Car_ID_ As Int64 _
								, ByVal TX_Driver_ID_ As Int64 _
								, ByVal FDateStartOwnership_ As String _
								, ByVal FDateEndOwnership_ As String _
								, ByVal LicensePlate_ As String _
								, ByVal OwnershipType_ As String _
								, ByVal IsCurrent_ As Boolean _
								, ByVal IsActive_ As Boolean _
								, ByVal RowDesc_ As String _
									) As Boolean

            Dim ExitValue As Boolean = False
            Dim Obj_Command As SqlCommand = Nothing

            Try
                Dim tmpUpdatedBy As Integer = CInt(CurrentUserInfo_.RowID)
                Dim tmpFDateUpdate As String = strFarsiDate
                Dim tmpFTimeUpdate As String = MyFormatTime()
                ' These two values are not plain data: each carries a marker prefix followed by
                ' SQL text (server GETDATE() and the old version plus one). Their handling is left
                ' to Build_Update_Command. RowUpdateVersion thus grows by one on every update, for
                ' example from 3 to 4.
                Dim tmpUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim tmpRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
				
				Dim Sql_Update_ObjColumns() As Object = { _
														TX_Car_ID _
														, TX_Driver_ID _
														, FDateStartOwnership _
														, FDateEndOwnership _
														, LicensePlate _
														, OwnershipType _
														, IsActive _
														, IsCurrent _
														, RowDesc _
														, UpdatedBy _
														, FDateUpdate _
														, FTimeUpdate _
														, UpdateServerDateTime _
														, RowUpdateVersion _
														}
				
                Dim Sql_Update_ObjColumnsValues() As Object = { _
														TX_Car_ID_ _
														, TX_Driver_ID_ _
														, FDateStartOwnership_ _
														, FDateEndOwnership_ _
														, LicensePlate_ _
														, OwnershipType_ _
														, IsActive_ _
														, IsCurrent_ _
														, RowDesc_ _
														, tmpUpdatedBy _
														, tmpFDateUpdate _
														, tmpFTimeUpdate _
														, tmpUpdateServerDateTime _
														, tmpRowUpdateVersion _
														}
				
				' The WHERE text names @RowID, which is not in the column arrays, so it is added
				' separately below; the parameter name must match this placeholder exactly.
				Obj_Command = Build_Update_Command(TableName_, Sql_Update_ObjColumns, Sql_Update_ObjColumnsValues, "(RowID = @RowID)")

                Obj_Command.Connection = Connection_
                Obj_Command.Transaction = Transaction_
                Obj_Command.Parameters.AddWithValue("@RowID", RowID_)

				' A RowID with no matching row gives 0 affected rows and a False result, with Err_
				' left unchanged.
				If Obj_Command.ExecuteNonQuery() > 0 Then
					ExitValue = True
				End If
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & " / " & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Ex.Message
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_ & "Update_"
				End With
			Finally
				If Obj_Command IsNot Nothing Then Obj_Command.Dispose()
			End Try

			Return ExitValue
		End Function
		
		''' <summary>
		''' Sets only IsCurrent and the update audit fields of one row. Unlike Update_, it returns
		''' True whenever ExecuteNonQuery completes without an exception, even if no row matched
		''' RowID_.
		''' </summary>
		Public Function Update_IsCurrent(ByVal RowID_ As Int64 _
										 , ByVal IsCurrent_ As Boolean _
											) As Boolean

            Dim ExitValue As Boolean = False
            Dim Obj_Command As SqlCommand = Nothing

            Try
                Dim tmpUpdatedBy As Integer = CInt(CurrentUserInfo_.RowID)
                Dim tmpFDateUpdate As String = strFarsiDate
                Dim tmpFTimeUpdate As String = MyFormatTime()
                Dim tmpUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim tmpRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
				
				Dim Sql_Update_ObjColumns() As Object = { _
														IsCurrent _
														, UpdatedBy _
														, FDateUpdate _
														, FTimeUpdate _
														, UpdateServerDateTime _
														, RowUpdateVersion _
														}
				
                Dim Sql_Update_ObjColumnsValues() As Object = { _
														IsCurrent_ _
														, tmpUpdatedBy _
														, tmpFDateUpdate _
														, tmpFTimeUpdate _
														, tmpUpdateServerDateTime _
														, tmpRowUpdateVersion _
														}
				
				Obj_Command = Build_Update_Command(TableName_, Sql_Update_ObjColumns, Sql_Update_ObjColumnsValues, "(RowID = @RowID)")

                Obj_Command.Connection = Connection_
                Obj_Command.Transaction = Transaction_
                Obj_Command.Parameters.AddWithValue("@RowID", RowID_)

                ' The affected-row count is ignored here, so success means only that the statement
                ' ran.
                Obj_Command.ExecuteNonQuery()
				
				ExitValue = True
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & " / " & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_IsCurrent"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Ex.Message
					.ErrNumber = CStr(Err.Number)
					.ErrRutine = ClassFullName_ & "Update_IsCurrent"
				End With
			Finally
				If Obj_Command IsNot Nothing Then Obj_Command.Dispose()
			End Try

			Return ExitValue
		End Function
		
		''' <summary>
		''' Clears IsCurrent on every row whose TX_Car_ID matches, each getting the same audit stamp
		''' and a version increment. Calling this first and then Update_IsCurrent(row, True) in the
		''' same transaction leaves exactly one current row for the car.
		''' </summary>
		Public Function Update_IsCurrentToFalse(ByVal TX_Car_ID_ As Int64 _
											  	 ) As Boolean

            Dim ExitValue As Boolean = False
            Dim Obj_Command As SqlCommand = Nothing
				
            Try
                Dim tmpIsCurrent As Boolean = False
                Dim tmpUpdatedBy As Integer = CInt(CurrentUserInfo_.RowID)
                Dim tmpFDateUpdate As String = strFarsiDate
                Dim tmpFTimeUpdate As String = MyFormatTime()
                Dim tmpUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim tmpRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim Sql_Update_ObjColumns() As Object = { _
														IsCurrent _
														, UpdatedBy _
														, FDateUpdate _
														, FTimeUpdate _
														, UpdateServerDateTime _
														, RowUpdateVersion _
														}

                Dim Sql_Update_ObjColumnsValues() As Object = { _
														tmpIsCurrent _
														, tmpUpdatedBy _
														, tmpFDateUpdate _
														, tmpFTimeUpdate _
														, tmpUpdateServerDateTime _
														, tmpRowUpdateVersion _
														}

                ' The filter is on TX_Car_ID rather than RowID, so the placeholder and the
                ' parameter added below are @TX_Car_ID.
                Obj_Command = Build_Update_Command(TableName_, Sql_Update_ObjColumns, Sql_Update_ObjColumnsValues, "(TX_Car_ID = @TX_Car_ID)")

                Obj_Command.Connection = Connection_
                Obj_Command.Transaction = Transaction_
                Obj_Command.Parameters.AddWithValue("@TX_Car_ID", TX_Car_ID_)

                Obj_Command.ExecuteNonQuery()

                ExitValue = True
            Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & " / " & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_IsCurrentToFalse"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_IsCurrentToFalse"
                End With
            Finally
                If Obj_Command IsNot Nothing Then Obj_Command.Dispose()
            End Try

            Return ExitValue
		End Function
			
		#End Region
		
		#Region "Delete"
		''' <summary>
		''' Removes the row whose RowID equals RowID_. Returns True only when at least one row was
		''' deleted. Errors are recorded in Err_ and give False.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Int64) As Boolean
			Dim ExitValue As Boolean = False
			Dim Obj_Command As New SqlCommand
			Try
				Dim Sql_Delete_ObjColumns() As Object = {RowID}
				Dim Sql_Delete_ObjColumnsValues() As Object = {RowID_}
				
				' The single column/value pair {RowID, RowID_} is the delete's match condition.
				Obj_Command = Build_Delete_Command(TableName_, Sql_Delete_ObjColumns, Sql_Delete_ObjColumnsValues)
				Obj_Command.Connection = Connection_
				Obj_Command.Transaction = Transaction_
				
				If Obj_Command.ExecuteNonQuery > 0 Then
					ExitValue = True
				End If
			Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                ' Obj_Command is always non-null at this point, since it starts as a new
                ' SqlCommand and is only replaced by the builder's result.
                Obj_Command.Dispose()
            End Try

			Return ExitValue
		End Function
		
		#End Region
		
		#Region "Select"
				
		''' <summary>
		''' Reads one row by RowID on a private connection opened from CnString, outside the shared
		''' transaction. Returns a table with zero rows when nothing matches. Errors are logged to
		''' Err_ and rethrown, so the Return is reached only after a successful Fill.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
			Dim Obj_DataSet As New DataSet
			Dim Obj_DataAdapter As New SqlDataAdapter
			Dim Obj_Connection As New SqlConnection(CnString)
			Dim Obj_Command As New SqlCommand
			Try
				Obj_Connection.Open()
				
				' Leading space keeps the condition separated from whatever text
				' Build_SelectAll_Command places before it.
				Obj_Command = Build_SelectAll_Command(TableName_, " RowID = @RowID")
				Obj_Command.Connection = Obj_Connection
				Obj_Command.Parameters.AddWithValue("@RowID", RowID_)
				
				Obj_DataAdapter.SelectCommand = Obj_Command
				
				Obj_DataAdapter.Fill(Obj_DataSet)
			Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
			Finally
				Obj_Command.Dispose()
				Obj_DataAdapter.Dispose()
				' The connection is closed only if Open succeeded, so a failed Open does not cause
				' a second exception here.
				If Obj_Connection.State = ConnectionState.Open Then
					Obj_Connection.Close()
				End If
			End Try
			
			Return Obj_DataSet.Tables(0)
		End Function

		''' <summary>
		''' Lists one car's rows for the current company, joined with driver, person, education, sex
		''' and user names. Filtering happens in two stages: the inner query applies company, car
		''' and IsActive, and Where_ is then applied to the wrapped result Q.
		''' </summary>
		Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
								   , ByVal TX_Car_ID_ As Int64 _
								   , ByVal Where_ As String _
										) As DataTable
			Dim Obj_DataSet As New DataSet
			Dim Obj_DataAdapter As New SqlDataAdapter
			Dim Obj_Connection As New SqlConnection(CnString)
			Dim Obj_Command As New SqlCommand
			Try
				
				
				Dim tmpWhere_IsActive As String = ""
				' IsActive_ chooses an extra AND clause. For example, TrueValue appends "and
				' (A.IsActive=1)" after the car filter, while All adds nothing. Any other value
				' also leaves the clause empty.
				Select Case IsActive_
					Case Enums.IsActive.All
						tmpWhere_IsActive = ""
					Case Enums.IsActive.TrueValue
						tmpWhere_IsActive = "and (A.IsActive=1)"
					Case Enums.IsActive.FalseValue
						tmpWhere_IsActive = "and (A.IsActive=0)"
				End Select
				
				Dim tmpSql_Select_Columns As String = ""
				tmpSql_Select_Columns &= "SELECT A.*" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",D.DrivingLicenseType" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",D.DrivingLicenseValidFDate" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",D.DrivingLicenseNo" & ControlChars.CrLf
				
				tmpSql_Select_Columns &= ",P.RowCode" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.RowName" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.FatherName" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.DateOfBirth" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.PlaceOfBirth" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.IdNumber" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.NationalNumber" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",P.WorkMobileNumber" & ControlChars.CrLf
				' E, FS, U1 and U2 each have a RowName, and P.RowName is already selected. These
				' aliases keep every output column name unique, which SQL Server requires of the
				' derived table Q.
				tmpSql_Select_Columns &= ",E.RowName AS GN_Education_ID_N" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",FS.RowName AS GN_Fix_Sex_ID_N" & ControlChars.CrLf
				
				tmpSql_Select_Columns &= ",U1.RowName AS InsertedBy_N" & ControlChars.CrLf
				tmpSql_Select_Columns &= ",U2.RowName AS UpdatedBy_N" & ControlChars.CrLf
				
				Dim tmpSql_FromAndJoin As String = ""
				' LEFT JOINs keep a car-driver row even when its driver, person or user record is
				' missing; the joined columns are then NULL.
				tmpSql_FromAndJoin &= "FROM TX_CarDriverPrimary A " & ControlChars.CrLf
				tmpSql_FromAndJoin &= "LEFT JOIN TX_Driver D ON A.TX_Driver_ID = D.RowID" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "LEFT JOIN GN_Person P ON D.GN_Person_ID = P.RowID" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "LEFT JOIN GN_Education E ON P.GN_Education_ID = E.RowID" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "LEFT JOIN GN_Fix_Sex FS ON P.GN_Fix_Sex_ID = FS.RowID" & ControlChars.CrLf
				
				tmpSql_FromAndJoin &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.CrLf
				
				
				' WHERE (1=1) lets every following condition, including the optional IsActive
				' clause, start with AND.
				tmpSql_FromAndJoin &= "WHERE (1=1)" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "AND (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
				tmpSql_FromAndJoin &= "AND (A.TX_Car_ID = @TX_Car_ID)" & ControlChars.CrLf
				tmpSql_FromAndJoin &= tmpWhere_IsActive & ControlChars.CrLf
				
				Dim Sql_SelectAll As String = ""
				' READ UNCOMMITTED lets this read see rows that other transactions have written
				' but not yet committed, and avoids waiting on their locks.
				Sql_SelectAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
				Sql_SelectAll &= "SELECT * FROM " & ControlChars.CrLf
				' Wrapping the inner query as Q lets Where_ filter on output names such as
				' GN_Education_ID_N or InsertedBy_N instead of table-qualified columns.
				Sql_SelectAll &= "(" & tmpSql_Select_Columns & tmpSql_FromAndJoin & ")Q" & ControlChars.CrLf
				Sql_SelectAll &= "WHERE (1=1) " & ControlChars.CrLf
				' Where_ is appended as raw SQL after "WHERE (1=1)", so it must be empty or start
				' with AND, as in "AND (IsCurrent = 1)".
				Sql_SelectAll &= Where_ & ControlChars.CrLf
				Sql_SelectAll &= ControlChars.CrLf
				
				Obj_Connection.Open()
				
				Obj_Command.Connection = Obj_Connection
				Obj_Command.CommandType = CommandType.Text
				Obj_Command.CommandText = Sql_SelectAll
				
				With Obj_Command
					' Both placeholders in the inner query are bound here; the company always
					' comes from CurrentCompanyInfo_, not from the caller.
					.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@TX_Car_ID", TX_Car_ID_)
				End With
				
				Obj_DataAdapter.SelectCommand = Obj_Command
				
				Obj_DataAdapter.Fill(Obj_DataSet)
			Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
			Finally
				Obj_Command.Dispose()
				Obj_DataAdapter.Dispose()
				If Obj_Connection.State = ConnectionState.Open Then
					Obj_Connection.Close()
				End If
			End Try
			
			Return Obj_DataSet.Tables(0)
		End Function

		''' <summary>
		''' Returns the TX_Driver_ID stored on one row, or -1. The result is -1 when the query fails
		''' (the error goes to Err_ and is not thrown), and -1D is also the fallback passed with the
		''' scalar result.
		''' </summary>
		Public Function Get_TX_Driver_ID(ByVal RowID_ As Int64) As Int64
			Dim ExitValue As Int64 = -1
			Dim Obj_Connection As New SqlConnection(CnString)
			Dim Obj_Command As New SqlCommand
			Try

				Dim Sql_SelectAll As String = ""
				Sql_SelectAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
				Sql_SelectAll &= "SELECT A.TX_Driver_ID" & ControlChars.CrLf
				Sql_SelectAll &= "FROM TX_CarDriverPrimary A" & ControlChars.CrLf
				Sql_SelectAll &= "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
				Sql_SelectAll &= ControlChars.CrLf
				
				Obj_Connection.Open()

				Obj_Command.Connection = Obj_Connection
				' CommandTimeout is in seconds, so this allows up to 2000 seconds instead of the
				' default 30.
				Obj_Command.CommandTimeout = 2000
				Obj_Command.CommandType = CommandType.Text
				Obj_Command.CommandText = Sql_SelectAll

				With Obj_Command
					.Parameters.AddWithValue("@RowID", RowID_)
				End With

				' ExecuteScalar yields Nothing when no row matches RowID_; that result and the -1D
				' fallback go through GetNumericValue before conversion to Int64.
				ExitValue = Convert.ToInt64(GetNumericValue(Obj_Command.ExecuteScalar, -1D))

			Catch Ex As SqlException
                With Err_
                    .ErrDesc = Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_TX_Driver_ID"
                End With
            Catch Ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_TX_Driver_ID"
                End With
			Finally
				Obj_Command = Nothing
				If Obj_Connection.State = ConnectionState.Open Then
					Obj_Connection.Close()
				End If
			End Try

			Return ExitValue
		End Function

		#End Region
		
		#Region "CanEdit, CanDelete, ..."
		''' <summary>
		''' Passes only if a row with RowID_ still exists. Err_ is cleared first so that a stale
		''' message from an earlier call is not shown. Exceptions from Select_By_RowID are not
		''' caught here and reach the caller.
		''' </summary>
		Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim ExitValue As Boolean = False
			
			Err_.ClearErr()
			
			Dim Obj_DataTable As DataTable = Select_By_RowID(RowID_)
			If Obj_DataTable.Rows.Count = 0 Then
				Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
			Else
				ExitValue = True
			End If
			
			' The message box appears only when the check failed and the caller asked for it; with
			' IsShowErrMsg_ False the text stays in Err_.ErrDesc for the caller.
			If (Not ExitValue) And IsShowErrMsg_ Then Err_.MsgErr()
			
			Return ExitValue
		End Function
		
		''' <summary>
		''' Performs the same existence check as CanEdit with its own message; no other rule is
		''' checked before a delete.
		''' </summary>
		Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean
			Dim ExitValue As Boolean = False
			
			Err_.ClearErr()
			
			Dim Obj_DataTable As DataTable = Select_By_RowID(RowID_)
			If Obj_DataTable.Rows.Count = 0 Then
				Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
			Else
				ExitValue = True
			End If
			
			If (Not ExitValue) And IsShowErrMsg_ Then Err_.MsgErr()
			
			Return ExitValue
		End Function
		
		#End Region		
		
	End Class
End Namespace
