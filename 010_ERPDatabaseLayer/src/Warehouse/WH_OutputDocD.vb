Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Math
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.CommodityManagement
Imports ERP_DatabaseLayer.General


Namespace Warehouse
    ''' <summary>
    ''' Data access for the detail lines of a warehouse output document. Each line takes stock out
    ''' of the header's warehouse. Insert_2, Update_2 and Delete_3 are the only places that change
    ''' WH_Stock, and every stock change runs on the same Transaction_ and Connection_ as the row
    ''' write. Lines whose good reports type 2 get component child rows. A child row points back to
    ''' its parent line through WH_OutputDocD_ID, and each child moves stock for its own good.
    ''' </summary>
    Public Class WH_OutputDocD

        ''' <summary>
        ''' Prefix written into Err_.ErrRutine by every catch block, so that a recorded error names
        ''' this class followed by the routine name.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_OutputDocD."

        ''' <summary>
        ''' Table name passed to SQL_Builder for every insert, update and delete. The hand-written
        ''' SELECT texts below name the table directly, so renaming it means changing both.
        ''' </summary>
        Public Const TableName_ As String = "WH_OutputDocD"

        ''' <summary>
        ''' Column-name constants. They serve as FieldNames entries for SQL_Builder and as
        ''' DataRow.Item keys, so each must match the database column exactly, spelling included.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const WH_OutputDocH_ID As String = "WH_OutputDocH_ID"
        ''' <summary>
        ''' Self-reference: NULL on a top-level line, and on a component row the RowID of the parent
        ''' line. Select_All keeps only rows where it is NULL, and Select_All_2 returns the rows
        ''' that point at a given parent.
        ''' </summary>
        Public Const WH_OutputDocD_ID As String = "WH_OutputDocD_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        ''' <summary>
        ''' The good's main measure unit, copied from CM_Good when the row is written. The
        ''' _Claculated columns are expressed in this unit.
        ''' </summary>
        Public Const CM_MeasureUnit_ID_Main As String = "CM_MeasureUnit_ID_Main"
        Public Const WH_RequestFromWarehouseD_ID As String = "WH_RequestFromWarehouseD_ID"
        Public Const Quantity As String = "Quantity"
        ''' <summary>
        ''' Quantity converted to the main unit. Stock is always increased and decreased by this
        ''' value, never by the entered Quantity.
        ''' </summary>
        Public Const Quantity_Claculated As String = "Quantity_Claculated"
        Public Const UnitPrice As String = "UnitPrice"
        Public Const UnitPrice_Claculated As String = "UnitPrice_Claculated"
        Public Const TotalPrice As String = "TotalPrice"
        Public Const TotalPrice_Claculated As String = "TotalPrice_Claculated"
        ''' <summary>
        ''' Stored as NULL when the caller passes -1. Get_RowID looks rows up by this value, and
        ''' Update_ carries it over to regenerated component rows.
        ''' </summary>
        Public Const AutoDocID As String = "AutoDocID"
        ''' <summary>
        ''' Written only by Update_TotalPrice_Claculated_CostOfGood. No insert or update path in
        ''' this class sets it.
        ''' </summary>
        Public Const TotalPrice_Claculated_CostOfGood As String = "TotalPrice_Claculated_CostOfGood"
        Public Const RowDesc As String = "RowDesc"
        '-----------------------------------------------------
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        '----------------------------[ Tables Column's FieldNames ]---------------------------------------------------

        '-----------------------------------[ Transaction ]-----------------------------------------------------------
        Private Transaction_ As SqlClient.SqlTransaction
        '-----------------------------------[ Connection ]------------------------------------------------------------
        Private Connection_ As SqlClient.SqlConnection


#Region "[ Propertys ]"

        '-----------------------------------[ Pub Property ]----------------------------------------------------------

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' The write methods attach this connection and Transaction to every command they run. The
        ''' select and Get_ methods ignore both and open their own connection from
        ''' PublicVariables.CnString.
        ''' </summary>
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

#End Region

#Region "[ Constructor ]"

        ''' <summary>
        ''' Use this constructor for any write. Stock changes and row changes then share the
        ''' caller's transaction and commit or roll back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction_ and Connection_ as Nothing. Only the select and Get_ methods work
        ''' without assigning the properties first, because they open their own connections.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "[ Methods ]"

#Region "[ 1_Insert ]"

        ''' <summary>
        ''' Writes one output line and, for a good of type 2, one child row per component. Returns
        ''' True only if every insert and stock decrease succeeded. A failure partway leaves the
        ''' earlier writes in the caller's transaction and records the error in Err_. The caller
        ''' must supply a fresh UniqueIdentifierValue_, because the new RowID is found again through
        ''' it.
        ''' </summary>
        Public Function Insert_(ByVal WH_OutputDocH_ID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal WH_OutputDocD_ID_ As Object, ByVal WH_RequestFromWarehouseD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal AutoDocID_ As Object, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Return value stays False unless the Try block reaches its end, so every Exit Try
            ' reports failure to the caller.
            Insert_ = False

            Try

                ' The parent line is written first because the component rows need its RowID as
                ' their WH_OutputDocD_ID.
                If Not Insert_2(WH_OutputDocH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, WH_OutputDocD_ID_, WH_RequestFromWarehouseD_ID_, Quantity_, UnitPrice_, AutoDocID_, RowDesc_, UniqueIdentifierValue_) Then Exit Try

                '------------ Get_ RowID
                Dim RowID_ As Int64
                ' Finds the RowID just inserted by looking up the identifier string written with
                ' it, since Insert_2 does not return the new key.
                RowID_ = Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                Dim CM_Good As New CM_Good
                ' Only a good for which Get_CM_Fix_GoodType1_ID returns 2 gets component rows. Any
                ' other value ends the method after the single parent row.
                If CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then

                    Dim CM_GoodComponents As New CM_GoodComponents
                    ' An empty Where_ means every component row of the good is used.
                    Dim Dt_CM_GoodComponents As DataTable = CM_GoodComponents.Select_All(CM_Good_ID_, "")

                    For i As Int32 = 0 To Dt_CM_GoodComponents.Rows.Count - 1

                        ' Null cells become -1 through GetNumericValue, which Insert_2 then uses
                        ' as the good and unit ids as they are.
                        Dim CM_Good_ID_Component_ As Int64 = CLng(Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item("CM_Good_ID_Component"), -1))
                        Dim CM_MeasureUnit_ID_Component_ As Int64 = CLng(Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item(CM_MeasureUnit_ID), -1))
                        Dim CM_ComponentQuantity_Component_ As Decimal = Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item("ComponentQuantity"), -1)

                        ' Each component row gets its own new identifier so that its
                        ' UniqueIdentifierValue column is distinct from the parent's.
                        Dim UniqueIdentifierValue_Component_ As String = General.Functions.Get_UniqueIdentifier.ToString

                        ' Component quantity scales with the parent: 3 parent units with a
                        ' ComponentQuantity of 2 give 6. Stock is then decreased by 6 converted
                        ' into the component's main unit.
                        Dim Quantity_New_ As Decimal = Quantity_ * CM_ComponentQuantity_Component_
                        ' Technical number and request-detail are passed as -1 so that Insert_2
                        ' stores NULL. Unit price 0 leaves every price column of the component row
                        ' at 0. RowID_ links the child to its parent line, and the parent's
                        ' AutoDocID_ is copied.
                        If Not Insert_2(WH_OutputDocH_ID_, CM_Good_ID_Component_, -1, CM_MeasureUnit_ID_Component_, RowID_, -1, Quantity_New_, 0, AutoDocID_, "", UniqueIdentifierValue_Component_) Then Exit Try

                    Next

                End If
                '-----------------------------------------------
                Insert_ = True
            Catch ex As SqlException
                ' SqlException details go into Err_ and the method returns False instead of
                ' throwing. Callers must check the Boolean and read Err_ for the reason.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            End Try

        End Function
        '-------------------------------------------------
        Private Function Insert_2(ByVal WH_OutputDocH_ID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal WH_OutputDocD_ID_ As Object, ByVal WH_RequestFromWarehouseD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal AutoDocID_ As Object, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            ' Shared by Insert_ and Update_ to write a single row and take its quantity out of
            ' stock. Returns False on any failure with Err_ filled, without throwing.
            Insert_2 = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                ' The Object parameters use -1 to mean "none". Each one is turned into DBNull here
                ' so the column is stored as NULL.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                If WH_OutputDocD_ID_ = -1 Then WH_OutputDocD_ID_ = DBNull.Value
                If WH_RequestFromWarehouseD_ID_ = -1 Then WH_RequestFromWarehouseD_ID_ = DBNull.Value
                If AutoDocID_ = -1 Then AutoDocID_ = DBNull.Value

                ' The entered total always uses the entered unit: 2 boxes at 120 give a TotalPrice
                ' of 240.
                Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_

                Dim CM_MeasureUnit_ID_Main_ As Int64 = -1
                Dim Quantity_Claculated_ As Decimal = 0
                Dim UnitPrice_Claculated_ As Decimal = 0
                Dim TotalPrice_Claculated_ As Decimal = 0

                Dim CM_Good As New CM_Good
                Dim Dt_CM_Good As DataTable = CM_Good.Select_By_RowID(CM_Good_ID_)
                ' If the good is not found, the main unit stays -1. Unless the entered unit is
                ' also -1, the conversion branch below then runs with -1 as the target unit.
                If Dt_CM_Good.Rows.Count > 0 Then CM_MeasureUnit_ID_Main_ = CLng(Validating.GetNumericValue(Dt_CM_Good.Rows(0).Item(CM_MeasureUnit_ID_Main), -1))

                ' When the entered unit is already the main unit, the calculated columns are
                ' copies of the entered ones and no conversion lookup is made.
                If CM_MeasureUnit_ID_ = CM_MeasureUnit_ID_Main_ Then

                    CM_MeasureUnit_ID_Main_ = CM_MeasureUnit_ID_
                    Quantity_Claculated_ = Quantity_
                    UnitPrice_Claculated_ = UnitPrice_
                    TotalPrice_Claculated_ = TotalPrice_

                Else

                    ' Convertor is the factor from the entered unit to the main unit. Quantity is
                    ' multiplied by it and unit price divided by it, so the total is preserved.
                    ' Example: 2 boxes with a factor of 12 give 24 main units, a price of 120 per
                    ' box gives 10 per main unit, and 24 × 10 = 240.
                    Dim CM_MeasureConvert As New CM_MeasureConvert
                    Dim Convertor As Decimal = CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, CM_MeasureUnit_ID_Main_)
                    Quantity_Claculated_ = Quantity_ * Convertor
                    ' With a zero or negative unit price, UnitPrice_Claculated and
                    ' TotalPrice_Claculated stay 0 and only the quantity is converted. A Convertor
                    ' of 0 with a positive price raises a division error, which the general Catch
                    ' records before returning False.
                    If UnitPrice_ > 0 Then
                        UnitPrice_Claculated_ = UnitPrice_ / Convertor
                        TotalPrice_Claculated_ = Quantity_Claculated_ * UnitPrice_Claculated_
                    End If

                End If


                Dim WH_OutputDocH As New WH_OutputDocH
                ' The warehouse always comes from the header, so every line of one document moves
                ' stock in the same warehouse.
                Dim WH_Warehouse_ID_ As Int64 = WH_OutputDocH.Get_WH_Warehouse_ID(WH_OutputDocH_ID_)

                Dim WH_Stock As New WH_Stock(Transaction_, Connection_)
                ' Stock is decreased before the row is written. If the decrease fails, no row is
                ' inserted. If the insert fails afterwards, the decrease is still pending in the
                ' same transaction.
                If Not WH_Stock.DECREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_) Then Exit Try

                ' The company column is taken from the session's current company, not from the
                ' header.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID

                '-------------------------------------------------
                Dim FieldNames() As Object = _
                                {GN_Company_ID, _
                                 WH_OutputDocH_ID, _
                                 CM_Good_ID, _
                                 CM_MeasureUnit_ID, _
                                 Quantity, _
                                 UnitPrice, _
                                 TotalPrice, _
                                 CM_MeasureUnit_ID_Main, _
                                 Quantity_Claculated, _
                                 UnitPrice_Claculated, _
                                 TotalPrice_Claculated, _
                                 CM_GoodTechnicalNoH_ID, _
                                 WH_OutputDocD_ID, _
                                 WH_RequestFromWarehouseD_ID, _
                                 AutoDocID, _
                                 RowDesc, _
                                 UniqueIdentifierValue}

                ' Must stay in the same order and length as FieldNames. SQL_Builder pairs the two
                ' arrays by position, so inserting a column in only one array shifts every value
                ' after it.
                Dim FieldValues() As Object = _
                                {GN_Company_ID_, _
                                 WH_OutputDocH_ID_, _
                                 CM_Good_ID_, _
                                 CM_MeasureUnit_ID_, _
                                 Quantity_, _
                                 UnitPrice_, _
                                 TotalPrice_, _
                                 CM_MeasureUnit_ID_Main_, _
                                 Quantity_Claculated_, _
                                 UnitPrice_Claculated_, _
                                 TotalPrice_Claculated_, _
                                 CM_GoodTechnicalNoH_ID_, _
                                 WH_OutputDocD_ID_, _
                                 WH_RequestFromWarehouseD_ID_, _
                                 AutoDocID_, _
                                 RowDesc_, _
                                 UniqueIdentifierValue_}

                ' Replaces the command created at declaration with the one SQL_Builder returns.
                ' The Finally block therefore disposes the built command.
                Cmd = SQL_Builder.Build_Insert_Command(TableName_, FieldNames, FieldValues)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                ' 300 seconds applies to this write only. The read methods use 2000 on their own
                ' connections.
                Cmd.CommandTimeout = 300
                Cmd.ExecuteNonQuery()

                '-----------------------------------------------
                Insert_2 = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Cmd.Dispose()
            End Try

        End Function

#End Region

#Region "[ 2_Update ]"

        ''' <summary>
        ''' Rewrites an existing line. First it removes the line's old component rows, returning
        ''' their stock. It then updates the line with the new values and adjusts stock, and finally
        ''' regenerates components from the new quantity when the good is of type 2. Returns False
        ''' at the first failing step, with earlier steps still in the transaction.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String) As Boolean

            Update_ = False

            Try

                ' Read before anything changes, so regenerated component rows keep the parent's
                ' AutoDocID. A NULL comes back as -1, and Insert_2 stores it as NULL again.
                Dim AutoDocID_ As Int64 = Get_AutoDocID(RowID_)

                ' Delete_2 removes only the child rows whose WH_OutputDocD_ID is this line, each
                ' one returning its stock. The line itself stays.
                If Not Delete_2(RowID_) Then Exit Try
                ' Runs after the old children are gone and before the new ones are inserted, so
                ' the parent's stock adjustment never overlaps with the component rows.
                If Not Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, RowDesc_) Then Exit Try

                Dim CM_Good As New CM_Good
                ' Checks the new good. If the line switched from a composite good to an ordinary
                ' one, the loop is skipped, so the old components deleted above are not replaced.
                If CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then

                    Dim RowID_Main_ As Int64 = RowID_
                    Dim WH_OutputDocH_ID_ As Int64 = Get_WH_OutputDocH_ID(RowID_)
                    ' Without a header the component rows cannot be attached, so the update
                    ' reports failure even though the parent row has already been rewritten.
                    If WH_OutputDocH_ID_ = -1 Then Exit Try

                    Dim CM_GoodComponents As New CM_GoodComponents
                    Dim Dt_CM_GoodComponents As DataTable = CM_GoodComponents.Select_All(CM_Good_ID_, "")

                    For i As Int32 = 0 To Dt_CM_GoodComponents.Rows.Count - 1

                        Dim CM_Good_ID_Component_ As Int64 = CLng(Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item("CM_Good_ID_Component"), -1))
                        Dim CM_MeasureUnit_ID_Component_ As Int64 = CLng(Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item(CM_MeasureUnit_ID), -1))
                        Dim CM_ComponentQuantity_Component_ As Decimal = Validating.GetNumericValue(Dt_CM_GoodComponents.Rows(i).Item("ComponentQuantity"), -1)

                        Dim UniqueIdentifierValue_Component_ As String = General.Functions.Get_UniqueIdentifier.ToString

                        Dim Quantity_New_ As Decimal = Quantity_ * CM_ComponentQuantity_Component_
                        ' Same component insert as in Insert_: the quantity is scaled by
                        ' ComponentQuantity, prices are 0, the row is linked to the updated parent
                        ' through RowID_Main_, and AutoDocID is copied from it.
                        If Not Insert_2(WH_OutputDocH_ID_, CM_Good_ID_Component_, -1, CM_MeasureUnit_ID_Component_, RowID_Main_, -1, Quantity_New_, 0, AutoDocID_, "", UniqueIdentifierValue_Component_) Then Exit Try

                    Next

                End If


                Update_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            End Try

        End Function

        ''' <summary>
        ''' Updates one row's good, unit, quantities, prices, technical number and description. The
        ''' header, AutoDocID, request link and identifier stay unchanged. Stock is reconciled
        ''' against the values stored before this update.
        ''' </summary>
        Private Function Update_2(ByVal RowID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String) As Boolean

            Update_2 = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                ' Only the technical number uses the -1 sentinel here. The other reference columns
                ' are not written by this update.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

                Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_

                Dim CM_MeasureUnit_ID_Main_ As Int64 = -1
                Dim Quantity_Claculated_ As Decimal = 0
                Dim UnitPrice_Claculated_ As Decimal = 0
                Dim TotalPrice_Claculated_ As Decimal = 0

                ' The old good must be read before the UPDATE runs, otherwise this would already
                ' return the new value. The reads go through separate READ UNCOMMITTED
                ' connections, so they see the row as the open transaction left it.
                Dim CM_Good_ID_Old_ As Int64 = Get_CM_Good_ID(RowID_)
                If CM_Good_ID_Old_ <> CM_Good_ID_ Then
                    ' When the good changes, the old good gets its stored calculated quantity
                    ' back. The new good is then decreased below as if the line were new.
                    If Not Update_Stock_When_Good_Changed(RowID_) Then Exit Try
                End If

                Dim CM_Good As New CM_Good
                Dim Dt_CM_Good As DataTable = CM_Good.Select_By_RowID(CM_Good_ID_)
                ' Same main-unit lookup and conversion as Insert_2. The two copies must stay
                ' identical, or inserted and updated rows would be priced differently.
                If Dt_CM_Good.Rows.Count > 0 Then CM_MeasureUnit_ID_Main_ = CLng(Validating.GetNumericValue(Dt_CM_Good.Rows(0).Item(CM_MeasureUnit_ID_Main), -1))

                If CM_MeasureUnit_ID_ = CM_MeasureUnit_ID_Main_ Then

                    CM_MeasureUnit_ID_Main_ = CM_MeasureUnit_ID_
                    Quantity_Claculated_ = Quantity_
                    UnitPrice_Claculated_ = UnitPrice_
                    TotalPrice_Claculated_ = TotalPrice_

                Else
                    Dim CM_MeasureConvert As New CM_MeasureConvert
                    Dim Convertor As Decimal = CM_MeasureConvert.Get_ConvertValue(CM_MeasureUnit_ID_, CM_MeasureUnit_ID_Main_)
                    Quantity_Claculated_ = Quantity_ * Convertor
                    If UnitPrice_ > 0 Then
                        UnitPrice_Claculated_ = UnitPrice_ / Convertor
                        TotalPrice_Claculated_ = Quantity_Claculated_ * UnitPrice_Claculated_
                    End If

                End If

                Dim WH_Stock As New WH_Stock(Transaction_, Connection_)
                Dim WH_OutputDocH As New WH_OutputDocH
                Dim WH_OutputDocH_ID_ As Int64 = Get_WH_OutputDocH_ID(RowID_)
                Dim WH_Warehouse_ID_ As Int64 = WH_OutputDocH.Get_WH_Warehouse_ID(WH_OutputDocH_ID_)

                ' For an unchanged good, the old quantity is added back before the new one is
                ' taken. Old 10 and new 7 give +10 then -7, a net return of 3 to stock.
                If CM_Good_ID_Old_ = CM_Good_ID_ Then
                    Dim Quantity_Old As Decimal = Get_Quantity_Claculated(RowID_)
                    If Not WH_Stock.INCREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Old) Then Exit Try
                End If

                ' The new calculated quantity always leaves the header's warehouse, whether or not
                ' the good changed.
                If Not WH_Stock.DECREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_Claculated_) Then Exit Try

                '-------------------------------------------------
                Dim FieldNames() As Object = _
                                {CM_Good_ID, _
                                 CM_MeasureUnit_ID, _
                                 Quantity, _
                                 UnitPrice, _
                                 TotalPrice, _
                                 CM_MeasureUnit_ID_Main, _
                                 Quantity_Claculated, _
                                 UnitPrice_Claculated, _
                                 TotalPrice_Claculated, _
                                 CM_GoodTechnicalNoH_ID, _
                                 RowDesc}

                ' Positional twin of FieldNames above. Both arrays must keep the same order and
                ' length.
                Dim FieldValues() As Object = _
                                {CM_Good_ID_, _
                                 CM_MeasureUnit_ID_, _
                                 Quantity_, _
                                 UnitPrice_, _
                                 TotalPrice_, _
                                 CM_MeasureUnit_ID_Main_, _
                                 Quantity_Claculated_, _
                                 UnitPrice_Claculated_, _
                                 TotalPrice_Claculated_, _
                                 CM_GoodTechnicalNoH_ID_, _
                                 RowDesc_}

                ' The WHERE text is fixed and the row key is bound as @RowID, so exactly one row
                ' is targeted.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.CommandTimeout = 300
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Cmd.ExecuteNonQuery()

                '-----------------------------------------------
                Update_2 = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Cmd.Dispose()
            End Try

        End Function

#Region "[ Update_TotalPrice_Claculated_CostOfGood ]"
        ''' <summary>
        ''' Sets only the cost-of-good total of one row on the caller's transaction. Stock and the
        ''' other price columns are untouched. Returns False with Err_ filled on failure.
        ''' </summary>
        Public Function Update_TotalPrice_Claculated_CostOfGood(ByVal RowID_ As Int64, ByVal TotalPrice_Claculated_CostOfGood_ As Decimal) As Boolean

            Update_TotalPrice_Claculated_CostOfGood = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                '-------------------------------------------------
                Dim FieldNames() As Object = _
                                {TotalPrice_Claculated_CostOfGood}

                Dim FieldValues() As Object = _
                                {TotalPrice_Claculated_CostOfGood_}

                ' Same single-row update pattern as Update_2, keyed by the @RowID parameter.
                Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.CommandTimeout = 300
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Cmd.ExecuteNonQuery()

                '-----------------------------------------------
                Update_TotalPrice_Claculated_CostOfGood = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_TotalPrice_Claculated_CostOfGood"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_TotalPrice_Claculated_CostOfGood"
            Finally
                Cmd.Dispose()
            End Try

        End Function
#End Region

#Region "[ Update_UnitPrice_And_TotalPrice ]"
        ''' <summary>
        ''' Overwrites only UnitPrice and TotalPrice with the given values. Nothing is recomputed:
        ''' the _Claculated columns and stock keep their stored values, and the caller is
        ''' responsible for making the two figures agree.
        ''' </summary>
        Public Function Update_UnitPrice_And_TotalPrice(ByVal RowID_ As Int64, ByVal UnitPrice_ As Decimal, ByVal TotalPrice_ As Decimal) As Boolean

            Update_UnitPrice_And_TotalPrice = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                '-------------------------------------------------
                Dim FieldNames() As Object = _
                                {UnitPrice, TotalPrice}

                Dim FieldValues() As Object = _
                                {UnitPrice_, TotalPrice_}

                Cmd = SQL_Builder.Build_Update_Command(TableName_, FieldNames, FieldValues, "(RowID = @RowID)")
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.CommandTimeout = 300
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Cmd.ExecuteNonQuery()

                '-----------------------------------------------
                Update_UnitPrice_And_TotalPrice = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_UnitPrice_And_TotalPrice"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_UnitPrice_And_TotalPrice"
            Finally
                Cmd.Dispose()
            End Try

        End Function
#End Region

#End Region

#Region "[ 3_Delete ]"

        ''' <summary>
        ''' Removes one line together with its component rows. Every removed row returns its
        ''' calculated quantity to stock before it is deleted.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Delete_ = False

            Try

                '----------------- Delete Childs ------------------
                If Not Delete_2(RowID_) Then Exit Try
                '--------------- Delete Stock ----------------
                If Not Delete_3(RowID_) Then Exit Try
                '--------------------------------------------------
                Delete_ = True
                '-----------------------------------------------

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            End Try

        End Function
        '------------------------------------------------
        Private Function Delete_2(ByVal WH_InputDocD_ID_ As Int64) As Boolean

            ' The parameter is the RowID of a parent line. Select_All_2 finds the rows whose
            ' WH_OutputDocD_ID equals it, and each one is removed through Delete_3. No rows found
            ' leaves the result True. Only one level is followed, because Delete_3 does not look
            ' for children of the rows it deletes.
            Delete_2 = False

            Try

                ' Select_All_2 reads on its own connection and rethrows its errors. Such an error
                ' lands in this method's Catch and returns False.
                Dim Dt_WH_OutputDocD As DataTable = Select_All_2(WH_InputDocD_ID_, "")
                For i As Int32 = 0 To Dt_WH_OutputDocD.Rows.Count - 1
                    Dim RowID_ As Int64 = CLng(Validating.GetNumericValue(Dt_WH_OutputDocD.Rows(i).Item(RowID), -1))
                    If Not Delete_3(RowID_) Then Exit Try
                Next

                Delete_2 = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_2"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_2"
            End Try

        End Function
        '------------------------------------------------
        Private Function Delete_3(ByVal RowID_ As Int64) As Boolean

            ' Removes one row and gives its stock back. The header, good and quantity are all read
            ' from the stored row first, since they cannot be read once the DELETE has run.
            Delete_3 = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim WH_Stock As New WH_Stock(Transaction_, Connection_)

                Dim WH_OutputDocH As New WH_OutputDocH
                Dim WH_OutputDocH_ID_ As Int64 = Get_WH_OutputDocH_ID(RowID_)
                Dim WH_Warehouse_ID_ As Int64 = WH_OutputDocH.Get_WH_Warehouse_ID(WH_OutputDocH_ID_)
                Dim CM_Good_ID_ As Int64 = Get_CM_Good_ID(RowID_)
                ' A row that cannot be found yields 0, so the INCREASE_Stock call below then adds
                ' nothing.
                Dim Quantity_ As Decimal = Get_Quantity_Claculated(RowID_)
                ' Stock is restored before the delete. If the increase fails, the row is kept and
                ' False is returned.
                If Not WH_Stock.INCREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_) Then Exit Try


                '----------------------------------------------
                Dim FieldNames() As Object = _
                                {RowID}

                Dim FieldValues() As Object = _
                                {RowID_}

                ' The delete is keyed only on RowID through SQL_Builder, with the key passed as a
                ' field/value pair.
                Cmd = SQL_Builder.Build_Delete_Command(TableName_, FieldNames, FieldValues)
                Cmd.Connection = Connection_
                Cmd.Transaction = Transaction_
                Cmd.CommandTimeout = 300
                Cmd.ExecuteNonQuery()

                '-----------------------------------------------
                Delete_3 = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_3"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_3"
            Finally
                Cmd.Dispose()
            End Try

        End Function
        '-------------------------------------------------
        Public Function Delete_4(ByVal WH_OutputDocH_ID_ As Int64) As Boolean

            Delete_4 = False

            Try

                ' Select_All returns only top-level lines (WH_OutputDocD_ID IS NULL). Components
                ' are reached through Delete_, which clears the children of each line.
                Dim Dt_WH_OutputDocD As DataTable = Select_All(WH_OutputDocH_ID_, "")
                For i As Int32 = 0 To Dt_WH_OutputDocD.Rows.Count - 1
                    Dim RowID_ As Int64 = CLng(Validating.GetNumericValue(Dt_WH_OutputDocD.Rows(i).Item(RowID), -1))
                    ' Stops at the first line that fails. Lines deleted earlier in the loop stay
                    ' deleted within the caller's transaction.
                    If Not Delete_(RowID_) Then Exit Try

                Next

                Delete_4 = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_4"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_4"
            End Try

        End Function

        ''' <summary>
        ''' Puts the stored calculated quantity of the row's current good back into the header's
        ''' warehouse. Update_2 calls it before the new good replaces the old one.
        ''' </summary>
        Private Function Update_Stock_When_Good_Changed(ByVal RowID_ As Int64) As Boolean

            Update_Stock_When_Good_Changed = False

            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim WH_Stock As New WH_Stock(Transaction_, Connection_)

                Dim WH_OutputDocH As New WH_OutputDocH
                Dim WH_OutputDocH_ID_ As Int64 = Get_WH_OutputDocH_ID(RowID_)
                Dim WH_Warehouse_ID_ As Int64 = WH_OutputDocH.Get_WH_Warehouse_ID(WH_OutputDocH_ID_)
                Dim CM_Good_ID_ As Int64 = Get_CM_Good_ID(RowID_)
                Dim Quantity_ As Decimal = Get_Quantity_Claculated(RowID_)
                ' Reads come from the stored row, so this must run before the UPDATE. Calling it
                ' afterwards would return stock for the new good instead.
                If Not WH_Stock.INCREASE_Stock(CM_Good_ID_, WH_Warehouse_ID_, Quantity_) Then Exit Try

                Update_Stock_When_Good_Changed = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_Stock_When_Good_Changed"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_Stock_When_Good_Changed"
            Finally
                Cmd.Dispose()
            End Try

        End Function

#End Region

#Region "[ 4_Select ]"

        ''' <summary>
        ''' Returns the row's own columns with no lookups, read on a new connection outside any
        ''' transaction. Errors are recorded and rethrown, unlike the Get_ methods.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Cn.Open()
                ' The filter text is fixed and the key is bound as @RowID.
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Da.SelectCommand = Cmd
                Da.Fill(Ds)
            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' Only reached when Fill succeeded. Without a matching row the table is empty but
            ' still has its columns.
            Return Ds.Tables(0)

        End Function
        '------------------------------------------------
        Public Function Select_All(ByVal WH_OutputDocH_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                '----------------------------------
                Dim SqlTxtPart_1 As String = ""
                ' Finds the company's default coding system so that the barcode join can pick that
                ' system's code. If no default exists, the variable stays NULL, the join matches
                ' nothing, and Barcode is NULL.
                SqlTxtPart_1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SqlTxtPart_1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SqlTxtPart_1 &= "FROM CM_CodingSystems CS" & vbCrLf
                SqlTxtPart_1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SqlTxtPart_1 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlTxtPart_1 &= "" & vbCrLf

                '-------------------------
                Dim SqlTxtPart_2 As String = ""
                ' Returns the stored columns plus display names for good and unit, the default
                ' barcode, the technical number, and request document details. Every lookup is a
                ' LEFT JOIN, so a missing reference blanks its column without dropping the line.
                SqlTxtPart_2 &= "SELECT A.*" & vbCrLf
                SqlTxtPart_2 &= ",GC.Barcode" & vbCrLf
                SqlTxtPart_2 &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",GTNH.TechnicalNo" & vbCrLf
                ' Count_DocD is the number of component rows attached to each line, 0 for an
                ' ordinary good.
                SqlTxtPart_2 &= ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SqlTxtPart_2 &= ",RFWH.DocNo AS RFWH_DocNo" & vbCrLf
                SqlTxtPart_2 &= ",RFWD.WH_RequestFromWarehouseH_ID" & vbCrLf
                SqlTxtPart_2 &= "FROM WH_OutputDocD A " & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN WH_RequestFromWarehouseD RFWD ON A.WH_RequestFromWarehouseD_ID = RFWD.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN WH_RequestFromWarehouseH RFWH ON RFWD.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
                SqlTxtPart_2 &= "WHERE (A.WH_OutputDocH_ID = @WH_OutputDocH_ID)" & vbCrLf
                ' Keeps only top-level lines, so component rows never appear among a document's
                ' lines.
                SqlTxtPart_2 &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SqlTxtPart_2 &= "" & vbCrLf

                '-------------------------
                Dim SqlText As String = ""
                ' Dirty reads let this query see rows written by an open transaction on another
                ' connection and keep it from waiting on that transaction's locks.
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= SqlTxtPart_1 & vbCrLf
                SqlText &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the computed and
                ' aliased columns such as Barcode or CM_Good_ID_N.
                SqlText &= "(" & SqlTxtPart_2 & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                ' Appended as raw SQL after WHERE (1=1), so a non-empty Where_ has to begin with
                ' AND or OR. An empty string adds no condition.
                SqlText &= Where_ & vbCrLf
                SqlText &= "" & vbCrLf

                '-------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                With Cmd
                    .Parameters.AddWithValue("@WH_OutputDocH_ID", WH_OutputDocH_ID_)
                    ' The company id drives only the coding-system lookup. Lines themselves are
                    ' selected by header alone.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function
        '------------------------------------------------
        Public Function Select_All_2(ByVal WH_OutputDocD_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                '----------------------------------
                Dim SqlTxtPart_1 As String = ""
                SqlTxtPart_1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SqlTxtPart_1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SqlTxtPart_1 &= "FROM CM_CodingSystems CS" & vbCrLf
                SqlTxtPart_1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SqlTxtPart_1 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlTxtPart_1 &= "" & vbCrLf

                '-------------------------
                Dim SqlTxtPart_2 As String = ""
                ' Same column set as Select_All without the request-document columns. Rows are
                ' selected by parent line instead of header, and there is no top-level filter, so
                ' this returns the component rows of one line.
                SqlTxtPart_2 &= "SELECT A.*" & vbCrLf
                SqlTxtPart_2 &= ",GC.Barcode" & vbCrLf
                SqlTxtPart_2 &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",GTNH.TechnicalNo" & vbCrLf
                SqlTxtPart_2 &= ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SqlTxtPart_2 &= "FROM WH_OutputDocD A " & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                ' Count_DocD is still computed here, although component rows are given no children
                ' by this class.
                SqlTxtPart_2 &= "WHERE (A.WH_OutputDocD_ID = @WH_OutputDocD_ID)" & vbCrLf
                SqlTxtPart_2 &= "" & vbCrLf

                '-------------------------
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= SqlTxtPart_1 & vbCrLf
                SqlText &= "SELECT * FROM " & vbCrLf
                SqlText &= "(" & SqlTxtPart_2 & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                SqlText &= Where_ & vbCrLf
                SqlText &= "" & vbCrLf

                '-------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                With Cmd
                    .Parameters.AddWithValue("@WH_OutputDocD_ID", WH_OutputDocD_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All_2"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All_2"
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function
        '------------------------------------------------
        Public Function Select_All_For_AutoDoc(ByVal WH_OutputDocH_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                '----------------------------------
                Dim SqlTxtPart_1 As String = ""
                SqlTxtPart_1 &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                SqlTxtPart_1 &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                SqlTxtPart_1 &= "FROM CM_CodingSystems CS" & vbCrLf
                SqlTxtPart_1 &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                SqlTxtPart_1 &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlTxtPart_1 &= "" & vbCrLf

                '-------------------------
                Dim SqlTxtPart_2 As String = ""
                ' The SQL text is the same as Select_All's, so both return top-level lines of a
                ' header with the same columns. A change made to one query is not picked up by the
                ' other.
                SqlTxtPart_2 &= "SELECT A.*" & vbCrLf
                SqlTxtPart_2 &= ",GC.Barcode" & vbCrLf
                SqlTxtPart_2 &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SqlTxtPart_2 &= ",GTNH.TechnicalNo" & vbCrLf
                SqlTxtPart_2 &= ",(SELECT COUNT(*) FROM WH_OutputDocD DD WHERE (DD.WH_OutputDocD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SqlTxtPart_2 &= ",RFWH.DocNo AS RFWH_DocNo" & vbCrLf
                SqlTxtPart_2 &= ",RFWD.WH_RequestFromWarehouseH_ID" & vbCrLf
                SqlTxtPart_2 &= "FROM WH_OutputDocD A " & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN WH_RequestFromWarehouseD RFWD ON A.WH_RequestFromWarehouseD_ID = RFWD.RowID" & vbCrLf
                SqlTxtPart_2 &= "LEFT JOIN WH_RequestFromWarehouseH RFWH ON RFWD.WH_RequestFromWarehouseH_ID = RFWH.RowID" & vbCrLf
                SqlTxtPart_2 &= "WHERE (A.WH_OutputDocH_ID = @WH_OutputDocH_ID)" & vbCrLf
                SqlTxtPart_2 &= "AND (A.WH_OutputDocD_ID IS NULL)" & vbCrLf
                SqlTxtPart_2 &= "" & vbCrLf

                '-------------------------
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= SqlTxtPart_1 & vbCrLf
                SqlText &= "SELECT * FROM " & vbCrLf
                SqlText &= "(" & SqlTxtPart_2 & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                SqlText &= Where_ & vbCrLf
                SqlText &= "" & vbCrLf

                '-------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                With Cmd
                    .Parameters.AddWithValue("@WH_OutputDocH_ID", WH_OutputDocH_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All_For_AutoDoc"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All_For_AutoDoc"
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function
        '------------------------------------------------
        Public Function Get_WH_OutputDocH_ID(ByVal RowID_ As Int64) As Int64

            ' -1 is returned both when the row does not exist and when an error occurs. Errors are
            ' recorded in Err_ and not rethrown.
            Dim n As Int64 = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                ' Runs on its own connection outside Transaction_. Dirty reads let it see rows the
                ' caller's transaction has written but not committed.
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT WH_OutputDocH_ID " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing for no row and DBNull for a NULL column.
                ' GetNumericValue maps both to the -1 default.
                n = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_WH_OutputDocH_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_WH_OutputDocH_ID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function Get_Quantity_Claculated(ByVal RowID_ As Int64) As Decimal

            ' Defaults to 0 rather than -1 because the result is added to or removed from stock,
            ' where 0 changes nothing.
            Dim n As Decimal = 0
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT Quantity_Claculated " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' The stored main-unit quantity, which is the amount Insert_2 and Update_2 took
                ' out of stock.
                n = CDec(Validating.GetNumericValue(Cmd.ExecuteScalar, 0))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_Quantity_Claculated"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function Get_TotalPrice_Claculated(ByVal RowID_ As Int64) As Decimal

            ' Returns the calculated total in the main unit, 0 when the row or value is missing or
            ' on error.
            Dim n As Decimal = 0
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT TotalPrice_Claculated " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                n = CDec(Validating.GetNumericValue(Cmd.ExecuteScalar, 0))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function Get_CM_Good_ID(ByVal RowID_ As Int64) As Int64

            ' -1 when the row is missing. Update_2 then sees the good as changed and returns stock
            ' for good -1.
            Dim n As Int64 = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT CM_Good_ID " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                n = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function Get_Count_RowID(ByVal WH_OutputDocH_ID_ As Int64) As Int64

            Dim n As Int64 = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Counts every row of the header, component rows included, unlike Select_All,
                ' which lists only top-level lines. No match gives 0. Only an error gives -1.
                SqlText &= "SELECT COUNT(A.RowID) " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.WH_OutputDocH_ID = @WH_OutputDocH_ID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                ' No CommandTimeout is set here, so the SqlCommand default applies instead of the
                ' 2000 seconds used elsewhere.
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@WH_OutputDocH_ID", WH_OutputDocH_ID_)

                n = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function Get_AutoDocID(ByVal RowID_ As Int64) As Int64

            ' -1 covers a missing row, a NULL AutoDocID, and an error alike.
            Dim n As Int64 = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT AutoDocID " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                n = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_AutoDocID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '-------------------------------------------------
        Public Function IsExist_WH_RequestFromWarehouseD_ID(ByVal WH_RequestFromWarehouseD_ID_ As Int64) As Boolean

            ' False is also the result when the query fails, since the Catch blocks do not change
            ' it.
            IsExist_WH_RequestFromWarehouseD_ID = False

            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT COUNT(*) " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                ' Limited to the current company, so lines of other companies referencing the same
                ' request detail are not counted.
                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText &= "AND (A.WH_RequestFromWarehouseD_ID = @WH_RequestFromWarehouseD_ID) " & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_RequestFromWarehouseD_ID", WH_RequestFromWarehouseD_ID_)

                End With

                ' Any count above zero means at least one output line already references this
                ' request detail.
                Dim Count_ As Int64 = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, 0))

                If Count_ > 0 Then
                    IsExist_WH_RequestFromWarehouseD_ID = True
                Else
                    IsExist_WH_RequestFromWarehouseD_ID = False
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsExist_WH_RequestFromWarehouseD_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsExist_WH_RequestFromWarehouseD_ID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

        End Function
        '-------------------------------------------------
        Public Function Select_By_WH_RequestFromWarehouseD_ID(ByVal WH_RequestFromWarehouseD_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try

                '----------------------------------
                Dim SqlTxtPart_1 As String = ""
                ' No variable declarations are needed here, so this part adds only an empty line.
                SqlTxtPart_1 &= "" & vbCrLf

                '-------------------------
                Dim SqlTxtPart_2 As String = ""
                SqlTxtPart_2 &= "SELECT OPDH.RowID" & vbCrLf
                SqlTxtPart_2 &= ",OPDH.FDate" & vbCrLf
                SqlTxtPart_2 &= ",OPDH.DocNo" & vbCrLf
                SqlTxtPart_2 &= ",A.Quantity" & vbCrLf
                SqlTxtPart_2 &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SqlTxtPart_2 &= "FROM WH_OutputDocD A" & vbCrLf
                ' INNER JOINs drop any line whose header, request detail or unit row is missing.
                ' Each result row carries the header's RowID, date and document number with the
                ' line's entered quantity and unit name.
                SqlTxtPart_2 &= "INNER JOIN WH_OutputDocH OPDH ON A.WH_OutputDocH_ID = OPDH.RowID" & vbCrLf
                SqlTxtPart_2 &= "INNER JOIN WH_RequestFromWarehouseD RFWD ON A.WH_RequestFromWarehouseD_ID = RFWD.RowID" & vbCrLf
                SqlTxtPart_2 &= "INNER JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                ' Unlike IsExist_WH_RequestFromWarehouseD_ID, there is no company filter.
                ' Component rows are excluded only because they are stored with a NULL request
                ' detail.
                SqlTxtPart_2 &= "WHERE (A.WH_RequestFromWarehouseD_ID = @WH_RequestFromWarehouseD_ID)" & vbCrLf
                SqlTxtPart_2 &= "" & vbCrLf

                '-------------------------
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= SqlTxtPart_1 & vbCrLf
                SqlText &= "SELECT * FROM " & vbCrLf
                SqlText &= "(" & SqlTxtPart_2 & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                SqlText &= Where_ & vbCrLf
                SqlText &= "" & vbCrLf

                '-------------------------
                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                Cmd.Parameters.AddWithValue("@WH_RequestFromWarehouseD_ID", WH_RequestFromWarehouseD_ID_)

                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_WH_RequestFromWarehouseD_ID"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_WH_RequestFromWarehouseD_ID"
                Throw
            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)

        End Function
        '-------------------------------------------------
        Public Function Get_RowID(ByVal WH_Fix_OutputDocHType_ID_ As Integer, ByVal AutoDocID_ As Int64, ByVal IsAutomatic_ As Boolean) As Int64

            ' Finds the line created for an automatic document: same company, header type,
            ' AutoDocID and automatic flag. If several lines match, ExecuteScalar yields only the
            ' first. None gives -1.
            Dim n As Int64 = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand

            Try
                Dim SqlText As String = ""
                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText &= "SELECT A.RowID " & vbCrLf
                SqlText &= "FROM WH_OutputDocD A" & vbCrLf
                SqlText &= "INNER JOIN WH_OutputDocH ODH ON A.WH_OutputDocH_ID = ODH.RowID" & vbCrLf
                SqlText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlText &= "AND (ODH.WH_Fix_OutputDocHType_ID = @WH_Fix_OutputDocHType_ID)" & vbCrLf
                SqlText &= "AND (A.AutoDocID = @AutoDocID)" & vbCrLf
                ' A NULL IsAutomatic on the header counts as 0, so such headers match when
                ' IsAutomatic_ is False.
                SqlText &= "AND (ISNULL(ODH.IsAutomatic,0) = @IsAutomatic)" & vbCrLf
                SqlText &= "" & vbCrLf

                Cn.Open()

                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = SqlText

                With Cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@WH_Fix_OutputDocHType_ID", WH_Fix_OutputDocHType_ID_)
                    .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
                    .Parameters.AddWithValue("@IsAutomatic", IsAutomatic_)
                End With

                ' -1 when nothing matches or an error is recorded in Err_.
                n = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1))

            Catch ex As SqlClient.SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowID"
            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return n

        End Function
        '--------------------------------------------------

#End Region

#End Region

    End Class
End Namespace
