Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Namespace CommodityManagement
	''' <summary>
	''' Data access for CM_GoodComponents rows, each linking a parent good to a component good with
	''' a measure unit and quantity. Insert_, Update_ and Delete_ run on the Connection and
	''' Transaction held by the instance. The Select and check methods each open their own
	''' connection from ERP_Common.PublicVariables.CnString. Every method records failures in the
	''' shared ERP_Common.PublicVariables.Err_ object.
	''' </summary>
	Public Class CM_GoodComponents
#Region "Class Base Variables Declaration"
		Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents."
		''' <summary>
		''' These constants are the table's column names; the write methods put them into field
		''' arrays for SQL_Builder.
		''' </summary>
		Public Const TableName_ As String = "CM_GoodComponents"
		Public Const RowID As String = "RowID"
		Public Const GN_Company_ID As String = "GN_Company_ID"
		Public Const CM_Good_ID As String = "CM_Good_ID"
		Public Const CM_Good_ID_Component As String = "CM_Good_ID_Component"
		Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
		Public Const ComponentQuantity As String = "ComponentQuantity"
		Public Const RowDesc As String = "RowDesc"
		Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

		''' <summary>
		''' The write methods enlist in this transaction and run on this connection. They never open
		''' or close it, so the caller must keep it open and commit or roll back.
		''' </summary>
		Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
			Me.Transaction = _Transaction
			Me.Connection = _Connection
		End Sub

		''' <summary>
		''' Leaves Transaction and Connection as Nothing; set both before calling Insert_, Update_
		''' or Delete_.
		''' </summary>
		Public Sub New()

		End Sub

#Region "Class Property Declaration"
		Private Transaction_ As SqlTransaction
		Public Property Transaction() As System.Data.SqlClient.SqlTransaction
			Get
				Return Transaction_
			End Get
			Set(ByVal Value As System.Data.SqlClient.SqlTransaction)
				Transaction_ = Value
			End Set
		End Property

		Private Connection_ As SqlConnection
		Public Property Connection() As System.Data.SqlClient.SqlConnection
			Get
				Return Connection_
			End Get
			Set(ByVal Value As System.Data.SqlClient.SqlConnection)
				Connection_ = Value
			End Set
		End Property
#End Region

#Region "Class Method Declaration"
		''' <summary>
		''' Returns True once the INSERT executes without an exception. Any exception is caught and
		''' returns False, with the details in Err_.
		''' </summary>
		Public Function Insert_(ByVal CM_Good_ID_ As Long _
		, ByVal CM_Good_ID_Component_ As Long _
		, ByVal CM_MeasureUnit_ID_ As Long _
		, ByVal ComponentQuantity_ As Decimal _
		, ByVal RowDesc_ As String _
		, ByVal UniqueIdentifierValue_ As String) As Boolean

			Dim Proc_Succeed_ As Boolean = False
			Dim Insert_Command_ As New SqlCommand
			Try
				'GN_Company_ID
				Dim CompanyID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
				' FieldsArray_ and ValuesArray_ are paired by position, so adding or reordering a
				' column must change both arrays identically.
				Dim FieldsArray_() As Object = {GN_Company_ID, CM_Good_ID, CM_Good_ID_Component, CM_MeasureUnit_ID, ComponentQuantity, RowDesc, UniqueIdentifierValue}
				Dim ValuesArray_() As Object = {CompanyID_, CM_Good_ID_, CM_Good_ID_Component_, CM_MeasureUnit_ID_, ComponentQuantity_, RowDesc_, UniqueIdentifierValue_}

				' The builder returns a new command that replaces the one created at declaration.
				' That earlier instance only exists so Finally has something to dispose if the
				' builder throws.
				Insert_Command_ = SQL_Builder.Build_Insert_Command(TableName_, FieldsArray_, ValuesArray_)
				Insert_Command_.Connection = Me.Connection_
				Insert_Command_.Transaction = Me.Transaction_
				' 300 seconds for writes, against 2000 for most reads below.
				Insert_Command_.CommandTimeout = 300
				Insert_Command_.ExecuteNonQuery()
				' Set only after ExecuteNonQuery returns; the affected-row count is not checked.
				Proc_Succeed_ = True
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					' Combines the VB Err.Number with the SqlException ErrorCode, separated by
					' "/", into one text value.
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Insert_"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Insert_"
				End With
			Finally
				Insert_Command_.Dispose()
			End Try

			Return Proc_Succeed_

		End Function

		''' <summary>
		''' Only the unit, quantity and description can change; company, parent good and component
		''' stay as inserted.
		''' </summary>
		Public Function Update_(ByVal RowID_ As Long, ByVal CM_MeasureUnit_ID_ As Long _
		, ByVal ComponentQuantity_ As Decimal _
		, ByVal RowDesc_ As String) As Boolean

			Dim Proc_Succeed_ As Boolean = False
			Dim Update_Command_ As New SqlCommand
			Try
				Dim FieldsArray_() As Object = {CM_MeasureUnit_ID, ComponentQuantity, RowDesc}
				Dim ValuesArray_() As Object = {CM_MeasureUnit_ID_, ComponentQuantity_, RowDesc_}

				' The WHERE text refers to @RowID, which is only supplied at the AddWithValue
				' below, so that parameter must be added before execution.
				Update_Command_ = SQL_Builder.Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(RowID = @RowID)")
				Update_Command_.Connection = Me.Connection_
				Update_Command_.Transaction = Me.Transaction_
				Update_Command_.CommandTimeout = 300
				Update_Command_.Parameters.AddWithValue("@RowID", RowID_)
				' An id that matches no row still executes cleanly, so the method returns True.
				Update_Command_.ExecuteNonQuery()
				Proc_Succeed_ = True
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Update_"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Update_"
				End With
			Finally
				Update_Command_.Dispose()
			End Try

			Return Proc_Succeed_

		End Function

		''' <summary>
		''' Deletes by RowID alone on the instance's connection and transaction. It returns True
		''' whenever the command runs, whether or not a row was removed.
		''' </summary>
		Public Function Delete_(ByVal RowID_ As Long) As Boolean

			Dim Proc_Succeed_ As Boolean = False
			Dim Delete_Command_ As New SqlCommand
			Try
				Dim FieldsArray_() As Object = {RowID}
				Dim ValuesArray_() As Object = {RowID_}
				' RowID is passed as the field/value pair that identifies the row to delete.
				Delete_Command_ = SQL_Builder.Build_Delete_Command(TableName_, FieldsArray_, ValuesArray_)
				Delete_Command_.Connection = Me.Connection_
				Delete_Command_.Transaction = Me.Transaction_
				Delete_Command_.CommandTimeout = 300
				Delete_Command_.ExecuteNonQuery()
				Proc_Succeed_ = True
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Delete_"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Delete_"
				End With
			Finally
				Delete_Command_.Dispose()
			End Try

			Return Proc_Succeed_

		End Function

		''' <summary>
		''' Reads on a fresh connection, not the instance's Connection or Transaction.
		''' </summary>
		Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

			Dim local_dataset As New DataSet
			Dim adapter_ As New SqlDataAdapter
			Dim Local_Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim select_command_ As New SqlCommand
			Try
				Local_Cn.Open()
				select_command_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
				select_command_.Connection = Local_Cn
				' 2000 seconds, matching the other reads in this class.
				select_command_.CommandTimeout = 2000
				select_command_.Parameters.AddWithValue("@RowID", RowID_)
				adapter_.SelectCommand = select_command_
				adapter_.Fill(local_dataset)
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Select_By_RowID"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Select_By_RowID"
				End With
			Finally
				select_command_.Dispose()
				adapter_.Dispose()
				' Closes only when Open succeeded, so a failed Open does not throw again from
				' Finally.
				If Local_Cn.State = ConnectionState.Open Then Local_Cn.Close()
			End Try
			' On any caught error the DataSet stays empty, so callers get an empty DataTable
			' instead of Nothing.
			If local_dataset.Tables.Count = 0 Then Return New DataTable
			Return local_dataset.Tables(0)

		End Function

		''' <summary>
		''' Lists the components of one parent good in the current company, adding display names for
		''' the component and the unit. Where_ can narrow the result further.
		''' </summary>
		Public Function Select_All(ByVal CM_Good_ID_ As Long, ByVal Where_ As String) As DataTable

			Dim local_dataset As New DataSet
			Dim adapter_ As New SqlDataAdapter
			Dim Local_Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim select_command_ As New SqlCommand
			Try
				Dim QueryStr_ As String = ""
				QueryStr_ = QueryStr_ & "SELECT A.*" & vbCrLf
				' LEFT JOINs keep rows whose component or unit id has no match; their _N name
				' columns come back NULL.
				QueryStr_ = QueryStr_ & ",G.RowName AS CM_Good_ID_Component_N" & vbCrLf
				QueryStr_ = QueryStr_ & ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
				QueryStr_ = QueryStr_ & "FROM CM_GoodComponents A " & vbCrLf
				QueryStr_ = QueryStr_ & "LEFT JOIN CM_Good G ON A.CM_Good_ID_Component = G.RowID" & vbCrLf
				QueryStr_ = QueryStr_ & "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
				QueryStr_ = QueryStr_ & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				QueryStr_ = QueryStr_ & "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
				QueryStr_ = QueryStr_ & "" & vbCrLf

				Dim Sql_ As String = ""
				' READ UNCOMMITTED lets this read see rows from other sessions' open transactions,
				' including the instance's own uncommitted writes.
				Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Sql_ = Sql_ & "SELECT * FROM " & vbCrLf
				' Wrapping the query as derived table Q lets Where_ filter on the computed
				' aliases, e.g. "AND CM_Good_ID_Component_N LIKE 'A%'".
				Sql_ = Sql_ & "(" & QueryStr_ & ")Q" & vbCrLf
				Sql_ = Sql_ & "WHERE (1=1) " & vbCrLf
				' Where_ is appended after "WHERE (1=1)", so it must begin with AND or be empty;
				' it is concatenated into the SQL text as-is.
				Sql_ = Sql_ & " " & Where_ & vbCrLf
				Sql_ = Sql_ & "" & vbCrLf

				Local_Cn.Open()
				select_command_.Connection = Local_Cn
				select_command_.CommandTimeout = 2000
				select_command_.CommandType = CommandType.Text
				select_command_.CommandText = Sql_
				With select_command_
					.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
				End With
				adapter_.SelectCommand = select_command_
				adapter_.Fill(local_dataset)
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Select_All"
				End With
				' Unlike the other methods, Select_All rethrows after recording the error, so
				' callers must handle the exception.
				Throw
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Select_All"
				End With
				Throw
			Finally
				select_command_.Dispose()
				adapter_.Dispose()
				If Local_Cn.State = ConnectionState.Open Then Local_Cn.Close()
			End Try
			' Reached only on success, when Fill has produced at least one table.
			Return local_dataset.Tables(0)

		End Function
		''' <summary>
		''' Returns True when no other row of this parent good in the current company already uses
		''' the component. Passing the edited row's RowID excludes it: editing row 7 (good 3,
		''' component 15) counts only other rows, so it gets 0 and True. For a new row, pass a RowID
		''' no row has.
		''' </summary>
		Public Function IsUnique_CM_Good_ID_Component(ByVal CM_Good_ID_Component_ As Long, ByVal CM_Good_ID_ As Long, ByVal RowID_ As Long) As Boolean
			Dim Proc_Succeed_ As Boolean = False

			Dim Local_Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim Select_Command_ As New SqlCommand
			Try
				Dim Sqlstr_ As String = ""
				Sqlstr_ = ""
				Sqlstr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Sqlstr_ &= "SELECT COUNT(*) " & vbCrLf
				Sqlstr_ &= "FROM CM_GoodComponents A" & vbCrLf
				Sqlstr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				Sqlstr_ &= "AND (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
				Sqlstr_ &= "AND (A.CM_Good_ID_Component = @CM_Good_ID_Component)" & vbCrLf
				' This exclusion is what lets an unchanged row pass its own uniqueness check on
				' update.
				Sqlstr_ &= "AND (A.RowID <> @RowID)" & vbCrLf
				Sqlstr_ &= "" & vbCrLf

				Local_Cn.Open()
				Select_Command_.Connection = Local_Cn
				Select_Command_.CommandTimeout = 2000
				Select_Command_.CommandType = CommandType.Text
				Select_Command_.CommandText = Sqlstr_
				With Select_Command_
					.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
					.Parameters.AddWithValue("@CM_Good_ID_Component", CM_Good_ID_Component_)
					.Parameters.AddWithValue("@RowID", RowID_)
				End With
				' ExecuteScalar's result goes through GetNumericValue with 0 as the fallback
				' argument; only a count of exactly 0 yields True.
				If CLng(Validating.GetNumericValue(Select_Command_.ExecuteScalar(), 0)) = 0 Then
					Proc_Succeed_ = True
				Else
					Proc_Succeed_ = False
				End If
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.IsUnique_CM_Good_ID_Component"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.IsUnique_CM_Good_ID_Component"
				End With
			Finally
				' The command is released by dropping the reference, not by calling Dispose.
				Select_Command_ = Nothing
				If Local_Cn.State = ConnectionState.Open Then Local_Cn.Close()
			End Try
			Return Proc_Succeed_

		End Function
		''' <summary>
		''' Counts component rows for a parent good. It returns 0 for a good with none and -1 when
		''' an error is caught.
		''' </summary>
		Public Function Get_Count_RowID(ByVal CM_Good_ID_ As Long) As Long
			Dim Count_ As Long = -1

			Dim Local_Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim Select_Command_ As New SqlCommand
			Try
				Dim Sqlstr_ As String = ""
				Sqlstr_ = ""
				Sqlstr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Sqlstr_ &= "SELECT COUNT(A.RowID) " & vbCrLf
				Sqlstr_ &= "FROM CM_GoodComponents A" & vbCrLf
				' Filters on CM_Good_ID only, with no company condition. CommandTimeout is left at
				' the SqlCommand default.
				Sqlstr_ &= "WHERE (A.CM_Good_ID = @CM_Good_ID)" & vbCrLf
				Sqlstr_ &= "" & vbCrLf

				Local_Cn.Open()
				Select_Command_.Connection = Local_Cn
				Select_Command_.CommandType = CommandType.Text
				Select_Command_.CommandText = Sqlstr_
				With Select_Command_
					.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
				End With
				' -1 is the fallback handed to GetNumericValue, matching the initial value of
				' Count_.
				Count_ = CLng(Validating.GetNumericValue(Select_Command_.ExecuteScalar(), -1))

			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Get_Count_RowID"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.Get_Count_RowID"
				End With
			Finally
				Select_Command_ = Nothing
				If Local_Cn.State = ConnectionState.Open Then Local_Cn.Close()
			End Try
			Return Count_

		End Function
		''' <summary>
		''' Returns True when any row in the current company, under any parent good, uses this good
		''' as a component.
		''' </summary>
		Public Function IsExist_CM_Good_ID_Component(ByVal CM_Good_ID_Component_ As Long) As Boolean
			Dim Proc_Succeed_ As Boolean = False

			Dim Local_Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
			Dim Select_Command_ As New SqlCommand
			Try
				Dim Sqlstr_ As String = ""
				Sqlstr_ = ""
				Sqlstr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
				Sqlstr_ &= "SELECT COUNT(*) " & vbCrLf
				Sqlstr_ &= "FROM CM_GoodComponents A" & vbCrLf
				Sqlstr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
				Sqlstr_ &= "AND (A.CM_Good_ID_Component = @CM_Good_ID_Component) " & vbCrLf
				Sqlstr_ &= "" & vbCrLf

				Local_Cn.Open()
				Select_Command_.Connection = Local_Cn
				Select_Command_.CommandTimeout = 2000
				Select_Command_.CommandType = CommandType.Text
				Select_Command_.CommandText = Sqlstr_
				With Select_Command_
					.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
					.Parameters.AddWithValue("@CM_Good_ID_Component", CM_Good_ID_Component_)
				End With
				' Any count above 0 means the good is in use; an error leaves the result False.
				If CLng(Validating.GetNumericValue(Select_Command_.ExecuteScalar(), 0)) > 0 Then
					Proc_Succeed_ = True
				Else
					Proc_Succeed_ = False
				End If
			Catch sqlex_ As SqlException
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = sqlex_.Message
					.ErrNumber = Err.Number & "/" & sqlex_.ErrorCode
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.IsExist_CM_Good_ID_Component"
				End With
			Catch ex_ As Exception
				With ERP_Common.PublicVariables.Err_
					.ErrDesc = Err.Description
					.ErrNumber = Err.Number
					.ErrRutine = "ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents.IsExist_CM_Good_ID_Component"
				End With
			Finally
				Select_Command_ = Nothing
				If Local_Cn.State = ConnectionState.Open Then Local_Cn.Close()
			End Try
			Return Proc_Succeed_

		End Function

#End Region

	End Class
End Namespace
