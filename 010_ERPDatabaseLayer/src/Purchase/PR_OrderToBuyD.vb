Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace Purchase
    ''' <summary>
    ''' Data access for the PR_OrderToBuyD table. Each row belongs to a header row through
    ''' PR_OrderToBuyH_ID. A row whose PR_OrderToBuyD_ID is NULL is a top-level line. A row whose
    ''' PR_OrderToBuyD_ID holds another row's RowID is a component line generated from that parent.
    ''' Every insert, update and delete here is followed by Update_SummurizeInHeader, so the
    ''' header's SumItemTot and CountDetail track the top-level lines.
    ''' </summary>
    Public Class PR_OrderToBuyD
        ''' <summary>
        ''' Prefix written into ErrRutine so a recorded error names both this class and the failing
        ''' routine.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_OrderToBuyD."

        ''' <summary>
        ''' Passed to SQL_Builder and to Get_RowID_By_UniqueIdentifier, so it must match the
        ''' physical table name.
        ''' </summary>
        Public Const TableName_ As String = "PR_OrderToBuyD"

        ''' <summary>
        ''' These column-name constants serve twice: as field names in the Fields_ arrays given to
        ''' SQL_Builder, and as column indexers when reading DataRows.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PR_OrderToBuyH_ID As String = "PR_OrderToBuyH_ID"
        ''' <summary>
        ''' Self-reference to a parent row in the same table. NULL marks a top-level line; the
        ''' header summary and Select_All both filter on IS NULL, so component rows never count
        ''' toward the header.
        ''' </summary>
        Public Const PR_OrderToBuyD_ID As String = "PR_OrderToBuyD_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        Public Const Quantity As String = "Quantity"
        Public Const UnitPrice As String = "UnitPrice"
        Public Const TotalPrice As String = "TotalPrice"
        Public Const RowDesc As String = "RowDesc"
        ''' <summary>
        ''' Set by the caller on insert so Insert_ can find the RowID of the row it just wrote.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' The write paths (Insert_2, Update_2, Update_SummurizeInHeader, Delete_3) attach this
        ''' transaction and Connection_ to their commands. The Select_ and Get_ methods ignore both
        ''' and open their own connection from PublicVariables.CnString.
        ''' </summary>
        Public Property Transaction As SqlTransaction
            Set(value As SqlTransaction)
                Transaction_ = value
            End Set
            Get
                Return Transaction_
            End Get
        End Property
        Private Transaction_ As SqlTransaction

        ''' <summary>
        ''' Must be the connection that owns Transaction_. SqlCommand refuses to execute on a
        ''' connection with a pending local transaction unless the command carries that transaction.
        ''' </summary>
        Public Property Connection As SqlConnection
            Set(value As SqlConnection)
                Connection_ = value
            End Set
            Get
                Return Connection_
            End Get
        End Property
        Private Connection_ As SqlConnection


        ''' <summary>
        ''' Use this constructor for writes, so every command in one Insert_, Update_ or Delete_
        ''' call runs inside the caller's transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Only the read methods, which build their
        ''' own connections, can work on an instance made this way.
        ''' </summary>
        Public Sub New()

        End Sub

        'Insert سطر
        Public Function Insert_(ByVal PR_OrderToBuyH_ID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal PR_OrderToBuyD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            ' Each Exit Function below therefore returns False. True is set only after the
            ' top-level row and all its component rows are written.
            Insert_ = False

            Try
                ' Writes the top-level line. Passing PR_OrderToBuyD_ID_ as -1 makes Insert_2 store
                ' NULL, which marks the row as top-level.
                If Not Insert_2(PR_OrderToBuyH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, PR_OrderToBuyD_ID_, Quantity_, UnitPrice_, RowDesc_, UniqueIdentifierValue_) Then Exit Function

                ' Insert_2 does not return the new key, so the RowID is recovered through the
                ' unique identifier the caller supplied. It becomes the parent id of any component
                ' rows.
                Dim PR_OrderToBuyD_ID_Component As Int64 = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                'بدست آوردن اینکه کالا فرمولی یا رایج یا سرویس یا مشخصه دار است
                Dim CM_Good_ As New CommodityManagement.CM_Good
                ' A good type of 2 (marked Formula) is expanded into one extra row per entry in
                ' its component list. Goods of any other type produce only the single row.
                If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then 'Formula
                    Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents
                    ' An empty Where_ string means the full component list of the good is read.
                    Dim TableD_ As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                    For RI_D As Integer = 0 To TableD_.Rows.Count - 1
                        ' Each numeric read passes -1 as its fallback, which Insert_2 then
                        ' receives unchanged.
                        Dim CM_Good_ID_Component_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RI_D)("CM_Good_ID_Component"), -1)
                        Dim CM_MeasureUnit_ID_Component_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RI_D)(CM_MeasureUnit_ID), -1)
                        ' ComponentQuantity is the amount of the component needed per one unit of
                        ' the parent good.
                        Dim ComponentQuantity_Component As Decimal = Validating.GetNumericValue(TableD_.Rows(RI_D)("ComponentQuantity"), -1)

                        ' Each component row gets a fresh identifier, because the identifier is
                        ' meant to pick out a single row.
                        Dim UniqueIdentifierValue_Component As String = General.Functions.Get_UniqueIdentifier().ToString
                        ' Scales the component by the ordered quantity. For example, ordering 10
                        ' of a good whose component quantity is 2.5 gives a component row of 25.
                        Dim _Quantity_Component As Decimal = Quantity_ * ComponentQuantity_Component

                        ' Component rows take a technical number of -1 (stored as NULL), a unit
                        ' price of 0 (so a TotalPrice of 0) and an empty description. If one
                        ' insert fails, rows already written stay in the transaction; nothing here
                        ' removes them.
                        If Not Insert_2(PR_OrderToBuyH_ID_, CM_Good_ID_Component_, -1, CM_MeasureUnit_ID_Component_, PR_OrderToBuyD_ID_Component, _Quantity_Component, 0, "", UniqueIdentifierValue_Component) Then Exit Function
                    Next
                End If

                Insert_ = True
            Catch ex As SqlException
                ' Errors are recorded in the shared PublicVariables.Err_ and not rethrown. Callers
                ' see only the False result and must read Err_ for the reason.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Combines the VB Err number with the SqlException error code, separated by a
                    ' slash.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Inserts exactly one row with no formula expansion, then recalculates the header totals.
        ''' Both Insert_ and Update_ use it to write component rows.
        ''' </summary>
        Private Function Insert_2(ByVal PR_OrderToBuyH_ID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal PR_OrderToBuyD_ID_ As Object, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Insert_2 = False
            Dim Cmd_ As New SqlCommand
            Try
                ' -1 is the sentinel for "no value" in the two nullable reference columns and is
                ' turned into a database NULL. The comparison is late-bound because both
                ' parameters are typed Object.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                If PR_OrderToBuyD_ID_ = -1 Then PR_OrderToBuyD_ID_ = DBNull.Value

                ' TotalPrice is stored precomputed and unrounded. For example, a quantity of 3 at
                ' a unit price of 12.50 stores 37.50.
                Dim _TotalPrice As Decimal = Quantity_ * UnitPrice_

                ' Every inserted row is stamped with the company of the current session, not one
                ' supplied by the caller.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID

                ' Fields_ and Values_ are parallel arrays. The column at each index receives the
                ' value at the same index, so any reordering must be applied to both.
                Dim Fields_() As Object = {GN_Company_ID, PR_OrderToBuyH_ID, PR_OrderToBuyD_ID, CM_Good_ID, CM_GoodTechnicalNoH_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice, RowDesc, UniqueIdentifierValue}
                Dim Values_() As Object = {GN_Company_ID_, PR_OrderToBuyH_ID_, PR_OrderToBuyD_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, _TotalPrice, RowDesc_, UniqueIdentifierValue_}

                ' Replaces the SqlCommand created at declaration with the one the builder returns.
                ' That returned command is the one disposed in Finally.
                Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                Cmd_.Connection = Connection_
                ' Binds the insert to the caller's transaction, so a later rollback by the caller
                ' also removes this row.
                Cmd_.Transaction = Transaction_
                Cmd_.CommandTimeout = 300
                Cmd_.ExecuteNonQuery()

                'بروز رسانی جمع ردیف ها در هدار
                If Not Update_SummurizeInHeader(PR_OrderToBuyH_ID_) Then Exit Function

                Insert_2 = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    ' Failures here are recorded under the routine name Insert_, the same name
                    ' used by the public method.
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                Cmd_.Dispose()
            End Try
        End Function

        'update
        Public Function Update_(ByVal RowID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String) As Boolean
            ' False unless the row update and the rebuild of all its component rows both succeed.
            Update_ = False

            Try
                ' Removes the existing component rows before the good or quantity changes. Without
                ' this step, the old components would remain next to the rebuilt ones.
                If Not Delete_2(RowID_) Then Exit Function 'حذف زیر مجموعه های سطر

                ' Rewrites the line itself and refreshes the header. Rows that were not formula
                ' goods simply have no children to delete.
                If Not Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, RowDesc_) Then Exit Function

                'بدست آوردن اینکه کالا فرمولی یا رایج یا سرویس یا مشخصه دار است
                Dim CM_Good_ As New CommodityManagement.CM_Good
                ' The check uses the good id passed in. If a formula good is replaced by a plain
                ' one, its old components are gone and none are added back.
                If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then 'Formula
                    ' The component rows are children of the row being updated, so its own RowID
                    ' becomes their parent id.
                    Dim PR_OrderToBuyD_ID_Component As Int64 = RowID_

                    ' The header id is read from the stored row because Update_ does not receive
                    ' it. If the lookup returns -1, the component rows are written with that
                    ' value.
                    Dim PR_OrderToBuyH_ID_Component As Int64 = Get_PR_OrderToBuyH_ID(RowID_)

                    Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents
                    Dim TableD_ As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                    For RI_D As Integer = 0 To TableD_.Rows.Count - 1
                        Dim CM_Good_ID_Component_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RI_D)("CM_Good_ID_Component"), -1)
                        Dim CM_MeasureUnit_ID_Component_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RI_D)(CM_MeasureUnit_ID), -1)
                        Dim ComponentQuantity_Component As Decimal = Validating.GetNumericValue(TableD_.Rows(RI_D)("ComponentQuantity"), -1)

                        Dim UniqueIdentifierValue_Component As String = General.Functions.Get_UniqueIdentifier().ToString
                        ' Uses the new quantity. For example, changing 10 to 4 with a component
                        ' quantity of 2.5 rebuilds the component row as 10.
                        Dim _Quantity_Component As Decimal = Quantity_ * ComponentQuantity_Component

                        If Not Insert_2(PR_OrderToBuyH_ID_Component, CM_Good_ID_Component_, -1, CM_MeasureUnit_ID_Component_, PR_OrderToBuyD_ID_Component, _Quantity_Component, 0, "", UniqueIdentifierValue_Component) Then Exit Function
                    Next
                End If

                Update_ = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Updates only the editable columns. The header link, parent link, company and unique
        ''' identifier keep the values set at insert time.
        ''' </summary>
        Private Function Update_2(ByVal RowID_ As Int64, ByVal CM_Good_ID_ As Int64, ByVal CM_GoodTechnicalNoH_ID_ As Object, ByVal CM_MeasureUnit_ID_ As Int64, ByVal Quantity_ As Decimal, ByVal UnitPrice_ As Decimal, ByVal RowDesc_ As String) As Boolean
            Update_2 = False
            Dim Cmd_ As New SqlCommand
            Try
                ' Same -1 to NULL sentinel as in Insert_2, applied only to the technical number.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                Dim _TotalPrice As Decimal = Quantity_ * UnitPrice_

                Dim Fields_() As Object = {CM_Good_ID, CM_GoodTechnicalNoH_ID, CM_MeasureUnit_ID, Quantity, UnitPrice, TotalPrice, RowDesc}
                Dim Values_() As Object = {CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, UnitPrice_, _TotalPrice, RowDesc_}
                ' The filter refers to @RowID, which is added to the built command's parameters
                ' just below.
                Cmd_ = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.CommandTimeout = 300
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                Cmd_.ExecuteNonQuery()

                'بروز رسانی جمع ردیف ها در هدار
                Dim PR_OrderToBuyH_ID_ As Int64 = Get_PR_OrderToBuyH_ID(RowID_)
                ' A RowID that matches no row updates nothing and yields -1 here, so the method
                ' returns False rather than refreshing some other header.
                If PR_OrderToBuyH_ID_ = -1 Then Exit Function
                If Not Update_SummurizeInHeader(PR_OrderToBuyH_ID_) Then Exit Function

                Update_2 = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd_.Dispose()
            End Try
        End Function

        'بروز رسانی جمع ردیف ها در هدار
        Public Function Update_SummurizeInHeader(ByVal PR_OrderToBuyH_ID_ As Int64) As Boolean
            ' Recomputes the header's item total and line count from its stored top-level detail
            ' rows. It overwrites the header values rather than adjusting them, so calling it
            ' again gives the same result.
            Update_SummurizeInHeader = False
            Dim Cmd_ As New SqlCommand
            Try
                Dim cmdText_ As String = ""
                cmdText_ &= "DECLARE @CountDetail AS INT = 0" & vbCrLf

                ' The scale of the sum variable follows the money decimal-place setting. With the
                ' setting off, a sum of 37.50 is converted to DECIMAL(19,0) and stored as 38.
                If PublicVariables.AppSettings_.IsDecimalPlaceInMoney Then
                    ' DecimalPlaceInMoney is written directly into the SQL text as the scale of
                    ' the DECIMAL type.
                    cmdText_ &= "DECLARE @SumItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                Else
                    cmdText_ &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                End If
                cmdText_ &= "" & vbCrLf

                ' ISNULL gives a header with no lines a total of 0 instead of NULL. COUNT(*)
                ' likewise gives 0.
                cmdText_ &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
                cmdText_ &= ",@CountDetail = COUNT(*)" & vbCrLf
                cmdText_ &= "FROM dbo.PR_OrderToBuyD A" & vbCrLf
                cmdText_ &= "WHERE (A.PR_OrderToBuyH_ID = @PR_OrderToBuyH_ID)" & vbCrLf
                ' Component rows are left out, so neither their quantities nor their presence
                ' affect SumItemTot or CountDetail.
                cmdText_ &= "AND (A.PR_OrderToBuyD_ID IS NULL)" & vbCrLf
                cmdText_ &= "" & vbCrLf

                ' Runs in the same batch as the SELECT, using the variables it filled, so the read
                ' and the write happen in one round trip inside the caller's transaction.
                cmdText_ &= "UPDATE dbo.PR_OrderToBuyH" & vbCrLf
                cmdText_ &= "SET SumItemTot = @SumItemTot" & vbCrLf
                cmdText_ &= ",CountDetail = @CountDetail" & vbCrLf
                cmdText_ &= "WHERE (RowID = @PR_OrderToBuyH_ID)" & vbCrLf

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.CommandTimeout = 300
                Cmd_.CommandText = cmdText_
                ' A single parameter serves both the detail filter and the header's RowID filter.
                Cmd_.Parameters.AddWithValue("@PR_OrderToBuyH_ID", PR_OrderToBuyH_ID_)
                Cmd_.ExecuteNonQuery()

                Update_SummurizeInHeader = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With
            Finally
                Cmd_.Dispose()
            End Try
        End Function


        'Delete
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            ' Deletes a row together with its component rows. Header totals are refreshed after
            ' each individual delete.
            Delete_ = False

            Try
                ' The row's own RowID is passed as the parent id, so this removes its children
                ' before the row itself.
                If Not Delete_2(RowID_) Then Exit Function 'حذف زیر مجموعه های مرتبط

                ' Runs after the children are gone, so no component row is left pointing at a
                ' missing parent.
                If Not Delete_3(RowID_) Then Exit Function

                Delete_ = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Deletes every row whose PR_OrderToBuyD_ID equals the given id, one level deep. Component
        ''' rows are never expanded further by Insert_2, so no deeper level is created.
        ''' </summary>
        Private Function Delete_2(ByVal PR_OrderToBuyD_ID_ As Int64) As Boolean
            Delete_2 = False

            Try
                ' Reads the children on a separate connection at READ UNCOMMITTED. That lets it
                ' see component rows written earlier in the caller's still-open transaction.
                Dim TableD_ As DataTable = Select_All_2(PR_OrderToBuyD_ID_, "")
                For RowI_ As Integer = 0 To TableD_.Rows.Count - 1
                    Dim RowID_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RowI_)(RowID), -1)
                    ' Stops at the first failed delete and returns False. Children removed before
                    ' that point stay deleted within the transaction.
                    If Not Delete_3(RowID_) Then Exit Function
                Next

                Delete_2 = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_2"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_2"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Deletes one row by RowID and then refreshes its header.
        ''' </summary>
        Private Function Delete_3(ByVal RowID_ As Int64) As Boolean
            Delete_3 = False
            Dim Cmd_ As New SqlCommand
            Try
                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Cmd_ = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_
                Cmd_.CommandTimeout = 300

                ' The header id must be read before the delete, because afterwards the row no
                ' longer exists to look it up.
                Dim PR_OrderToBuyH_ID_ As Int64 = Get_PR_OrderToBuyH_ID(RowID_)
                ' A missing row or a failed lookup returns False before anything is deleted.
                If PR_OrderToBuyH_ID_ = -1 Then Exit Function

                Cmd_.ExecuteNonQuery()

                'بروز رسانی جمع ردیف ها در هدار
                If Not Update_SummurizeInHeader(PR_OrderToBuyH_ID_) Then Exit Function

                Delete_3 = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_3"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_3"
                End With
            Finally
                Cmd_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Clears all lines under one header. Select_All returns only top-level rows, and Delete_
        ''' removes each row's component children itself.
        ''' </summary>
        Public Function Delete_4(ByVal PR_OrderToBuyH_ID_ As Int64) As Boolean
            Delete_4 = False

            Try
                Dim TableD_ As DataTable = Select_All(PR_OrderToBuyH_ID_, "")
                For RowI_ As Integer = 0 To TableD_.Rows.Count - 1
                    Dim RowID_ As Int64 = Validating.GetNumericValue(TableD_.Rows(RowI_)(RowID), -1)
                    ' Stops at the first failure. Rows already deleted are not restored here.
                    If Not Delete_(RowID_) Then Exit Function
                Next

                Delete_4 = True
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_4"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_4"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Reads one raw row by RowID on its own connection, outside any transaction. Unlike the
        ''' write methods, it records the error and then rethrows.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim DataSet_ As New DataSet
            Dim SqlDataAdapter_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Cn_.Open()

                Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd_.Connection = Cn_
                ' A command timeout of 2000 seconds, much longer than the 300 used by the write
                ' commands.
                Cmd_.CommandTimeout = 2000
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                SqlDataAdapter_.SelectCommand = Cmd_
                SqlDataAdapter_.Fill(DataSet_)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                SqlDataAdapter_.Dispose()
                ' The connection is closed only if Open succeeded.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' Not reached after an exception, since both catch blocks rethrow. On success, the
            ' single result set is the table returned.
            Return DataSet_.Tables(0)

        End Function

        'Select
        Public Function Select_All(ByVal PR_OrderToBuyH_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet
            Dim SqlDataAdapter_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Get_CM_CodingSystems_ID_ As String = ""
                ' Finds the current company's default coding system, whose codes supply the
                ' Barcode column. If none exists, the variable stays NULL, the barcode join
                ' matches nothing, and Barcode is NULL.
                Get_CM_CodingSystems_ID_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "FROM CM_CodingSystems CS" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "" & vbCrLf

                Dim SelectCommand_ As String = ""
                SelectCommand_ &= "SELECT A.*" & vbCrLf
                SelectCommand_ &= ",GC.Barcode" & vbCrLf
                SelectCommand_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SelectCommand_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SelectCommand_ &= ",GTNH.TechnicalNo" & vbCrLf
                ' Count_DocD is the number of component rows generated from each line. It is 0 for
                ' lines whose good is not expanded.
                SelectCommand_ &= ",(SELECT COUNT(*) FROM PR_OrderToBuyD DD WHERE (DD.PR_OrderToBuyD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SelectCommand_ &= "FROM PR_OrderToBuyD A " & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                SelectCommand_ &= "WHERE (A.PR_OrderToBuyH_ID = @PR_OrderToBuyH_ID)" & vbCrLf
                SelectCommand_ &= "AND (A.PR_OrderToBuyD_ID IS NULL)" & vbCrLf
                SelectCommand_ &= "" & vbCrLf

                Dim cmdText_ As String = ""
                ' Reads without shared locks, so the result can include rows from transactions
                ' that have not committed yet.
                cmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                cmdText_ &= Get_CM_CodingSystems_ID_ & vbCrLf
                cmdText_ &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as derived table Q, so Where_ can filter on computed
                ' columns such as CM_Good_ID_N or Count_DocD.
                cmdText_ &= "(" & SelectCommand_ & ")Q" & vbCrLf
                cmdText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start
                ' with AND. For example, "AND Count_DocD > 0".
                cmdText_ &= Where_ & vbCrLf
                cmdText_ &= "" & vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = cmdText_
                With Cmd_
                    .Parameters.AddWithValue("@PR_OrderToBuyH_ID", PR_OrderToBuyH_ID_)
                    ' Supplies @GN_Company_ID to the coding-system lookup only. The detail rows
                    ' themselves are filtered by header alone.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                SqlDataAdapter_.SelectCommand = Cmd_
                SqlDataAdapter_.Fill(DataSet_)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                SqlDataAdapter_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' The DECLARE and variable-assigning SELECT produce no result sets, so the first table
            ' is the final query's result.
            Return DataSet_.Tables(0)

        End Function

        ''' <summary>
        ''' Same columns and Where_ handling as Select_All, but returns the component rows of one
        ''' parent row instead of a header's top-level lines.
        ''' </summary>
        Public Function Select_All_2(ByVal PR_OrderToBuyD_ID_ As Int64, ByVal Where_ As String) As DataTable
            Dim DataSet_ As New DataSet
            Dim SqlDataAdapter_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Get_CM_CodingSystems_ID_ As String = ""
                Get_CM_CodingSystems_ID_ &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "FROM CM_CodingSystems CS" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "WHERE (CS.IsDefault = 1)" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Get_CM_CodingSystems_ID_ &= "" & vbCrLf

                Dim SelectCommand_ As String = ""
                SelectCommand_ &= "SELECT A.*" & vbCrLf
                SelectCommand_ &= ",GC.Barcode" & vbCrLf
                SelectCommand_ &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
                SelectCommand_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                SelectCommand_ &= ",GTNH.TechnicalNo" & vbCrLf
                SelectCommand_ &= ",(SELECT COUNT(*) FROM PR_OrderToBuyD DD WHERE (DD.PR_OrderToBuyD_ID = A.RowID)) AS Count_DocD" & vbCrLf
                SelectCommand_ &= "FROM PR_OrderToBuyD A " & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                SelectCommand_ &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
                ' There is no IS NULL or header filter here; the parent id alone selects the rows.
                SelectCommand_ &= "WHERE (A.PR_OrderToBuyD_ID = @PR_OrderToBuyD_ID)" & vbCrLf
                SelectCommand_ &= "" & vbCrLf

                Dim cmdText_ As String = ""
                cmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                cmdText_ &= Get_CM_CodingSystems_ID_ & vbCrLf
                cmdText_ &= "SELECT * FROM " & vbCrLf
                cmdText_ &= "(" & SelectCommand_ & ")Q" & vbCrLf
                cmdText_ &= "WHERE (1=1) " & vbCrLf
                cmdText_ &= Where_ & vbCrLf
                cmdText_ &= "" & vbCrLf

                Cn_.Open()
                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = cmdText_
                With Cmd_
                    .Parameters.AddWithValue("@PR_OrderToBuyD_ID", PR_OrderToBuyD_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With
                SqlDataAdapter_.SelectCommand = Cmd_
                SqlDataAdapter_.Fill(DataSet_)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                SqlDataAdapter_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return DataSet_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the header id of a detail row, or -1 when the row does not exist or the query
        ''' fails. Errors are recorded in Err_ but not rethrown, so -1 is the only failure signal.
        ''' </summary>
        Public Function Get_PR_OrderToBuyH_ID(ByVal RowID_ As Int64) As Int64
            Get_PR_OrderToBuyH_ID = -1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim cmdText_ As String = ""

                cmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                cmdText_ &= "SELECT PR_OrderToBuyH_ID " & vbCrLf
                cmdText_ &= "FROM PR_OrderToBuyD A" & vbCrLf
                cmdText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                cmdText_ &= "" & vbCrLf

                Cn_.Open()
                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = cmdText_
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing when no row matches, and the fallback argument
                ' turns that into -1.
                Get_PR_OrderToBuyH_ID = Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_PR_OrderToBuyH_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_PR_OrderToBuyH_ID"
                End With
            Finally
                ' The command is dropped by setting it to Nothing. Only the connection is
                ' explicitly closed.
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Returns the good id of a detail row, with the same -1 result on a missing row or error
        ''' as Get_PR_OrderToBuyH_ID.
        ''' </summary>
        Public Function Get_CM_Good_ID(ByVal RowID_ As Int64) As Int64
            Get_CM_Good_ID = -1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim cmdText_ As String = ""

                cmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                cmdText_ &= "SELECT CM_Good_ID " & vbCrLf
                cmdText_ &= "FROM PR_OrderToBuyD A" & vbCrLf
                cmdText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                cmdText_ &= "" & vbCrLf

                Cn_.Open()
                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = cmdText_
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Get_CM_Good_ID = Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
                End With
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Counts every detail row of a header, including component rows, which CountDetail
        ''' excludes. For example, one plain line plus one formula line with 3 components gives 5
        ''' here but a CountDetail of 2.
        ''' </summary>
        Public Function Get_Count_RowID(ByVal PR_OrderToBuyH_ID_ As Int64) As Int64
            Get_Count_RowID = -1

            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim cmdText_ As String = ""

                cmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                cmdText_ &= "SELECT COUNT(A.RowID) " & vbCrLf
                cmdText_ &= "FROM PR_OrderToBuyD A" & vbCrLf
                cmdText_ &= "WHERE (A.PR_OrderToBuyH_ID = @PR_OrderToBuyH_ID)" & vbCrLf
                cmdText_ &= "" & vbCrLf

                Cn_.Open()
                Cmd_.Connection = Cn_
                ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies.
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = cmdText_
                Cmd_.Parameters.AddWithValue("@PR_OrderToBuyH_ID", PR_OrderToBuyH_ID_)

                ' COUNT returns 0 for a header with no rows. -1 therefore means the query failed,
                ' not that the header is empty.
                Get_Count_RowID = Validating.GetNumericValue(Cmd_.ExecuteScalar, -1)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                Cmd_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

    End Class
End Namespace
