Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.CommodityManagement


Namespace Warehouse
Public Class WH_InputDocD
	''' <summary>
	''' Prefix written into Err_.ErrRutine together with the method name, so a recorded error names
	''' the routine that caught it.
	''' </summary>
	Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_InputDocD."
	''' <summary>
	''' Table name used by most statements here, including the self-join that counts component rows
	''' in the select queries.
	''' </summary>
	Public Const TableName_ As String = "WH_InputDocD"

	''' <summary>
	''' Column-name constants, used as column names in the generated SQL and, with an "@" prefix, as
	''' parameter names, so renaming one changes both.
	''' </summary>
	Public Const RowID As String = "RowID"
	Public Const GN_Company_ID As String = "GN_Company_ID"
	''' <summary>
	''' Header row this detail row belongs to; the warehouse whose stock is changed is looked up
	''' from that header.
	''' </summary>
	Public Const WH_InputDocH_ID As String = "WH_InputDocH_ID"
	''' <summary>
	''' Self-reference: NULL on a top-level row, and the parent row's RowID on a component row
	''' created by Insert_ or Update_ for a good of type 2.
	''' </summary>
	Public Const WH_InputDocD_ID As String = "WH_InputDocD_ID"
	Public Const CM_Good_ID As String = "CM_Good_ID"
	Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
	Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
	''' <summary>
	''' Main measure unit of the good; the *_Claculated columns hold quantity, unit price and total
	''' restated in this unit, and stock is moved by Quantity_Claculated.
	''' </summary>
	Public Const CM_MeasureUnit_ID_Main As String = "CM_MeasureUnit_ID_Main"
	Public Const Quantity As String = "Quantity"
	Public Const Quantity_Claculated As String = "Quantity_Claculated"
	Public Const UnitPrice As String = "UnitPrice"
	Public Const UnitPrice_Claculated As String = "UnitPrice_Claculated"
	Public Const TotalPrice As String = "TotalPrice"
	Public Const TotalPrice_Claculated As String = "TotalPrice_Claculated"
	Public Const AutoDocID As String = "AutoDocID"
	Public Const RowDesc As String = "RowDesc"
	''' <summary>
	''' Written with each insert; Insert_ then uses it to find the RowID of the row it has just
	''' inserted.
	''' </summary>
	Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


	''' <summary>
	''' Transaction and connection shared by the write paths (Insert_2, Update_2, Delete_3 and the
	''' WH_Stock calls); the select and getter methods open their own connection from
	''' PublicVariables.CnString instead.
	''' </summary>
	Private Transaction_ As SqlTransaction
	Private Connection_ As SqlConnection
	''' <summary>
	''' Can be set after construction, for example when the parameterless constructor was used,
	''' before a write method is called.
	''' </summary>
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
	''' <summary>
	''' Writes need both the transaction and the connection; the parameterless constructor below
	''' leaves them Nothing, so write commands would then run with no connection.
	''' </summary>
	Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
		Transaction_ = _Transaction
		Connection_ = _Connection
	End Sub
	Public Sub New()

	End Sub

	''' <summary>
	''' Inserts a detail row and, when the good's type is 2, one child row per entry of its
	''' component list. Each insert goes through Insert_2, which also increases stock, so stock
	''' grows for the good and for each component. Returns False on the first failed step; rows and
	''' stock changes already made in this call are not reversed here and are left to the caller's
	''' transaction. Errors are recorded in Err_ rather than thrown.
	''' </summary>
	Public Function Insert_(ByVal WH_InputDocH_ID_ As Long, ByVal CM_Good_ID_ As Long _
	, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long _
	, ByVal WH_InputDocD_ID_ As Object, ByVal Quantity_ As Decimal _
	, ByVal UnitPrice_ As Decimal, ByVal AutoDocID_ As Object, ByVal RowDesc_ As String _
	, ByVal UniqueIdentifierValue_ As String) As Boolean
		Dim RetVal As Boolean = False
		Try


			'insert row
			Dim bRet As Boolean = Insert_2(WH_InputDocH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, WH_InputDocD_ID_, Quantity_, UnitPrice_, AutoDocID_, RowDesc_, UniqueIdentifierValue_)
			' A failed parent insert skips the component lookup; Insert_2 has already recorded the
			' error.
			If Not bRet Then GoTo Exit_Err
			'get inserted rowid
			Dim inserted_id As Long = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

			'check good is componet
			Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good()
			' Only type 2 expands into components; any other type stores just the one row.
			Dim CM_GoodType As Long = CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_)

			If CM_GoodType = 2 Then
				' if componet read components list
				Dim com_ As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents()
				' An empty Where_ asks for the full component list of the good; an empty list
				' inserts no children and still returns True.
				Dim components_dt As DataTable = com_.Select_All(CM_Good_ID_, "")

				Dim component_CM_Good_ID As Long
				Dim component_CM_MeasureUnit_ID As Long
				Dim component_Quantity As Decimal

				'insert components in list
				For i As Integer = 0 To components_dt.Rows.Count - 1
					' Component rows expose the component good as CM_Good_ID_Component, the unit
					' under the same column name as here, and the per-unit amount as
					' ComponentQuantity; -1 is the fallback passed for each.
					component_CM_Good_ID = Validating.GetNumericValue(components_dt.Rows(i)("CM_Good_ID_Component"), -1)
					component_CM_MeasureUnit_ID = Validating.GetNumericValue(components_dt.Rows(i)(CM_MeasureUnit_ID), -1)
					component_Quantity = Validating.GetNumericValue(components_dt.Rows(i)("ComponentQuantity"), -1)


					'insert
					Dim newUniqueIdentifier As String = Get_UniqueIdentifier().ToString
					' Component quantity is per one unit of the parent: parent quantity 5 with
					' ComponentQuantity 2 gives a child quantity of 10.
					Dim real_Quantity As Decimal = Quantity_ * component_Quantity
					' Children get technical no -1 and unit price 0, so Insert_2 stores NULL for
					' the technical no and zero for all prices; WH_InputDocD_ID is the parent's
					' RowID and the parent's AutoDocID_ is copied.
					bRet = Insert_2(WH_InputDocH_ID_, component_CM_Good_ID, -1, component_CM_MeasureUnit_ID, inserted_id, real_Quantity, 0, AutoDocID_, "", newUniqueIdentifier)
					If Not bRet Then GoTo Exit_Err

				Next
			End If

			'ok
			RetVal = True
		Catch ex As SqlException
			' SQL errors record the message and both the VB error number and the SqlException
			' error code, joined by "/".
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Insert_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Insert_"
		End Try
Exit_Err:
		Return RetVal
	End Function 'Insert
	''' <summary>
	''' Writes one detail row and raises stock in the header's warehouse by the quantity converted
	''' to the good's main unit. Stock is increased before the INSERT runs, and if the INSERT then
	''' fails the increase is not reversed here. Returns False and records Err_ on any failure.
	''' </summary>
	Private Function Insert_2(ByVal WH_InputDocH_ID_ As Long, ByVal CM_Good_ID_ As Long _
	, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long _
	, ByVal WH_InputDocD_ID_ As Object, ByVal Quantity_ As Decimal _
	, ByVal UnitPrice_ As Decimal, ByVal AutoDocID_ As Object, ByVal RowDesc_ As String _
	, ByVal UniqueIdentifierValue_ As String) As Boolean
		Dim RetVal As Boolean = False

		Dim SQL_Command As New SqlCommand
		Try

			' The Object parameters use -1 to mean "no value"; these comparisons turn it into
			' DBNull so the column is written as NULL.
			If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
			If WH_InputDocD_ID_ = -1 Then WH_InputDocD_ID_ = DBNull.Value
			If AutoDocID_ = -1 Then AutoDocID_ = DBNull.Value
			' Total in the unit the caller gave: quantity 3 at unit price 120 gives 360.
			Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_

			' Stays -1 when the good is not found, so the conversion branch below then runs with
			' -1 as the target unit.
			Dim CM_MeasureUnit_ID_Main_ As Long = -1
			Dim Quantity_Claculated_ As Decimal = 0
			Dim UnitPrice_Claculated_ As Decimal = 0
			Dim TotalPrice_Claculated_ As Decimal = 0

			Dim CM_Good As New ERP_DatabaseLayer.CommodityManagement.CM_Good
			Dim CM_Good_DT As DataTable = CM_Good.Select_By_RowID(CM_Good_ID_)
			If CM_Good_DT.Rows.Count > 0 Then
				' Main unit is read from the good's own row, with -1 as the fallback passed.
				CM_MeasureUnit_ID_Main_ = Validating.GetNumericValue(CM_Good_DT.Rows(0)(CM_MeasureUnit_ID_Main), -1)
			End If

			'محاسبه مقادیر در واحد اصلی کالا
			If CM_MeasureUnit_ID_ = CM_MeasureUnit_ID_Main_ Then
				' Given unit is already the main unit, so the calculated columns copy the given
				' values unchanged.
				CM_MeasureUnit_ID_Main_ = CM_MeasureUnit_ID_
				Quantity_Claculated_ = Quantity_
				UnitPrice_Claculated_ = UnitPrice_
				TotalPrice_Claculated_ = TotalPrice_
			Else
				Dim CM_MeasureConvert As New ERP_DatabaseLayer.CommodityManagement.CM_MeasureConvert
				' Factor from the given unit to the main unit; quantity is multiplied and unit
				' price divided by it, so the total is kept. Example: factor 12, quantity 3 at 120
				' gives 36 at 10, total 360.
				Dim Convert As Decimal = CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, CM_MeasureUnit_ID_Main_)
				Quantity_Claculated_ = Quantity_ * Convert
				' Skipped for a zero price, as on component rows, leaving calculated unit price
				' and total at 0.
				If UnitPrice_ > 0 Then
					UnitPrice_Claculated_ = UnitPrice_ / Convert
					TotalPrice_Claculated_ = Quantity_Claculated_ * UnitPrice_Claculated_
				End If
			End If

			'افزایش موجودی انبار
			Dim WH_InputDocH As New WH_InputDocH
			' Warehouse comes from the header, read on a separate connection.
			Dim WH_Warehouse_ID_ As Long = WH_InputDocH.Get_WH_Warehouse_ID(WH_InputDocH_ID_)
			Dim WH_Stock As New WH_Stock(Transaction_, Connection_)
			' Stock is moved by the converted quantity, so stock changes made from this table are
			' in the good's main unit.
			Dim bRet As Boolean = WH_Stock.INCREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_)
			If Not bRet Then GoTo Exit_Try

			' Company of the current session, stored on the row and later matched by Get_RowID and
			' the select queries.
			Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID

			' Columns and values are matched by position, so a column added to the first array
			' needs its value at the same index in the second.
			SQL_Command = SQL_Builder.Build_Insert_Command(TableName_,
					New Object() {GN_Company_ID, WH_InputDocH_ID, CM_Good_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice,
					CM_MeasureUnit_ID_Main, Quantity_Claculated, UnitPrice_Claculated, TotalPrice_Claculated,
					CM_GoodTechnicalNoH_ID, WH_InputDocD_ID, AutoDocID, RowDesc, UniqueIdentifierValue
					},
					New Object() {GN_Company_ID_, WH_InputDocH_ID_, CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, TotalPrice_,
					CM_MeasureUnit_ID_Main_, Quantity_Claculated_, UnitPrice_Claculated_, TotalPrice_Claculated_,
					CM_GoodTechnicalNoH_ID_, WH_InputDocD_ID_, AutoDocID_, RowDesc_, UniqueIdentifierValue_
					})
			' Binds the insert to the same transaction as the stock change made just above.
			SQL_Command.Connection = Connection_
			SQL_Command.Transaction = Transaction_
			' Timeout in seconds; the writes here allow 300, the selects below 2000.
			SQL_Command.CommandTimeout = 300
			SQL_Command.ExecuteNonQuery()

			'ok
			RetVal = True

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Insert_"
			GoTo Exit_Try
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Insert_"
			GoTo Exit_Try
		Finally
			' Disposed whether the insert succeeded or not.
			SQL_Command.Dispose()
		End Try
Exit_Try:
		Return RetVal
	End Function 'Insert



	''' <summary>
	''' Updates a detail row and rebuilds its component children: existing children are deleted
	''' (each reducing stock), the row is updated by Update_2 (which adjusts its own stock), and, if
	''' the good is now of type 2, children are inserted again from the good's current component
	''' list and the new quantity. A good that is no longer type 2 ends with no children. Returns
	''' False at the first failed step.
	''' </summary>
	Public Function Update_(ByVal RowID_ As Long _
	, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long _
	, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal _
	, ByVal RowDesc_ As String) As Boolean

		Dim RetVal As Boolean = False
		Try

			' Read here so the rebuilt children carry the parent's AutoDocID; -1 is the fallback
			' passed, and Insert_2 turns -1 into NULL.
			Dim AutoDocID_ As Long = Get_AutoDocID(RowID_)


			' remove old list
			Dim bRet As Boolean = Delete_2(RowID_)
			If Not bRet Then GoTo Exit_Try
			'edit row
			bRet = Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, RowDesc_)
			If Not bRet Then GoTo Exit_Try


			Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good()
			'insert components in list
			If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then

				' An update keeps the parent's RowID, so it serves directly as the children's
				' WH_InputDocD_ID.
				Dim inserted_id As Long = RowID_
				Dim WH_InputDocH_ID_ As Long = Get_WH_InputDocH_ID(RowID_)
				' -1 means the header could not be read; the method then returns False with the
				' parent already updated and the old children already deleted.
				If WH_InputDocH_ID_ = -1 Then GoTo Exit_Try

				' if componet read components list
				Dim com_ As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents()
				' Current component list of the new good, so a change to the list since insert is
				' picked up here.
				Dim components_dt As DataTable = com_.Select_All(CM_Good_ID_, "")

				Dim component_CM_Good_ID As Long
				Dim component_CM_MeasureUnit_ID As Long
				Dim component_Quantity As Decimal

				For i As Integer = 0 To components_dt.Rows.Count - 1
					component_CM_Good_ID = Validating.GetNumericValue(components_dt.Rows(i)("CM_Good_ID_Component"), -1)
					component_CM_MeasureUnit_ID = Validating.GetNumericValue(components_dt.Rows(i)(CM_MeasureUnit_ID), -1)
					component_Quantity = Validating.GetNumericValue(components_dt.Rows(i)("ComponentQuantity"), -1)
					'insert
					Dim newUniqueIdentifier As String = Get_UniqueIdentifier().ToString
					' Same per-unit rule as in Insert_: new parent quantity times
					' ComponentQuantity.
					Dim real_Quantity As Decimal = Quantity_ * component_Quantity
					bRet = Insert_2(WH_InputDocH_ID_, component_CM_Good_ID, -1, component_CM_MeasureUnit_ID, inserted_id, real_Quantity, 0, AutoDocID_, "", newUniqueIdentifier)
					If Not bRet Then GoTo Exit_Try
				Next

			End If


			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Update_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Update_"
		End Try
Exit_Try:
		Return RetVal
	End Function 'Update

	''' <summary>
	''' Rewrites the editable columns of one row and moves stock from the stored quantity to the new
	''' one. The stored good and quantity are read before the UPDATE executes, so those reads must
	''' stay ahead of ExecuteNonQuery. Header, AutoDocID and parent link are not changed here.
	''' </summary>
	Private Function Update_2(ByVal RowID_ As Long _
	, ByVal CM_Good_ID_ As Long, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Long _
	, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal _
	, ByVal RowDesc_ As String) As Boolean

		Dim RetVal As Boolean = False

		Dim SQL_Command As New SqlCommand
		Try

			If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
			Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
			Dim CM_MeasureUnit_ID_Main_ As Long = -1
			Dim Quantity_Claculated_ As Decimal = 0
			Dim UnitPrice_Claculated_ As Decimal = 0
			Dim TotalPrice_Claculated_ As Decimal = 0


			' Stored good of the row, compared with the new good to choose how old stock is
			' removed.
			Dim recent_CM_Good_ID As Long = Get_CM_Good_ID(RowID_)
			' A different good means the old good's stock is reduced by the stored calculated
			' quantity inside Update_Stock_When_Good_Changed, and the same-good decrease below is
			' skipped.
			If recent_CM_Good_ID <> CM_Good_ID_ Then
				If Not Update_Stock_When_Good_Changed(RowID_) Then _
					GoTo Exit_Try
			End If


			Dim CM_Good As New ERP_DatabaseLayer.CommodityManagement.CM_Good
			Dim CM_Good_DT As DataTable = CM_Good.Select_By_RowID(CM_Good_ID_)
			If CM_Good_DT.Rows.Count > 0 Then
				CM_MeasureUnit_ID_Main_ = Validating.GetNumericValue(CM_Good_DT.Rows(0)(CM_MeasureUnit_ID_Main), -1)
			End If

			'محاسبه مقادیر در واحد اصلی کالا
			If CM_MeasureUnit_ID_ = CM_MeasureUnit_ID_Main_ Then
				' Same unit as the main unit: calculated values equal the given ones.
				CM_MeasureUnit_ID_Main_ = CM_MeasureUnit_ID_
				Quantity_Claculated_ = Quantity_
				UnitPrice_Claculated_ = UnitPrice_
				TotalPrice_Claculated_ = TotalPrice_
			Else
				Dim CM_MeasureConvert As New ERP_DatabaseLayer.CommodityManagement.CM_MeasureConvert
				' Same conversion as Insert_2: factor 12 turns 4 units at 120 into 48 main units
				' at 10, total 480.
				Dim Convert As Decimal = CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, CM_MeasureUnit_ID_Main_)
				Quantity_Claculated_ = Quantity_ * Convert
				' A zero price leaves calculated price and total at 0.
				If UnitPrice_ > 0 Then
					UnitPrice_Claculated_ = UnitPrice_ / Convert
					TotalPrice_Claculated_ = Quantity_Claculated_ * UnitPrice_Claculated_
				End If
			End If


			Dim WH_Stock As New WH_Stock(Transaction_, Connection_)
			' Header of the stored row; the update does not change it, so the same warehouse is
			' used for removing old stock and adding new.
			Dim WH_InputDocH_ID_ As Long = Get_WH_InputDocH_ID(RowID_)
			Dim WH_InputDocH As New WH_InputDocH
			Dim WH_Warehouse_ID_ As Long = WH_InputDocH.Get_WH_Warehouse_ID(WH_InputDocH_ID_)

			' Same good: the old calculated quantity is removed and the new one added, e.g. 36
			' then 48 gives a net change of +12 for that good.
			If recent_CM_Good_ID = CM_Good_ID_ Then
				Dim prev_Quantity As Decimal = Get_Quantity_Claculated(RowID_)
				Dim bRet As Boolean = WH_Stock.DECREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, prev_Quantity)
				If Not bRet Then GoTo Exit_Try
			End If
			'افزایش موجودی انبار
			Dim bRet_ As Boolean = WH_Stock.INCREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_)
			If Not bRet_ Then GoTo Exit_Try


			' Only these columns change; the filter text names @RowID, whose value is added as a
			' parameter below.
			SQL_Command = SQL_Builder.Build_Update_Command(TableName_,
					New Object() {CM_Good_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice,
					CM_MeasureUnit_ID_Main, Quantity_Claculated, UnitPrice_Claculated, TotalPrice_Claculated,
					CM_GoodTechnicalNoH_ID, RowDesc
					},
					New Object() {CM_Good_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, TotalPrice_,
					CM_MeasureUnit_ID_Main_, Quantity_Claculated_, UnitPrice_Claculated_, TotalPrice_Claculated_,
					CM_GoodTechnicalNoH_ID_, RowDesc_
					}, _
					"(" & RowID & " = @" & RowID & ")")

			SQL_Command.Connection = Connection_
			SQL_Command.Transaction = Transaction_
			SQL_Command.CommandTimeout = 300
			' Build_Update_Command receives only the filter text, so the RowID value is supplied
			' here.
			SQL_Command.Parameters.AddWithValue("@" & RowID, RowID_)
			SQL_Command.ExecuteNonQuery()

			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Update_"
			GoTo Exit_Try
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Update_"
			GoTo Exit_Try
		Finally
			SQL_Command.Dispose()
		End Try
Exit_Try:
		Return RetVal
	End Function ' Update_2

	''' <summary>
	''' Deletes a detail row together with its component children, children first; each removal
	''' reduces stock through Delete_3. Returns False on the first failure, leaving earlier
	''' deletions to the caller's transaction.
	''' </summary>
	Public Function Delete_(ByVal RowID_ As Long) As Boolean
		Dim RetVal As Boolean = False
		Try

			' delete components
			Dim bRet As Boolean = Delete_2(RowID_)
			If Not bRet Then GoTo Exit_Try
			'delete row
			bRet = Delete_3(RowID_)
			If Not bRet Then GoTo Exit_Try

			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Delete_"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Delete_"
		End Try
Exit_Try:
		Return RetVal
	End Function 'Delete
	''' <summary>
	''' Deletes only the children of a row, not the row itself; used by Delete_ and by Update_
	''' before components are rebuilt.
	''' </summary>
	Private Function Delete_2(ByVal WH_InputDocD_ID_ As Long) As Boolean
		Dim RetVal As Boolean = False
		Try

			' Children are the rows whose WH_InputDocD_ID equals the given id; a row without
			' children returns True with nothing deleted.
			Dim DT As DataTable = Select_All_2(WH_InputDocD_ID_, "")

			For i As Integer = 0 To DT.Rows.Count - 1
				' -1 is the fallback passed when the RowID cannot be read; Delete_3 is then called
				' with that value.
				Dim RowID_ As Long = Validating.GetNumericValue(DT.Rows(i)(RowID), -1)
				Dim bRet As Boolean = Delete_3(RowID_)
				If Not bRet Then GoTo Exit_Try
			Next
			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Delete_2"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Delete_2"
		End Try
Exit_Try:
		Return RetVal
	End Function 'Delete_2

	''' <summary>
	''' Removes one row and reduces stock by its stored calculated quantity in the header's
	''' warehouse. Header, good and quantity are all read from the stored row before it is deleted,
	''' since they can no longer be read afterwards.
	''' </summary>
	Private Function Delete_3(ByVal RowID_ As Long) As Boolean
		Dim RetVal As Boolean = False

		Dim SQL_Command As New SqlCommand
		Try
			'کاهش موجودی انبار
			Dim WH_Stock As New WH_Stock(Transaction_, Connection_)

			Dim WH_InputDocH_ID_ As Long = Get_WH_InputDocH_ID(RowID_)
			Dim WH_InputDocH As New WH_InputDocH
			Dim WH_Warehouse_ID_ As Long = WH_InputDocH.Get_WH_Warehouse_ID(WH_InputDocH_ID_)

			Dim CM_Good_ID_ As Long = Get_CM_Good_ID(RowID_)
			' 0 is the fallback passed, so an unreadable quantity leads to a stock decrease of 0.
			Dim Quantity_Claculated_ As Decimal = Get_Quantity_Claculated(RowID_)

			' Stock is reduced before the DELETE; a failed decrease returns False and keeps the
			' row.
			Dim bRet As Boolean = WH_Stock.DECREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_)
			If Not bRet Then GoTo Exit_Try

			' Deletes by RowID alone.
			SQL_Command = SQL_Builder.Build_Delete_Command(TableName_,
					New Object() {RowID},
					New Object() {RowID_})
			SQL_Command.Connection = Connection_
			SQL_Command.Transaction = Transaction_
			SQL_Command.CommandTimeout = 300
			SQL_Command.ExecuteNonQuery()

			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Delete_3"
			GoTo Exit_Try
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Delete_3"
			GoTo Exit_Try
		Finally
			SQL_Command.Dispose()
		End Try
Exit_Try:
		Return RetVal
	End Function 'Delete_3


	''' <summary>
	''' Deletes the top-level rows of a header through Delete_, which also removes each row's
	''' children; Select_All returns only rows with no WH_InputDocD_ID, so children are reached
	''' through their parent. Stops at the first failure.
	''' </summary>
	Public Function Delete_4(ByVal WH_InputDocH_ID_ As Long) As Boolean
		Dim RetVal As Boolean = False
		Try

			Dim DT As DataTable = Select_All(WH_InputDocH_ID_, "")

			For i As Integer = 0 To DT.Rows.Count - 1
				' Each id is passed to Delete_, which handles that row's children before the row.
				Dim RowID_ As Long = Validating.GetNumericValue(DT.Rows(i)(RowID), -1)
				Dim bRet As Boolean = Delete_(RowID_)
				If Not bRet Then GoTo Exit_Try
			Next
			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Delete_4"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Delete_4"
		End Try
Exit_Try:
		Return RetVal
	End Function 'Delete


	''' <summary>
	''' Removes the stored row's good and quantity from stock without touching the row itself;
	''' Update_2 calls it when the good changes, before the new good's stock is raised.
	''' </summary>
	Private Function Update_Stock_When_Good_Changed(ByVal RowID_ As Long) As Boolean
		Dim RetVal As Boolean = False

		Dim SQL_Command As New SqlCommand
		Try
			'کاهش موجودی انبار
			Dim WH_Stock As New WH_Stock(Transaction_, Connection_)

			Dim WH_InputDocH_ID_ As Long = Get_WH_InputDocH_ID(RowID_)
			Dim WH_InputDocH As New WH_InputDocH
			Dim WH_Warehouse_ID_ As Long = WH_InputDocH.Get_WH_Warehouse_ID(WH_InputDocH_ID_)

			Dim CM_Good_ID_ As Long = Get_CM_Good_ID(RowID_)
			Dim Quantity_Claculated_ As Decimal = Get_Quantity_Claculated(RowID_)

			Dim bRet As Boolean = WH_Stock.DECREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_)
			If Not bRet Then GoTo Exit_Try

			'ok
			RetVal = True
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Update_Stock_When_Good_Changed"
			GoTo Exit_Try
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Update_Stock_When_Good_Changed"
			GoTo Exit_Try
		Finally
			SQL_Command.Dispose()
		End Try
Exit_Try:
		Return RetVal
	End Function 'Update_Stock_When_Good_Changed

	''' <summary>
	''' Returns all columns of one row, read on its own connection; unlike the getters, errors are
	''' recorded and then rethrown. An id with no row gives an empty table.
	''' </summary>
	Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
		Dim dataset As New DataSet
		Dim adapter As SqlDataAdapter = New SqlDataAdapter
		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As SqlCommand = New SqlCommand

		Try
			cn.Open()
			' Build_SelectAll_Command gets the filter text; the value is added as a parameter
			' below.
			cmd = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.Parameters.AddWithValue("@" & RowID, RowID_)

			adapter.SelectCommand = cmd
			adapter.Fill(dataset)
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
			Throw
		Finally
			cmd.Dispose()
			adapter.Dispose()
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		' The first table filled by the adapter is the result.
		Return dataset.Tables(0)
	End Function 'Select_By_RowID
	''' <summary>
	''' Lists the top-level rows of a header, joined with good name, barcode from the company's
	''' default coding system, measure unit name and technical number, plus the count of component
	''' rows under each row.
	''' </summary>
	Public Function Select_All(ByVal WH_InputDocH_ID_ As Long, ByVal Where_ As String) As DataTable
		Dim dataset As New DataSet
		Dim adapter As SqlDataAdapter = New SqlDataAdapter
		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As SqlCommand = New SqlCommand

		Try

			Dim SQL1 As String = ""
			' First batch statement stores the RowID of the current company's default coding
			' system in a variable used by the barcode join; with no default system the variable
			' stays NULL and no barcode is joined.
			SQL1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
			SQL1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
			SQL1 &= "FROM CM_CodingSystems CS" & vbCrLf
			SQL1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
			SQL1 &= "AND (CS.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf

			SQL1 &= vbCrLf

			Dim SQL2 As String = ""
			SQL2 &= "SELECT A.*" & vbCrLf
			SQL2 &= ",GC.Barcode" & vbCrLf
			' Name columns are aliased as the id column name followed by ExtendedLanguageCharName.
			SQL2 &= ",G." & CM_Good.RowName & " AS " & CM_Good_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",MU." & CM_MeasureUnit.RowName & " AS " & CM_MeasureUnit_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",GTNH.TechnicalNo" & vbCrLf
			' Number of rows pointing at this row through WH_InputDocD_ID, i.e. its component
			' rows; 0 for goods that were not expanded.
			SQL2 &= ",(SELECT COUNT(*) FROM " & TableName_ & " DD WHERE (DD." & WH_InputDocD_ID & " = A." & RowID & ")) AS Count_DocD" & vbCrLf
			SQL2 &= "FROM " & TableName_ & " A " & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_Good.TableName_ & " G ON A." & CM_Good_ID & " = G." & CM_Good.RowID & vbCrLf
			' LEFT JOINs keep a detail row even when good, code, unit or technical number is
			' missing, with NULL in the joined columns.
			SQL2 &= "LEFT JOIN " & CM_GoodCodes.TableName_ & " GC ON A." & CM_Good_ID & " = GC." & CM_GoodCodes.CM_Good_ID & " AND GC." & CM_GoodCodes.CM_CodingSystems_ID & " = @CM_CodingSystems_ID" & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_MeasureUnit.TableName_ & " MU ON A." & CM_MeasureUnit_ID & " = MU." & CM_MeasureUnit.RowID & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_GoodTechnicalNoH.TableName_ & " GTNH ON A." & CM_GoodTechnicalNoH_ID & " = GTNH." & CM_GoodTechnicalNoH.RowID & vbCrLf
			SQL2 &= "WHERE (A." & WH_InputDocH_ID & " = @" & WH_InputDocH_ID & ")" & vbCrLf
			' Excludes component rows, so each parent appears once.
			SQL2 &= "AND (A." & WH_InputDocD_ID & " IS NULL)" & vbCrLf

			SQL2 &= vbCrLf

			Dim SQL_Final As String = ""
			' Dirty reads let this separate connection see rows written in a transaction that is
			' still open.
			SQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

			SQL_Final &= SQL1 & vbCrLf


			SQL_Final &= "SELECT * FROM " & vbCrLf
			' The query is wrapped as Q so that Where_ can filter on computed aliases such as
			' Count_DocD and Barcode.
			SQL_Final &= "(" & SQL2 & ")Q" & vbCrLf
			SQL_Final &= "WHERE (1=1) " & vbCrLf
			' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start with a
			' connective such as AND.
			SQL_Final &= Where_ & vbCrLf

			SQL_Final &= vbCrLf


			cn.Open()

			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Final
			With cmd
				.Parameters.AddWithValue("@" & WH_InputDocH_ID, WH_InputDocH_ID_)
				' Company parameter for the coding system lookup in the first statement.
				.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
			End With

			adapter.SelectCommand = cmd
			adapter.Fill(dataset)
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Select_All"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Select_All"
			Throw
		Finally
			cmd.Dispose()
			adapter.Dispose()
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return dataset.Tables(0)
	End Function 'Select_All


	''' <summary>
	''' Same query as Select_All but returns the component rows whose WH_InputDocD_ID is the given
	''' parent id; Delete_2 uses it to find children.
	''' </summary>
	Public Function Select_All_2(ByVal WH_InputDocD_ID_ As Long, ByVal Where_ As String) As DataTable
		Dim dataset As New DataSet
		Dim adapter As SqlDataAdapter = New SqlDataAdapter
		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As SqlCommand = New SqlCommand

		Try
			Dim SQL1 As String = ""
			SQL1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
			SQL1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
			SQL1 &= "FROM CM_CodingSystems CS" & vbCrLf
			SQL1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
			SQL1 &= "AND (CS.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf

			SQL1 &= vbCrLf

			Dim SQL2 As String = ""
			SQL2 &= "SELECT A.*" & vbCrLf
			SQL2 &= ",GC.Barcode" & vbCrLf
			SQL2 &= ",G." & CM_Good.RowName & " AS " & CM_Good_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",MU." & CM_MeasureUnit.RowName & " AS " & CM_MeasureUnit_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",GTNH.TechnicalNo" & vbCrLf
			SQL2 &= ",(SELECT COUNT(*) FROM " & TableName_ & " DD WHERE (DD." & WH_InputDocD_ID & " = A." & RowID & ")) AS Count_DocD" & vbCrLf
			SQL2 &= "FROM " & TableName_ & " A " & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_Good.TableName_ & " G ON A." & CM_Good_ID & " = G." & CM_Good.RowID & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_GoodCodes.TableName_ & " GC ON A." & CM_Good_ID & " = GC." & CM_GoodCodes.CM_Good_ID & " AND GC." & CM_GoodCodes.CM_CodingSystems_ID & " = @CM_CodingSystems_ID" & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_MeasureUnit.TableName_ & " MU ON A." & CM_MeasureUnit_ID & " = MU." & CM_MeasureUnit.RowID & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_GoodTechnicalNoH.TableName_ & " GTNH ON A." & CM_GoodTechnicalNoH_ID & " = GTNH." & CM_GoodTechnicalNoH.RowID & vbCrLf
			' No IS NULL filter here, since the rows sought are the children themselves.
			SQL2 &= "WHERE (A." & WH_InputDocD_ID & " = @" & WH_InputDocD_ID & ")" & vbCrLf

			SQL2 &= vbCrLf

			Dim SQL_Final As String = ""
			SQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

			SQL_Final &= SQL1 & vbCrLf


			SQL_Final &= "SELECT * FROM " & vbCrLf
			SQL_Final &= "(" & SQL2 & ")Q" & vbCrLf
			SQL_Final &= "WHERE (1=1) " & vbCrLf
			SQL_Final &= Where_ & vbCrLf

			SQL_Final &= vbCrLf


			cn.Open()

			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Final
			With cmd
				.Parameters.AddWithValue("@" & WH_InputDocD_ID, WH_InputDocD_ID_)
				.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
			End With

			adapter.SelectCommand = cmd
			adapter.Fill(dataset)
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Select_All_2"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Select_All_2"
			Throw
		Finally
			cmd.Dispose()
			adapter.Dispose()
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return dataset.Tables(0)
	End Function 'Select_All_2
	''' <summary>
	''' Builds the same query and parameters as Select_All: the top-level rows of one header.
	''' </summary>
	Public Function Select_All_For_AutoDoc(ByVal WH_InputDocH_ID_ As Long, ByVal Where_ As String) As DataTable
		Dim dataset As New DataSet
		Dim adapter As SqlDataAdapter = New SqlDataAdapter
		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As SqlCommand = New SqlCommand

		Try

			Dim SQL1 As String = ""
			SQL1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
			SQL1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
			SQL1 &= "FROM CM_CodingSystems CS" & vbCrLf
			SQL1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
			SQL1 &= "AND (CS.GN_Company_ID = @" & GN_Company_ID & ")" & vbCrLf

			SQL1 &= vbCrLf

			Dim SQL2 As String = ""
			SQL2 &= "SELECT A.*" & vbCrLf
			SQL2 &= ",GC.Barcode" & vbCrLf
			SQL2 &= ",G." & CM_Good.RowName & " AS " & CM_Good_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",MU." & CM_MeasureUnit.RowName & " AS " & CM_MeasureUnit_ID & ExtendedLanguageCharName & vbCrLf
			SQL2 &= ",GTNH.TechnicalNo" & vbCrLf
			SQL2 &= ",(SELECT COUNT(*) FROM " & TableName_ & " DD WHERE (DD." & WH_InputDocD_ID & " = A." & RowID & ")) AS Count_DocD" & vbCrLf
			SQL2 &= "FROM " & TableName_ & " A " & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_Good.TableName_ & " G ON A." & CM_Good_ID & " = G." & CM_Good.RowID & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_GoodCodes.TableName_ & " GC ON A." & CM_Good_ID & " = GC." & CM_GoodCodes.CM_Good_ID & " AND GC." & CM_GoodCodes.CM_CodingSystems_ID & " = @CM_CodingSystems_ID" & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_MeasureUnit.TableName_ & " MU ON A." & CM_MeasureUnit_ID & " = MU." & CM_MeasureUnit.RowID & vbCrLf
			SQL2 &= "LEFT JOIN " & CM_GoodTechnicalNoH.TableName_ & " GTNH ON A." & CM_GoodTechnicalNoH_ID & " = GTNH." & CM_GoodTechnicalNoH.RowID & vbCrLf
			SQL2 &= "WHERE (A." & WH_InputDocH_ID & " = @" & WH_InputDocH_ID & ")" & vbCrLf
			SQL2 &= "AND (A." & WH_InputDocD_ID & " IS NULL)" & vbCrLf

			SQL2 &= vbCrLf

			Dim SQL_Final As String = ""
			SQL_Final &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

			SQL_Final &= SQL1 & vbCrLf


			SQL_Final &= "SELECT * FROM " & vbCrLf
			SQL_Final &= "(" & SQL2 & ")Q" & vbCrLf
			SQL_Final &= "WHERE (1=1) " & vbCrLf
			SQL_Final &= Where_ & vbCrLf

			SQL_Final &= vbCrLf


			cn.Open()

			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Final
			With cmd
				.Parameters.AddWithValue("@" & WH_InputDocH_ID, WH_InputDocH_ID_)
				.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
			End With

			adapter.SelectCommand = cmd
			adapter.Fill(dataset)
		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Select_All_For_AutoDoc"
			Throw
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Select_All_For_AutoDoc"
			Throw
		Finally
			cmd.Dispose()
			adapter.Dispose()
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return dataset.Tables(0)
	End Function 'Select_All_For_AutoDoc

	''' <summary>
	''' Returns the header id of a row, with -1 as the fallback passed; errors are recorded in Err_
	''' and not thrown, so -1 also comes back from a failed query.
	''' </summary>
	Public Function Get_WH_InputDocH_ID(ByVal RowID_ As Long) As Long
		Dim RetVal As Long = -1

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT " & WH_InputDocH_ID & " " & vbCrLf
			SQL_Cmd &= "FROM " & TableName_ & " A" & vbCrLf
			SQL_Cmd &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			cmd.Parameters.AddWithValue("@" & RowID, RowID_)
			' ExecuteScalar gives the first column of the first row, or nothing when no row
			' matches.
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_WH_InputDocH_ID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_WH_InputDocH_ID"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function
	''' <summary>
	''' Stored quantity in the good's main unit, the amount by which this row raised stock; 0 is the
	''' fallback passed. Update_2, Delete_3 and Update_Stock_When_Good_Changed read it before
	''' changing the row.
	''' </summary>
	Public Function Get_Quantity_Claculated(ByVal RowID_ As Long) As Decimal
		Dim RetVal As Decimal = 0

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT " & Quantity_Claculated & " " & vbCrLf
			SQL_Cmd &= "FROM WH_InputDocD A" & vbCrLf
			SQL_Cmd &= "WHERE (A.RowID = @" & RowID & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			cmd.Parameters.AddWithValue("@" & RowID, RowID_)
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, 0)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function
	''' <summary>
	''' Stored good id of a row, with -1 as the fallback passed; Update_2 compares it with the new
	''' good.
	''' </summary>
	Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long
		Dim RetVal As Long = -1

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT " & CM_Good_ID & " " & vbCrLf
			SQL_Cmd &= "FROM " & TableName_ & " A" & vbCrLf
			SQL_Cmd &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			cmd.Parameters.AddWithValue("@" & RowID, RowID_)
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function

	''' <summary>
	''' Counts the rows of a header, component rows included, since there is no filter on
	''' WH_InputDocD_ID. No CommandTimeout is set, so the ADO.NET default of 30 seconds applies.
	''' </summary>
	Public Function Get_Count_RowID(ByVal WH_InputDocH_ID_ As Long) As Long
		Dim RetVal As Long = -1

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT COUNT(A." & RowID & ") " & vbCrLf
			SQL_Cmd &= "FROM " & TableName_ & " A" & vbCrLf
			SQL_Cmd &= "WHERE (A." & WH_InputDocH_ID & " = @" & WH_InputDocH_ID & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			cmd.Parameters.AddWithValue("@" & WH_InputDocH_ID, WH_InputDocH_ID_)
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function
	''' <summary>
	''' Stored AutoDocID of a row, with -1 as the fallback passed; Update_ hands it to the rebuilt
	''' children.
	''' </summary>
	Public Function Get_AutoDocID(ByVal RowID_ As Long) As Long
		Dim RetVal As Long = -1

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT " & AutoDocID & " " & vbCrLf
			SQL_Cmd &= "FROM WH_InputDocD A" & vbCrLf
			SQL_Cmd &= "WHERE (A.RowID = @" & RowID & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			cmd.Parameters.AddWithValue("@" & RowID, RowID_)
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function

	''' <summary>
	''' Finds a row by company, header type, AutoDocID and the header's automatic flag, returning -1
	''' when none is read.
	''' </summary>
	Public Function Get_RowID(ByVal WH_Fix_InputDocHType_ID_ As Integer, ByVal AutoDocID_ As Long, ByVal IsAutomatic_ As Boolean) As Long
		Dim RetVal As Long = -1

		Dim cn As New SqlConnection(PublicVariables.CnString)
		Dim cmd As New SqlCommand
		Try
			Dim SQL_Cmd As String = ""
			SQL_Cmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
			SQL_Cmd &= "SELECT A." & RowID & " " & vbCrLf
			SQL_Cmd &= "FROM " & TableName_ & " A" & vbCrLf
			SQL_Cmd &= "INNER JOIN " & WH_InputDocH.TableName_ & " IDH ON A." & WH_InputDocH_ID & " = IDH." & WH_InputDocH.RowID & vbCrLf
			SQL_Cmd &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
			SQL_Cmd &= "AND (IDH." & WH_InputDocH.WH_Fix_InputDocHType_ID & " = @" & WH_InputDocH.WH_Fix_InputDocHType_ID & ")" & vbCrLf
			SQL_Cmd &= "AND (A." & AutoDocID & " = @" & AutoDocID & ")" & vbCrLf
			' ISNULL makes a header with NULL IsAutomatic match when IsAutomatic_ is False.
			SQL_Cmd &= "AND (ISNULL(IDH." & WH_InputDocH.IsAutomatic & ",0) = @" & WH_InputDocH.IsAutomatic & ")" & vbCrLf
			SQL_Cmd &= vbCrLf

			cn.Open()
			cmd.Connection = cn
			cmd.CommandTimeout = 2000
			cmd.CommandType = CommandType.Text
			cmd.CommandText = SQL_Cmd
			With cmd
				.Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)
				.Parameters.AddWithValue("@" & WH_InputDocH.WH_Fix_InputDocHType_ID, WH_Fix_InputDocHType_ID_)
				.Parameters.AddWithValue("@" & AutoDocID, AutoDocID_)
				.Parameters.AddWithValue("@" & WH_InputDocH.IsAutomatic, IsAutomatic_)
			End With
			' With several matches ExecuteScalar returns one RowID, and the query has no ORDER BY
			' to say which.
			RetVal = Validating.GetNumericValue(cmd.ExecuteScalar, -1)

		Catch ex As SqlException
			Err_.ErrDesc = ex.Message : Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode : Err_.ErrRutine = ClassFullName_ & "Get_RowID"
		Catch ex As Exception
			Err_.ErrDesc = Err.Description : Err_.ErrNumber = Err.Number : Err_.ErrRutine = ClassFullName_ & "Get_RowID"
		Finally
			cmd = Nothing
			If cn.State = ConnectionState.Open Then cn.Close()
		End Try

		Return RetVal
	End Function

End Class
End Namespace
