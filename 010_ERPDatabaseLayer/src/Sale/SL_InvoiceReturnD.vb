Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace Sale
''' <summary>
''' Reads and writes detail rows of table SL_InvoiceReturnD, each tied to a header row in
''' SL_InvoiceReturnH. Write methods run on the Connection_ and Transaction_ the caller supplies.
''' After each row change they recompute the header's totals through Update_SummurizeInHeader. Read
''' and Get methods open their own short-lived connections from PublicVariables.CnString. A row
''' whose good has type value 2 gets child rows, one per component, whose SL_InvoiceReturnD_ID holds
''' the parent row's RowID. Top-level rows keep that column NULL.
''' </summary>
Public Class SL_InvoiceReturnD
    ''' <summary>
    ''' Prefix joined to a method name and stored in ErrRutine, so an entry in PublicVariables.Err_
    ''' shows which routine failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.SL_InvoiceReturnD."
    Public Const TableName_ As String = "SL_InvoiceReturnD"

    ''' <summary>
    ''' Column names of SL_InvoiceReturnD. They serve as parameter names in the insert and update
    ''' arrays and as indexes into returned DataRows, so renaming a column means changing its
    ''' constant here.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_InvoiceReturnH_ID As String = "SL_InvoiceReturnH_ID"
    Public Const SL_InvoiceReturnD_ID As String = "SL_InvoiceReturnD_ID"
    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
    Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount"
    Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax"
    Public Const DiscountPercent As String = "DiscountPercent"
    Public Const DiscountTot As String = "DiscountTot"
    Public Const TaxPercent As String = "TaxPercent"
    Public Const TaxTot As String = "TaxTot"
    Public Const Quantity As String = "Quantity"
    Public Const UnitPrice As String = "UnitPrice"
    Public Const TotalPrice As String = "TotalPrice"
    Public Const PayableTot As String = "PayableTot"
    Public Const TotalPriceAfterDiscount As String = "TotalPriceAfterDiscount"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Transaction and connection that every insert, update and delete command is bound to. Both
    ''' must be set before any write method runs. If the connection is Nothing, ExecuteNonQuery
    ''' throws, which is caught and turned into a False result.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Use this constructor for writes. Nested warehouse objects created in Insert_ receive the
    ''' same pair, so all their writes join one transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing. This is enough for the Select and Get
    ''' methods, which build their own connections, but not for the write methods.
    ''' </summary>
    Public Sub New()
    End Sub

#Region " Insert "

    ''' <summary>
    ''' Inserts one detail line and the rows that depend on it. First it writes the line itself
    ''' through Insert_2, which also refreshes the header. Next it finds the new row's RowID, and
    ''' adds a matching line to the warehouse input document if one exists for the header. Last, for
    ''' a good of type 2, it adds one zero-priced child row per component. Returns False at the
    ''' first step that fails, leaving the error in PublicVariables.Err_. Steps already run are not
    ''' undone here; that depends on the caller rolling back Transaction_.
    ''' </summary>
    Public Function Insert_(ByVal SL_InvoiceReturnH_ID_ As Int64 _
                       , ByVal CM_Good_ID_ As Int64 _
                       , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                       , ByVal CM_MeasureUnit_ID_ As Int64 _
                       , ByVal SL_InvoiceReturnD_ID_ As Object _
                       , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer _
                       , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer _
                       , ByVal DiscountPercent_ As Decimal _
                       , ByVal DiscountTot_ As Decimal _
                       , ByVal TaxPercent_ As Decimal _
                       , ByVal TaxTot_ As Decimal _
                       , ByVal Quantity_ As Decimal _
                       , ByVal UnitPrice_ As Decimal _
                       , ByVal RowDesc_ As String _
                       , ByVal UniqueIdentifierValue_ As String _
                       ) As Boolean

        ' Start as False so that every Exit Function and every caught exception reports failure.
        ' Only the last line of the Try sets True.
        Insert_ = False

        Try

            ' The caller's SL_InvoiceReturnD_ID_ passes straight through. Giving -1 makes Insert_2
            ' store NULL, which marks the row as top-level so the header sums and Select_All
            ' include it.
            If Insert_2(SL_InvoiceReturnH_ID_ _
                , CM_Good_ID_ _
                , CM_GoodTechnicalNoH_ID_ _
                , CM_MeasureUnit_ID_ _
                , SL_InvoiceReturnD_ID_ _
                , SL_Fix_PercentOrPrice_ID_Discount_ _
                , SL_Fix_PercentOrPrice_ID_Tax_ _
                , DiscountPercent_ _
                , DiscountTot_ _
                , TaxPercent_ _
                , TaxTot_ _
                , Quantity_ _
                , UnitPrice_ _
                , RowDesc_ _
                , UniqueIdentifierValue_ _
                ) = False Then Exit Function

            ' The caller supplies the unique identifier, so the RowID the database assigned to the
            ' just-inserted row is found again through that value. Child rows and the warehouse
            ' line use this RowID to point back to it.
            Dim SL_InvoiceReturnD_ID_value As Int64 = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            Dim WH_InputDocH_ As New Warehouse.WH_InputDocH(Transaction_, Connection_)
            ' Looks up a warehouse input document header, passing 10 and this return's header ID.
            ' A result of -1 is taken to mean no such document, and the warehouse step is skipped.
            Dim WH_InputDocH_ID_ As Int64 = WH_InputDocH_.Get_RowID(10, SL_InvoiceReturnH_ID_, True)

            If WH_InputDocH_ID_ <> -1 Then
                ' The warehouse detail row gets a fresh identifier of its own. Reusing the
                ' caller's value would tie two different tables' rows to the same identifier.
                Dim UniqueIdentifierValue As String = General.Functions.Get_UniqueIdentifier().ToString()
                Dim WH_InputDocD_ As New Warehouse.WH_InputDocD(Transaction_, Connection_)
                ' Copies good, technical number, measure unit, quantity and unit price into the
                ' warehouse detail row. The RowID of the new invoice-return line is passed as a
                ' reference, so the warehouse row can be traced back to it.
                If WH_InputDocD_.Insert_(WH_InputDocH_ID_ _
                    , CM_Good_ID_ _
                    , CM_GoodTechnicalNoH_ID_ _
                    , CM_MeasureUnit_ID_ _
                    , -1 _
                    , Quantity_ _
                    , UnitPrice_ _
                    , SL_InvoiceReturnD_ID_value _
                    , "" _
                    , UniqueIdentifierValue _
                    ) = False Then Exit Function
            End If

            Dim Obj_CM_Good As New CommodityManagement.CM_Good
            ' Goods with type value 2 are expanded from their CM_GoodComponents list. Any other
            ' value leaves the line without child rows.
            If Obj_CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then
                Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents
                ' An empty Where_ string applies no extra filter, so every component listed for
                ' the good is read. An empty table simply skips the loop.
                Dim dt_CM_GoodComponents As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                For i As Int32 = 0 To dt_CM_GoodComponents.Rows.Count - 1
                    ' -1 is the fallback given to GetNumericValue for each component cell, for the
                    ' component good, its measure unit and its quantity alike.
                    Dim CM_Good_ID_Component As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)("ComponentQuantity"), -1)
                    Dim UniqueIdentifierValue_Component As String = General.Functions.Get_UniqueIdentifier().ToString()
                    ' Child quantity is the returned quantity scaled by the per-unit component
                    ' quantity. For example, 3 returned units of a good that uses 4 of a component
                    ' give 12.
                    Dim Quantity_Final As Decimal = Quantity_ * ComponentQuantity

                    ' Each child row points to the parent RowID and has both percent-or-price
                    ' fields set to 2. Every percent, total and unit price is zero, so its
                    ' TotalPrice, TotalPriceAfterDiscount and PayableTot all come out 0. Each
                    ' Insert_2 call refreshes the header again. Because the header sums filter on
                    ' SL_InvoiceReturnD_ID IS NULL, children never add to the money totals or to
                    ' CountDetail.
                    If Insert_2(SL_InvoiceReturnH_ID_ _
                        , CM_Good_ID_Component _
                        , -1 _
                        , CM_MeasureUnit_ID_Component _
                        , SL_InvoiceReturnD_ID_value _
                        , 2 _
                        , 2 _
                        , 0 _
                        , 0 _
                        , 0 _
                        , 0 _
                        , Quantity_Final _
                        , 0 _
                        , "" _
                        , UniqueIdentifierValue_Component _
                        ) = False Then Exit Function
                Next
            End If


            ' Reached only when the line, any warehouse line and every component row were all
            ' written.
            Insert_ = True

        Catch ex As SqlException
            ' Failures are recorded in the shared PublicVariables.Err_ object instead of being
            ' rethrown. Callers must check the Boolean result and then read Err_ for the message.
            ' For SQL errors the number combines VB's Err.Number with the SqlException ErrorCode.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Writes a single SL_InvoiceReturnD row with totals derived from quantity, price, discount and
    ''' tax, then recomputes the header. Both Insert_ and Update_ use it, for lines and for
    ''' component rows. A value of -1 in either nullable ID argument is stored as NULL.
    ''' </summary>
    Private Function Insert_2(ByVal SL_InvoiceReturnH_ID_ As Int64 _
                        , ByVal CM_Good_ID_ As Int64 _
                        , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                        , ByVal CM_MeasureUnit_ID_ As Int64 _
                        , ByVal SL_InvoiceReturnD_ID_ As Object _
                        , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer _
                        , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer _
                        , ByVal DiscountPercent_ As Decimal _
                        , ByVal DiscountTot_ As Decimal _
                        , ByVal TaxPercent_ As Decimal _
                        , ByVal TaxTot_ As Decimal _
                        , ByVal Quantity_ As Decimal _
                        , ByVal UnitPrice_ As Decimal _
                        , ByVal RowDesc_ As String _
                        , ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean

        Insert_2 = False

        ' Created before the Try so the Finally block can always dispose it. It is replaced by the
        ' command SQL_Builder returns, and that command is the one disposed.
        Dim cmd As New SqlCommand

        Try

            ' -1 is the caller's way of saying there is no technical number, and it becomes DBNull
            ' so the column is stored as NULL.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            ' NULL here marks a top-level line. A child component row instead carries its parent's
            ' RowID, which keeps it out of the header sums and out of Select_All.
            If SL_InvoiceReturnD_ID_ = -1 Then SL_InvoiceReturnD_ID_ = DBNull.Value

            ' Example: Quantity_ 5 and UnitPrice_ 20 give TotalPrice_ 100. DiscountTot_ 10 gives
            ' TotalPriceAfterDiscount_ 90. With TaxTot_ 9, PayableTot_ = (100 + 9) - 10 = 99. The
            ' discount and tax totals come in from the caller; the percent arguments are only
            ' stored, never used in these sums.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_
            ' Company comes from the current session's company, not from an argument, so rows are
            ' always stamped with whichever company is active when the call is made.
            Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID

            ' Names and values are paired by position by the command builder. A column added or
            ' removed here must be changed in Params_Value at the same index, or values land in
            ' the wrong columns.
            Dim Params_Name() As Object = {GN_Company_ID _
                         , SL_InvoiceReturnH_ID _
                         , SL_InvoiceReturnD_ID _
                         , CM_Good_ID _
                         , CM_GoodTechnicalNoH_ID _
                         , CM_MeasureUnit_ID _
                         , SL_Fix_PercentOrPrice_ID_Discount _
                         , SL_Fix_PercentOrPrice_ID_Tax _
                         , DiscountPercent _
                         , DiscountTot _
                         , TaxPercent _
                         , TaxTot _
                         , Quantity _
                         , UnitPrice _
                         , TotalPrice _
                         , TotalPriceAfterDiscount _
                         , PayableTot _
                         , RowDesc _
                         , UniqueIdentifierValue _
                         }

            Dim Params_Value() As Object = {GN_Company_ID_ _
                     , SL_InvoiceReturnH_ID_ _
                     , SL_InvoiceReturnD_ID_ _
                     , CM_Good_ID_ _
                     , CM_GoodTechnicalNoH_ID_ _
                     , CM_MeasureUnit_ID_ _
                     , SL_Fix_PercentOrPrice_ID_Discount_ _
                     , SL_Fix_PercentOrPrice_ID_Tax_ _
                     , DiscountPercent_ _
                     , DiscountTot_ _
                     , TaxPercent_ _
                     , TaxTot_ _
                     , Quantity_ _
                     , UnitPrice_ _
                     , TotalPrice_ _
                     , TotalPriceAfterDiscount_ _
                     , PayableTot_ _
                     , RowDesc_ _
                     , UniqueIdentifierValue_ _
                     }

            ' The builder produces an INSERT for TableName_ from the two arrays. The command only
            ' gets the class's connection and transaction afterwards, so it runs inside the
            ' caller's transaction.
            cmd = SQL_Builder.Build_Insert_Command(TableName_ _
                                , Params_Name, Params_Value)
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300
            ' Must run before the header refresh, since Update_SummurizeInHeader sums the detail
            ' rows that exist at that moment.
            cmd.ExecuteNonQuery()

            ' Header totals are refreshed after every single row write. Inserting a line with n
            ' components therefore recomputes the header n + 1 times.
            If Update_SummurizeInHeader(SL_InvoiceReturnH_ID_) = False Then Exit Function

            Insert_2 = True
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Disposes whichever command was last assigned to cmd, whether the method succeeded or
            ' failed.
            cmd.Dispose()
        End Try


    End Function

#End Region

#Region " Update "

    ''' <summary>
    ''' Changes an existing line and rebuilds its component rows. The steps are: delete the old
    ''' children, update the row itself, then add new children if the updated good has type 2. The
    ''' deletion comes first so old components never survive next to new ones. Changing a line to a
    ''' good of another type therefore leaves it with no children. Unique identifier, header and
    ''' company are not changed.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                        , ByVal CM_Good_ID_ As Int64 _
                        , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                        , ByVal CM_MeasureUnit_ID_ As Int64 _
                        , ByVal Quantity_ As Decimal _
                        , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer _
                        , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer _
                        , ByVal DiscountPercent_ As Decimal _
                        , ByVal DiscountTot_ As Decimal _
                        , ByVal TaxPercent_ As Decimal _
                        , ByVal TaxTot_ As Decimal _
                        , ByVal UnitPrice_ As Decimal _
                        , ByVal RowDesc_ As String _
                        ) As Boolean

        Update_ = False

        Try

            ' Removes the old component rows of this line. It does not touch the line itself, and
            ' a line with no children passes through with nothing deleted.
            If Delete_2(RowID_) = False Then Exit Function

            ' Updates the line's own columns and refreshes the header. If this fails, the children
            ' already deleted above are not restored here.
            If Update_2(RowID_ _
                , CM_Good_ID_ _
                , CM_GoodTechnicalNoH_ID_ _
                , CM_MeasureUnit_ID_ _
                , Quantity_ _
                , SL_Fix_PercentOrPrice_ID_Discount_ _
                , SL_Fix_PercentOrPrice_ID_Tax_ _
                , DiscountPercent_ _
                , DiscountTot_ _
                , TaxPercent_ _
                , TaxTot_ _
                , UnitPrice_ _
                , RowDesc_ _
                ) = False Then Exit Function

            Dim Obj_CM_Good As New CommodityManagement.CM_Good
            ' The check uses the new CM_Good_ID_, so children are built from the good the line
            ' holds after the update.
            If Obj_CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then
                Dim SL_InvoiceReturnD_ID_ As Int64 = RowID_
                ' Child rows need the header ID, which Update_ does not receive as an argument. It
                ' is read back from the stored row, and -1 means the lookup found no row or
                ' failed, so the method stops with False.
                Dim SL_InvoiceReturnH_ID_ As Int64 = Get_SL_InvoiceReturnH_ID(RowID_)
                If SL_InvoiceReturnH_ID_ = -1 Then Exit Function

                Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents
                Dim dt_CM_GoodComponents As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                For i As Int32 = 0 To dt_CM_GoodComponents.Rows.Count - 1
                    Dim CM_Good_ID_Component As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_CM_GoodComponents.Rows(i)("ComponentQuantity"), -1)
                    Dim UniqueIdentifierValue_Component As String = General.Functions.Get_UniqueIdentifier().ToString()
                    ' Same scaling as in Insert_, using the updated quantity. For example,
                    ' Quantity_ 2 with ComponentQuantity 1.5 gives 3.
                    Dim Quantity_Final As Decimal = Quantity_ * ComponentQuantity

                    ' Children reference RowID_ directly, because the line keeps its RowID across
                    ' an update.
                    If Insert_2(SL_InvoiceReturnH_ID_ _
                        , CM_Good_ID_Component _
                        , -1 _
                        , CM_MeasureUnit_ID_Component _
                        , SL_InvoiceReturnD_ID_ _
                        , 2 _
                        , 2 _
                        , 0 _
                        , 0 _
                        , 0 _
                        , 0 _
                        , Quantity_Final _
                        , 0 _
                        , "" _
                        , UniqueIdentifierValue_Component _
                        ) = False Then Exit Function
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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the editable columns of the row with this RowID and recomputes TotalPrice,
    ''' TotalPriceAfterDiscount and PayableTot the same way Insert_2 does. Header, parent reference,
    ''' company and unique identifier are left as stored.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Int64 _
                    , ByVal CM_Good_ID_ As Int64 _
                    , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                    , ByVal CM_MeasureUnit_ID_ As Int64 _
                    , ByVal Quantity_ As Decimal _
                    , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer _
                    , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer _
                    , ByVal DiscountPercent_ As Decimal _
                    , ByVal DiscountTot_ As Decimal _
                    , ByVal TaxPercent_ As Decimal _
                    , ByVal TaxTot_ As Decimal _
                    , ByVal UnitPrice_ As Decimal _
                    , ByVal RowDesc_ As String _
                    ) As Boolean

        Update_2 = False

        Dim cmd As New SqlCommand

        Try

            ' Same -1-to-NULL rule as in Insert_2. There is no SL_InvoiceReturnD_ID handling here,
            ' because the parent reference is not among the updated columns.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            ' Example: Quantity_ 4, UnitPrice_ 25 and DiscountTot_ 5 give TotalPrice_ 100 and
            ' TotalPriceAfterDiscount_ 95. With TaxTot_ 0, PayableTot_ is 95.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_

            ' Positional pairing with Params_Value applies here as in Insert_2.
            Dim Params_Name() As Object = {CM_Good_ID _
                         , CM_GoodTechnicalNoH_ID _
                         , CM_MeasureUnit_ID _
                         , SL_Fix_PercentOrPrice_ID_Discount _
                         , SL_Fix_PercentOrPrice_ID_Tax _
                         , DiscountPercent _
                         , DiscountTot _
                         , TaxPercent _
                         , TaxTot _
                         , Quantity _
                         , UnitPrice _
                         , TotalPrice _
                         , TotalPriceAfterDiscount _
                         , PayableTot _
                         , RowDesc _
                         }

            Dim Params_Value() As Object = {CM_Good_ID_ _
                         , CM_GoodTechnicalNoH_ID_ _
                         , CM_MeasureUnit_ID_ _
                         , SL_Fix_PercentOrPrice_ID_Discount_ _
                         , SL_Fix_PercentOrPrice_ID_Tax_ _
                         , DiscountPercent_ _
                         , DiscountTot_ _
                         , TaxPercent_ _
                         , TaxTot_ _
                         , Quantity_ _
                         , UnitPrice_ _
                         , TotalPrice_ _
                         , TotalPriceAfterDiscount_ _
                         , PayableTot_ _
                         , RowDesc_ _
                         }

            ' The WHERE text names @RowID, which the builder does not supply. The parameter is
            ' added separately below.
            cmd = SQL_Builder.Build_Update_Command(TableName_, Params_Name, Params_Value _
                             , "(RowID = @RowID)")
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300
            ' Without this parameter the command would fail, since the WHERE clause refers to
            ' @RowID.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            ' The header ID is read back from the row just updated. The lookup runs on its own
            ' connection with READ UNCOMMITTED, so it can see this row even while Transaction_ is
            ' still open. If it returns -1, the header refresh is skipped and the method returns
            ' False.
            Dim SL_InvoiceReturnH_ID_ As Int64 = Get_SL_InvoiceReturnH_ID(RowID_)
            If SL_InvoiceReturnH_ID_ = -1 Then Exit Function
            If Update_SummurizeInHeader(SL_InvoiceReturnH_ID_) = False Then Exit Function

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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            cmd.Dispose()
        End Try

    End Function

#End Region

#Region " Update_SummurizeInHeader_ "

    ''' <summary>
    ''' Recomputes one SL_InvoiceReturnH row's totals in a single batch on the caller's transaction.
    ''' The batch sums top-level detail lines, and sets the header discount and tax when they are
    ''' percent-based. It also refreshes percent-based increase and decrease rows, then writes the
    ''' sums, the payable total and the top-level line count. Every insert, update and delete in
    ''' this class calls it, after changing a row.
    ''' </summary>
    Public Function Update_SummurizeInHeader( _
                ByVal SL_InvoiceReturnH_ID_ As Int64 _
            ) As Boolean

        Update_SummurizeInHeader = False

        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim CmdText As String = ""
            ' CountDetail starts at 0. A header with no top-level lines ends with zero sums and a
            ' count of 0.
            CmdText += "DECLARE @CountDetail AS INT = 0" & ControlChars.CrLf
            ' The money variables get the configured number of decimal places, so intermediate
            ' results in the batch are rounded to that scale. Otherwise they are whole numbers
            ' with scale 0, so for example 12.60 would be held as 13.
            If PublicVariables.AppSettings_.IsDecimalPlaceInMoney = True Then
                CmdText += "DECLARE @SumItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumDiscountItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumTaxItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @PayableTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @DiscountTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
                CmdText += "DECLARE @TaxTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.CrLf
            Else
                CmdText += "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
                CmdText += "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & ControlChars.CrLf
            End If
            CmdText += "DECLARE @SL_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & ControlChars.CrLf
            CmdText += "DECLARE @SL_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & ControlChars.CrLf
            CmdText += "DECLARE @DiscountPercent_H AS FLOAT" & ControlChars.CrLf
            CmdText += "DECLARE @TaxPercent_H AS FLOAT" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Sums TotalPrice, meaning before discount, plus line discounts and line taxes. ISNULL
            ' turns the NULL that SUM returns for no rows into 0.
            CmdText += "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & ControlChars.CrLf
            CmdText += ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & ControlChars.CrLf
            CmdText += ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & ControlChars.CrLf
            CmdText += ",@CountDetail = COUNT(*)" & ControlChars.CrLf
            CmdText += "FROM dbo.SL_InvoiceReturnD A" & ControlChars.CrLf
            CmdText += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            ' Only top-level lines count. Component rows carry a parent ID and are left out of
            ' every sum and of CountDetail.
            CmdText += "AND (A.SL_InvoiceReturnD_ID IS NULL)" & ControlChars.CrLf

            CmdText += "" & ControlChars.CrLf
            ' Reads the header's discount and tax modes and percents, with NULL modes treated as 2
            ' and NULL percents as 0. If the header row does not exist, the variables stay NULL,
            ' so neither IF block below runs and the final UPDATE matches no row.
            CmdText += "SELECT @SL_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Discount,2)" & ControlChars.CrLf
            CmdText += ",@SL_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Tax,2)" & ControlChars.CrLf
            CmdText += ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & ControlChars.CrLf
            CmdText += ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnH A" & ControlChars.CrLf
            CmdText += "WHERE (A.RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Header discount is recomputed only in mode 1. Example: DiscountPercent 5 on
            ' SumItemTot 2000 gives 100. In any other mode the stored DiscountTot is kept as
            ' entered.
            CmdText += "IF @SL_Fix_PercentOrPrice_ID_Discount_H = 1" & ControlChars.CrLf
            CmdText += "BEGIN" & ControlChars.CrLf
            ' When the item total is zero or negative, a percent-based header discount is forced
            ' to 0 instead of being computed.
            CmdText += vbTab & "IF @SumItemTot > 0" & ControlChars.CrLf
            CmdText += vbTab & "BEGIN" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "UPDATE SL_InvoiceReturnH" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += vbTab & "END" & ControlChars.CrLf
            CmdText += vbTab & "ELSE" & ControlChars.CrLf
            CmdText += vbTab & "BEGIN" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "UPDATE SL_InvoiceReturnH" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "SET DiscountTot = 0" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += vbTab & "END" & ControlChars.CrLf
            CmdText += "END" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Same rule for the header tax: in mode 1 it becomes TaxPercent × SumItemTot / 100,
            ' for example 9 × 1000 / 100 = 90, or 0 when SumItemTot is not above 0.
            CmdText += "IF @SL_Fix_PercentOrPrice_ID_Tax_H = 1" & ControlChars.CrLf
            CmdText += "BEGIN" & ControlChars.CrLf
            CmdText += vbTab & "IF @SumItemTot > 0" & ControlChars.CrLf
            CmdText += vbTab & "BEGIN" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "UPDATE SL_InvoiceReturnH" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += vbTab & "END" & ControlChars.CrLf
            CmdText += vbTab & "ELSE" & ControlChars.CrLf
            CmdText += vbTab & "BEGIN" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "UPDATE SL_InvoiceReturnH" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "SET TaxTot = 0" & ControlChars.CrLf
            CmdText += vbTab & vbTab & "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += vbTab & "END" & ControlChars.CrLf
            CmdText += "END" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' The header totals are read back after the conditional updates, so both percent-based
            ' and fixed amounts feed into the payable total.
            CmdText += "SELECT @DiscountTot = A.DiscountTot" & ControlChars.CrLf
            CmdText += ",@TaxTot = A.TaxTot" & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnH A" & ControlChars.CrLf
            CmdText += "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Increase and decrease rows in mode 1 are rescaled to the new item sum. For example,
            ' IncreasePercent 2 on SumItemTot 1000 gives IncreaseTot 20. Rows in other modes keep
            ' their stored amounts. Unlike the header updates, this one runs even when SumItemTot
            ' is 0, which gives 0.
            CmdText += "UPDATE SL_InvoiceReturnIncrease" & ControlChars.CrLf
            CmdText += "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & ControlChars.CrLf
            CmdText += "WHERE (SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "AND (SL_Fix_PercentOrPrice_ID = 1)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            CmdText += "UPDATE SL_InvoiceReturnDecrease" & ControlChars.CrLf
            CmdText += "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & ControlChars.CrLf
            CmdText += "WHERE (SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "AND (SL_Fix_PercentOrPrice_ID = 1)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Sums every increase row of the header and, below, every decrease row, whatever their
            ' mode.
            CmdText += "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnIncrease A" & ControlChars.CrLf
            CmdText += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            CmdText += "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnDecrease A" & ControlChars.CrLf
            CmdText += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            ' Example: items 1000, item tax 90, increases 50 and header tax 10 add to 1150. Item
            ' discounts 40, decreases 20 and header discount 30 add to 90. PayableTot is 1150 - 90
            ' = 1060.
            CmdText += "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf
            CmdText += "UPDATE dbo.SL_InvoiceReturnH" & ControlChars.CrLf
            ' This one UPDATE writes all sums together, so the header's stored totals and its
            ' count change at the same point in the batch.
            CmdText += "SET SumItemTot = @SumItemTot" & ControlChars.CrLf
            CmdText += ",SumDiscountItemTot = @SumDiscountItemTot" & ControlChars.CrLf
            CmdText += ",SumTaxItemTot = @SumTaxItemTot" & ControlChars.CrLf
            CmdText += ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & ControlChars.CrLf
            CmdText += ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & ControlChars.CrLf
            CmdText += ",PayableTot = @PayableTot" & ControlChars.CrLf
            ' CountDetail is the top-level line count only. Get_Count_RowID, which includes
            ' component rows, can therefore return a larger number.
            CmdText += ",CountDetail = @CountDetail" & ControlChars.CrLf
            CmdText += "WHERE (RowID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300
            cmd.CommandText = CmdText
            ' The header ID is the only parameter. The decimal scale was placed in the text when
            ' the batch was built.
            cmd.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)
            cmd.ExecuteNonQuery()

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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
            End With
        Finally
            cmd.Dispose()
        End Try
    End Function

#End Region

#Region " Delete "

    ''' <summary>
    ''' Deletes one line together with its component rows. Children go first through Delete_2, then
    ''' the line itself through Delete_3, and each removal refreshes the header. Returns False at
    ''' the first failure. Rows already deleted stay deleted unless the caller rolls back
    ''' Transaction_.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64 _
                            ) As Boolean

        Delete_ = False

        Try

            ' Children are removed before their parent, so no component row is left pointing at a
            ' line that no longer exists.
            If Delete_2(RowID_) = False Then Exit Function

            ' Reaching this step means every child delete succeeded. A RowID that does not exist
            ' makes Delete_3 return False here.
            If Delete_3(RowID_) = False Then Exit Function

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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Deletes every row whose SL_InvoiceReturnD_ID equals the given line RowID, that is, the
    ''' line's component rows. A line with no children returns True having done nothing.
    ''' </summary>
    Private Function Delete_2(ByVal SL_InvoiceReturnD_ID_ As Int64 _
                       ) As Boolean

        Delete_2 = False

        Try

            ' The children are read through a separate connection with READ UNCOMMITTED. Component
            ' rows written earlier in the same open transaction are therefore found too.
            Dim dt_Delete As DataTable = Select_All_2(SL_InvoiceReturnD_ID_, "")

            For i As Int32 = 0 To dt_Delete.Rows.Count - 1
                ' -1 is the fallback for an unreadable RowID cell. Such a row then fails in
                ' Delete_3, because no header can be found for it.
                Dim RowID_Delete As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt_Delete.Rows(i)(RowID), -1)
                If Delete_3(RowID_Delete) = False Then Exit Function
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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Deletes exactly one row by RowID and then recomputes the header it belonged to. The row is
    ''' not checked for children; callers that need them removed call Delete_2 first.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Int64 _
                   ) As Boolean

        Delete_3 = False

        Dim cmd As New SqlCommand

        Try


            ' A single-column condition on RowID, from which the builder makes a DELETE limited to
            ' that row.
            Dim Where_Params_Name() As Object = {RowID}
            Dim Where_Params_Value() As Object = {RowID_}
            cmd = SQL_Builder.Build_Delete_Command(TableName_, Where_Params_Name, Where_Params_Value)

            cmd.Connection = Me.Connection_
            cmd.Transaction = Me.Transaction_
            cmd.CommandTimeout = 300

            ' The header ID has to be read before the DELETE runs, since afterwards the row is
            ' gone and the lookup would give -1. If it is -1 now, nothing is deleted and the
            ' method returns False.
            Dim SL_InvoiceReturnH_ID_ As Int64 = Get_SL_InvoiceReturnH_ID(RowID_)
            If SL_InvoiceReturnH_ID_ = -1 Then Exit Function
            cmd.ExecuteNonQuery()

            ' The header is recomputed after the row is gone, so its sums and CountDetail no
            ' longer include the deleted row.
            If Update_SummurizeInHeader(SL_InvoiceReturnH_ID_) = False Then Exit Function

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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Finally
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes all lines of one header by calling Delete_ for each top-level line. Each call also
    ''' deletes that line's components, so component rows are not listed separately. Stops with
    ''' False at the first line that fails.
    ''' </summary>
    Public Function Delete_4( _
                    ByVal SL_InvoiceReturnH_ID_ As Int64 _
                    ) As Boolean

        Delete_4 = False

        Try

            ' Select_All returns only top-level lines. Passing an empty Where_ adds no filter.
            Dim dt As DataTable = Select_All(SL_InvoiceReturnH_ID_, "")
            For i As Int32 = 0 To dt.Rows.Count - 1
                Dim RowID_ As Int64 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(dt.Rows(i)(RowID), -1)
                ' Every deleted line triggers its own header refresh. After the last one, the
                ' header's sums and CountDetail are 0.
                If Delete_(RowID_) = False Then Exit Function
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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        Finally
        End Try

    End Function

#End Region

#Region " Select "

    ''' <summary>
    ''' Returns the row with this RowID, with its columns only, through its own connection outside
    ''' any transaction. Unlike the write and Get methods, errors are recorded in Err_ and then
    ''' rethrown, so callers see the exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        ' A fresh connection from the configured string, closed in Finally. This read does not
        ' take part in Transaction_.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlCommand

        Try
            cn.Open()
            ' The filter text uses @RowID, which is supplied just below.
            com = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            com.Connection = cn
            com.CommandTimeout = 2000
            com.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = com
            da.Fill(ds)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows after recording, so the Return below is never reached on failure.
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' An unknown RowID gives an empty table, not an error.
        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Lists a header's top-level lines with display columns. It adds the barcode from the
    ''' company's default coding system, the good and measure-unit names, the technical number, and
    ''' Count_DocD, the number of component rows under each line. Where_ lets the caller filter on
    ''' any of these result columns. Errors are recorded and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceReturnH_ID_ As Int64 _
                                    , ByVal Where_ As String _
                                    ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlCommand

        Try

            Dim CmdText_Where As String = ""
            ' Finds the coding system flagged as default for the current company. If there is
            ' none, the variable stays NULL, no barcode join matches, and Barcode comes back NULL.
            CmdText_Where += "DECLARE @CM_CodingSystems_ID AS INT" & ControlChars.CrLf
            CmdText_Where += "SELECT @CM_CodingSystems_ID = CS.RowID" & ControlChars.CrLf
            CmdText_Where += "FROM CM_CodingSystems CS" & ControlChars.CrLf
            CmdText_Where += "WHERE (CS.IsDefault = 1)" & ControlChars.CrLf
            CmdText_Where += "AND (CS.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            CmdText_Where += "" & ControlChars.CrLf

            Dim CmdText_General As String = ""
            CmdText_General += "SELECT A.*" & ControlChars.CrLf
            CmdText_General += ",GC.Barcode" & ControlChars.CrLf
            CmdText_General += ",G.RowName AS CM_Good_ID_N" & ControlChars.CrLf
            CmdText_General += ",MU.RowName AS CM_MeasureUnit_ID_N" & ControlChars.CrLf
            CmdText_General += ",GTNH.TechnicalNo" & ControlChars.CrLf
            ' Counts child rows that point at this line. A value above 0 means the line was
            ' expanded into components.
            CmdText_General += ",(SELECT COUNT(*) FROM SL_InvoiceReturnD DD WHERE (DD.SL_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & ControlChars.CrLf
            CmdText_General += "FROM SL_InvoiceReturnD A " & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & ControlChars.CrLf
            ' All joins are LEFT JOINs, so a line still appears when its good, code, unit or
            ' technical number is missing. A good with several codes in the default system
            ' produces one output row per code.
            CmdText_General += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & ControlChars.CrLf
            CmdText_General += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            ' Component rows are excluded, so the list shows only the lines entered directly.
            CmdText_General += "AND (A.SL_InvoiceReturnD_ID IS NULL)" & ControlChars.CrLf
            CmdText_General += "" & ControlChars.CrLf

            Dim CmdText As String = ""
            ' Dirty reads let this separate connection see lines written but not yet committed by
            ' a transaction that is still open.
            CmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            CmdText += CmdText_Where & vbCrLf
            CmdText += "SELECT * FROM " & ControlChars.CrLf
            CmdText += "(" & CmdText_General & ")Q" & ControlChars.CrLf
            CmdText += "WHERE (1=1) " & ControlChars.CrLf
            ' The caller's text is placed as-is after WHERE (1=1), so it must be empty or begin
            ' with AND. It can refer to the subquery's columns, including aliases such as
            ' CM_Good_ID_N or Count_DocD, for example AND (Count_DocD > 0).
            CmdText += Where_ & vbCrLf
            CmdText += "" & ControlChars.CrLf

            cn.Open()
            com.Connection = cn
            com.CommandTimeout = 2000
            com.CommandType = CommandType.Text
            com.CommandText = CmdText
            With com
                .Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)
                ' Both parameters are needed: the header ID for the detail filter, and the current
                ' company for choosing the default coding system.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            da.SelectCommand = com
            da.Fill(ds)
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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)

    End Function

    ''' <summary>
    ''' Same query shape as Select_All, but it selects the rows whose parent reference equals the
    ''' given line RowID, so it returns that line's component rows. Delete_2 uses it to find the
    ''' rows to remove.
    ''' </summary>
    Public Function Select_All_2(ByVal SL_InvoiceReturnD_ID_ As Int64 _
                                    , ByVal Where_ As String _
                                    ) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlCommand

        Try

            Dim CmdText_Where As String = ""
            CmdText_Where += "DECLARE @CM_CodingSystems_ID AS INT" & ControlChars.CrLf
            CmdText_Where += "SELECT @CM_CodingSystems_ID = CS.RowID" & ControlChars.CrLf
            CmdText_Where += "FROM CM_CodingSystems CS" & ControlChars.CrLf
            CmdText_Where += "WHERE (CS.IsDefault = 1)" & ControlChars.CrLf
            CmdText_Where += "AND (CS.GN_Company_ID = @GN_Company_ID)" & ControlChars.CrLf
            CmdText_Where += "" & ControlChars.CrLf

            Dim CmdText_General As String = ""
            CmdText_General += "SELECT A.*" & ControlChars.CrLf
            CmdText_General += ",GC.Barcode" & ControlChars.CrLf
            CmdText_General += ",G.RowName AS CM_Good_ID_N" & ControlChars.CrLf
            CmdText_General += ",MU.RowName AS CM_MeasureUnit_ID_N" & ControlChars.CrLf
            CmdText_General += ",GTNH.TechnicalNo" & ControlChars.CrLf
            CmdText_General += ",(SELECT COUNT(*) FROM SL_InvoiceReturnD DD WHERE (DD.SL_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & ControlChars.CrLf
            CmdText_General += "FROM SL_InvoiceReturnD A " & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & ControlChars.CrLf
            CmdText_General += "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & ControlChars.CrLf
            ' No IS NULL condition appears here, since these rows are selected precisely because
            ' their parent column is set.
            CmdText_General += "WHERE (A.SL_InvoiceReturnD_ID = @SL_InvoiceReturnD_ID)" & ControlChars.CrLf
            CmdText_General += "" & ControlChars.CrLf

            Dim CmdText As String = ""
            CmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            CmdText += CmdText_Where & vbCrLf
            CmdText += "SELECT * FROM " & ControlChars.CrLf
            CmdText += "(" & CmdText_General & ")Q" & ControlChars.CrLf
            CmdText += "WHERE (1=1) " & ControlChars.CrLf
            ' Same rule as in Select_All: the caller's text is appended after WHERE (1=1), so it
            ' must be empty or start with AND.
            CmdText += Where_ & vbCrLf
            CmdText += "" & ControlChars.CrLf

            cn.Open()
            com.Connection = cn
            com.CommandTimeout = 2000
            com.CommandType = CommandType.Text
            com.CommandText = CmdText
            With com
                .Parameters.AddWithValue("@SL_InvoiceReturnD_ID", SL_InvoiceReturnD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            da.SelectCommand = com
            da.Fill(ds)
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
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Finally
            com.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return ds.Tables(0)

    End Function

#End Region

#Region " Get "

    ''' <summary>
    ''' Returns the header ID stored on a detail row, or -1 when the row is not found or the query
    ''' fails. Errors are recorded in Err_ but not rethrown, so -1 is the only failure signal.
    ''' Insert_, Update_, Update_2 and Delete_3 use it.
    ''' </summary>
    Public Function Get_SL_InvoiceReturnH_ID(ByVal RowID_ As Int64 _
                                  ) As Int64

        Get_SL_InvoiceReturnH_ID = -1

        ' Runs on its own connection, not on Transaction_. Together with READ UNCOMMITTED this
        ' lets it read rows the open transaction has just written.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand


        Try

            Dim CmdText As String = ""
            CmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            CmdText += "SELECT SL_InvoiceReturnH_ID " & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnD A" & ControlChars.CrLf
            CmdText += "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf

            cn.Open()
            com.Connection = cn
            com.CommandTimeout = 2000
            com.CommandType = CommandType.Text
            com.CommandText = CmdText
            com.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar returns Nothing when no row matches. GetNumericValue is given -1 as
            ' the fallback, which callers test for.
            Get_SL_InvoiceReturnH_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(com.ExecuteScalar(), -1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceReturnH_ID"
            End With
        Finally
            com = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the good ID stored on a detail row, using the same lookup pattern and the same -1
    ''' result for a missing row or an error as Get_SL_InvoiceReturnH_ID.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Int64 _
                                  ) As Int64

        Get_CM_Good_ID = -1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand

        Try

            Dim CmdText As String = ""
            CmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            CmdText += "SELECT CM_Good_ID " & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnD A" & ControlChars.CrLf
            CmdText += "WHERE (A.RowID = @RowID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf

            cn.Open()
            com.Connection = cn
            com.CommandTimeout = 2000
            com.CommandType = CommandType.Text
            com.CommandText = CmdText
            com.Parameters.AddWithValue("@RowID", RowID_)
            ' No row or a NULL value yields the -1 fallback. An error leaves -1 from the first
            ' line, because the assignment is never reached.
            Get_CM_Good_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(com.ExecuteScalar(), -1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Finally
            com = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts every SL_InvoiceReturnD row of a header, component rows included, and returns -1 if
    ''' the query fails.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal SL_InvoiceReturnH_ID_ As Int64 _
                       ) As Int64

        Get_Count_RowID = -1

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim com As New SqlClient.SqlCommand

        Try

            Dim CmdText As String = ""
            CmdText += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.CrLf
            CmdText += "SELECT COUNT(A.RowID) " & ControlChars.CrLf
            CmdText += "FROM SL_InvoiceReturnD A" & ControlChars.CrLf
            ' There is no SL_InvoiceReturnD_ID IS NULL filter, so the result can exceed the
            ' header's CountDetail, which counts top-level lines only.
            CmdText += "WHERE (A.SL_InvoiceReturnH_ID = @SL_InvoiceReturnH_ID)" & ControlChars.CrLf
            CmdText += "" & ControlChars.CrLf

            ' No CommandTimeout is set on this command, so it uses the SqlCommand default of 30
            ' seconds instead of the 2000 used by the other reads.
            cn.Open()
            com.Connection = cn
            com.CommandType = CommandType.Text
            com.CommandText = CmdText
            com.Parameters.AddWithValue("@SL_InvoiceReturnH_ID", SL_InvoiceReturnH_ID_)
            ' COUNT always returns one row, so a header with no lines gives 0. Only an error
            ' leaves the result at -1.
            Get_Count_RowID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(com.ExecuteScalar(), -1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            com = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function

#End Region

End Class
End Namespace
