Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.CommodityManagement
Imports ERP_DatabaseLayer.General

Namespace Sale
''' <summary>
''' Data access for rows of table SL_BeforeInvoiceD. Each row belongs to a header row through
''' SL_BeforeInvoiceH_ID and may point at a parent row of the same table through
''' SL_BeforeInvoiceD_ID. Inserts, updates and deletes run on the caller's Connection_ and
''' Transaction_, and after every single row change they rerun Update_SummurizeInHeader so the
''' header totals follow the rows. The Select and Get methods open their own connection from
''' CnString. Failures are written to the shared Err_; write methods then return False and lookups
''' return -1, while the Select methods rethrow.
''' </summary>
Public Class SL_BeforeInvoiceD

    ''' <summary>
    ''' Prefix written into Err_.ErrRutine by every catch block in the class, followed by the name
    ''' of the failing method, so the recorded routine reads as this prefix plus a member name.
    ''' </summary>
    Private Shadows Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.SL_BeforeInvoiceD."
    ''' <summary>
    ''' Target table for the commands built through SQL_Builder. It is also passed to
    ''' Get_RowID_By_UniqueIdentifier when Insert_ looks up the row it has just written.
    ''' </summary>
    Public Const TableName_ As String = "SL_BeforeInvoiceD"

    Public Const RowID As String = "RowID" 'PK
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SL_BeforeInvoiceH_ID As String = "SL_BeforeInvoiceH_ID"
    ''' <summary>
    ''' Self-reference to a parent row in this same table. It is NULL for rows entered directly and
    ''' holds the parent's RowID for component rows. Update_SummurizeInHeader and Select_All only
    ''' take rows where it is NULL.
    ''' </summary>
    Public Const SL_BeforeInvoiceD_ID As String = "SL_BeforeInvoiceD_ID"
    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
    ''' <summary>
    ''' Kind values for the row's discount and tax; component rows are written with 2 in both. The
    ''' only tests of a kind value against 1 are made in Update_SummurizeInHeader, on the header's
    ''' and the increase/decrease tables' own columns.
    ''' </summary>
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


    ''' <summary>
    ''' Insert_ stores the caller's value here and then finds the new row's RowID by it, because
    ''' Insert_2 does not read the generated key back.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Supplied by the caller and attached to every write command, including the summary batch. The
    ''' reads use separate connections and are not enlisted in this transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Exposes the transaction that every insert, update, delete and header recalculation is
    ''' attached to; a change takes effect for the next command built.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the connection that write commands run on; it must be open and must be the one
    ''' Transaction_ belongs to.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor, or set both properties, before any insert, update or delete, since
    ''' those methods hand Connection_ and Transaction_ to their commands as they are.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing, which is enough for the Select and Get
    ''' methods because they open their own connection.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one row, and for a good of type 2 also one child row per component, all within the
    ''' caller's transaction. Returns True only when every insert and every header recalculation has
    ''' succeeded; otherwise it returns False with the error in Err_. Pass -1 for
    ''' CM_GoodTechnicalNoH_ID_ or SL_BeforeInvoiceD_ID_ to store NULL.
    ''' </summary>
    Public Function Insert_(ByVal SL_BeforeInvoiceH_ID_ As Int64 _
                            , ByVal CM_Good_ID_ As Int64 _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Int64 _
                            , ByVal SL_BeforeInvoiceD_ID_ As Object _
                            , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Int32 _
                            , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Int32 _
                            , ByVal DiscountPercent_ As Decimal _
                            , ByVal DiscountTot_ As Decimal _
                            , ByVal TaxPercent_ As Decimal _
                            , ByVal TaxTot_ As Decimal _
                            , ByVal Quantity_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Insert_ = False
        Try
            ' The parent row is written first so that its RowID exists before any component row
            ' refers to it.
            If Not Insert_2(SL_BeforeInvoiceH_ID_ _
                            , CM_Good_ID_ _
                            , CM_GoodTechnicalNoH_ID_ _
                            , CM_MeasureUnit_ID_ _
                            , SL_BeforeInvoiceD_ID_ _
                            , SL_Fix_PercentOrPrice_ID_Discount_ _
                            , SL_Fix_PercentOrPrice_ID_Tax_ _
                            , DiscountPercent_ _
                            , DiscountTot_ _
                            , TaxPercent_ _
                            , TaxTot_ _
                            , Quantity_ _
                            , UnitPrice_ _
                            , RowDesc_ _
                            , UniqueIdentifierValue_) Then Exit Function

            ' The RowID found for UniqueIdentifierValue_ becomes SL_BeforeInvoiceD_ID of each
            ' component row, and that link is what Delete_2 and Select_All_2 later match on.
            Dim ParentRowID_ As Int64 = Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)
            Dim CM_Good_ As New CM_Good

            ' The type is read from the good itself rather than taken from the caller, so any good
            ' of type 2 is expanded on every insert.
            If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then
                '-----اگر آیتم انتخاب شده از نوع ست باشد آیتم های درون ست به لیست افزوده می شوند.

                Dim CM_GoodComponents_ As New CM_GoodComponents
                ' One DataRow per component of the parent good; if the table is empty, the loop
                ' adds nothing and only the parent row remains.
                Dim DT As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")

                For i As Int32 = 0 To DT.Rows.Count - 1
                    ' -1 is the fallback handed to GetNumericValue for each of the three fields. A
                    ' ComponentQuantity that falls back to -1 turns the component quantity
                    ' negative.
                    Dim CM_Good_ID_Component_ As Int64 = Validating.GetNumericValue(DT.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Cmp_ As Int64 = Validating.GetNumericValue(DT.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity_ As Decimal = Validating.GetNumericValue(DT.Rows(i)("ComponentQuantity"), -1)
                    ' Each component gets its own new identifier, distinct from the parent's value
                    ' and from the other components'.
                    Dim UniqueIdentifierValue_Ins_Cmp_ As String = Get_UniqueIdentifier.ToString
                    ' Component quantity scales with the parent: a parent Quantity_ of 3 and a
                    ' ComponentQuantity of 2 give 6.
                    Dim Quantity_Cmp_ As Decimal = Quantity_ * ComponentQuantity_

                    ' Component rows have no technical number (-1 becomes NULL) and point at
                    ' ParentRowID_. They use kind 2 for both discount and tax and carry zero
                    ' discount, tax and unit price, so their TotalPrice and PayableTot come out 0
                    ' and the price stays on the parent alone. Failing here returns False, with
                    ' earlier rows already written in the caller's transaction.
                    If Not Insert_2(SL_BeforeInvoiceH_ID_, CM_Good_ID_Component_ _
                                    , -1 _
                                    , CM_MeasureUnit_ID_Cmp_ _
                                    , ParentRowID_ _
                                    , 2 _
                                    , 2 _
                                    , 0 _
                                    , 0 _
                                    , 0 _
                                    , 0 _
                                    , Quantity_Cmp_ _
                                    , 0 _
                                    , "" _
                                    , UniqueIdentifierValue_Ins_Cmp_ _
                                   ) Then Exit Function
                Next

            End If

            ' Reached only after the parent and every component insert returned True.
            Insert_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs a single INSERT with the derived price totals and then recalculates the
    ''' header. Insert_, Update_ and Insert_ again for each component call it once per row.
    ''' </summary>
    Private Function Insert_2(ByVal SL_BeforeInvoiceH_ID_ As Int64 _
                            , ByVal CM_Good_ID_ As Int64 _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Int64 _
                            , ByVal SL_BeforeInvoiceD_ID_ As Object _
                            , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Int32 _
                            , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Int32 _
                            , ByVal DiscountPercent_ As Decimal _
                            , ByVal DiscountTot_ As Decimal _
                            , ByVal TaxPercent_ As Decimal _
                            , ByVal TaxTot_ As Decimal _
                            , ByVal Quantity_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        Insert_2 = False
        ' Declared outside the Try so that Finally can dispose whatever command SqlC holds when
        ' the method leaves.
        Dim SqlC As New SqlCommand
        Try

            ' -1 means "none" for these two Object parameters: they become DBNull so the columns
            ' store NULL, and any other value is stored as given.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            If SL_BeforeInvoiceD_ID_ = -1 Then SL_BeforeInvoiceD_ID_ = DBNull.Value

            Dim FieldsVal As Object()
            Dim FieldsNam As Object()

            ' Example: Quantity_ 4, UnitPrice_ 250, DiscountTot_ 100 and TaxTot_ 90 give
            ' TotalPrice 1000, TotalPriceAfterDiscount 900 and PayableTot 990. DiscountPercent_
            ' and TaxPercent_ are stored but play no part in these sums.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_

            ' The company is taken from the shared CurrentCompanyInfo_, not from a parameter.
            Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID

            ' FieldsNam and FieldsVal are paired by position, so a column added or moved must go
            ' in at the same index in both arrays.
            FieldsNam = New Object() _
                        {GN_Company_ID _
                        , SL_BeforeInvoiceH_ID _
                        , SL_BeforeInvoiceD_ID _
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

            FieldsVal = New Object() _
                        {GN_Company_ID_ _
                        , SL_BeforeInvoiceH_ID_ _
                        , SL_BeforeInvoiceD_ID_ _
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

            ' SQL_Builder turns the paired arrays into the INSERT command for TableName_; the
            ' command is then bound to the caller's connection and transaction.
            SqlC = SQL_Builder.Build_Insert_Command(TableName_, FieldsNam, FieldsVal)
            SqlC.Connection = Connection_
            SqlC.Transaction() = Transaction_
            ' Timeout in seconds for the single insert.
            SqlC.CommandTimeout = 300
            SqlC.ExecuteNonQuery()

            ' The header is recalculated after each row, inside the same transaction, so its
            ' totals include the row just written. Inserting a set with n components therefore
            ' recalculates n+1 times.
            If Not Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) Then
                Exit Function
            End If

            Insert_2 = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            SqlC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces a row's values and rebuilds its components. Existing child rows are deleted first,
    ''' the row is updated, and if the new good is of type 2 its components are inserted again from
    ''' the new Quantity_. A row whose new good is not of type 2 ends with no child rows. Returns
    ''' False with Err_ set at the first failing step.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64 _
                            , ByVal CM_Good_ID_ As Int64 _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Int64 _
                            , ByVal Quantity_ As Decimal _
                            , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Int32 _
                            , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Int32 _
                            , ByVal DiscountPercent_ As Decimal _
                            , ByVal DiscountTot_ As Decimal _
                            , ByVal TaxPercent_ As Decimal _
                            , ByVal TaxTot_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String) As Boolean

        Update_ = False
        Try

            ' Children are removed while their parent still exists, and each child delete also
            ' recalculates the header.
            If Not Delete_2(RowID_) Then Exit Function

            ' The update runs before the type check, so by the time components are added the
            ' parent row already carries the new good and quantity.
            If Not Update_2(RowID_ _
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
                            , RowDesc_) Then Exit Function

            Dim CM_Good_ As New CM_Good

            ' The type is read for the new CM_Good_ID_, not for the good the row held before.
            If CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = 2 Then
                '-----اگر آیتم انتخاب شده از نوع ست باشد آیتم های درون ست به لیست افزوده می شوند.

                Dim ParentRowID_ As Int64 = RowID_
                ' Component inserts need the header ID, which Update_ does not receive as a
                ' parameter, so it is read back from the updated row. A result of -1 (row not
                ' found or lookup failed) ends with False.
                Dim SL_BeforeInvoiceH_ID_ As Int64 = Get_SL_BeforeInvoiceH_ID(RowID_)
                If SL_BeforeInvoiceH_ID_ = -1 Then Exit Function

                Dim CM_GoodComponents_ As New CM_GoodComponents
                Dim DT As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")

                For i As Int32 = 0 To DT.Rows.Count - 1
                    Dim CM_Good_ID_Component_ As Int64 = Validating.GetNumericValue(DT.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Cmp_ As Int64 = Validating.GetNumericValue(DT.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity_ As Decimal = Validating.GetNumericValue(DT.Rows(i)("ComponentQuantity"), -1)
                    Dim UniqueIdentifierValue_Ins_Cmp_ As String = Get_UniqueIdentifier.ToString
                    ' Same scaling as in Insert_: the new parent quantity times ComponentQuantity.
                    Dim Quantity_Cmp_ As Decimal = Quantity_ * ComponentQuantity_

                    ' Components are re-created with the same fixed values Insert_ uses, pointing
                    ' at RowID_ as their parent.
                    If Not Insert_2(SL_BeforeInvoiceH_ID_ _
                                    , CM_Good_ID_Component_ _
                                    , -1 _
                                    , CM_MeasureUnit_ID_Cmp_ _
                                    , ParentRowID_ _
                                    , 2 _
                                    , 2 _
                                    , 0 _
                                    , 0 _
                                    , 0 _
                                    , 0 _
                                    , Quantity_Cmp_ _
                                    , 0 _
                                    , "" _
                                    , UniqueIdentifierValue_Ins_Cmp_ _
                                   ) Then Exit Function
                Next

            End If

            ' Set only after the delete, the update and every component insert have succeeded.
            Update_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        End Try
    End Function

    ''' <summary>
    ''' Updates one row by RowID. Header ID, parent link, company and unique identifier are not in
    ''' the field list and so keep their stored values.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Int64 _
                                , ByVal CM_Good_ID_ As Int64 _
                                , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                                , ByVal CM_MeasureUnit_ID_ As Int64 _
                                , ByVal Quantity_ As Decimal _
                                , ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Int32 _
                                , ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Int32 _
                                , ByVal DiscountPercent_ As Decimal _
                                , ByVal DiscountTot_ As Decimal _
                                , ByVal TaxPercent_ As Decimal _
                                , ByVal TaxTot_ As Decimal _
                                , ByVal UnitPrice_ As Decimal _
                                , ByVal RowDesc_ As String) As Boolean

        Update_2 = False
        Dim SqlC As New SqlCommand
        Try

            ' Only the technical-number parameter has the -1 sentinel here; the parent link is not
            ' touched.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            Dim FieldsVal As Object()
            Dim FieldsNam As Object()
            Dim WhereClaus As String

            ' Same derivation as in Insert_2: TotalPrice is Quantity_ times UnitPrice_, and the
            ' discount and tax amounts adjust it into the after-discount and payable totals.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_

            ' As in Insert_2, names and values are paired by index.
            FieldsNam = New Object() _
                        {CM_Good_ID _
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

            FieldsVal = New Object() _
                        {CM_Good_ID_ _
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

            ' The WHERE clause holds @RowID as a placeholder, and its value is bound below after
            ' the command has been built.
            WhereClaus = "(" & RowID & " = @" & RowID & ")"
            SqlC = SQL_Builder.Build_Update_Command(TableName_, FieldsNam, FieldsVal, WhereClaus)
            SqlC.Connection = Connection_
            SqlC.Transaction() = Transaction_
            SqlC.CommandTimeout = 300
            ' The parameter name must match the placeholder spelled in WhereClaus.
            SqlC.Parameters.AddWithValue("@" & RowID, RowID_)
            SqlC.ExecuteNonQuery()

            ' The header is found through a separate lookup, because the row's header is not a
            ' parameter of this method. A result of -1 returns False even though the UPDATE has
            ' already run in the transaction.
            Dim SL_BeforeInvoiceH_ID_ As Int64 = Get_SL_BeforeInvoiceH_ID(RowID_)
            If SL_BeforeInvoiceH_ID_ = -1 Then Exit Function

            If Not Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) Then Exit Function

            Update_2 = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            SqlC.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Recomputes one header's totals in a single T-SQL batch on the caller's connection and
    ''' transaction. Only rows with SL_BeforeInvoiceD_ID NULL are summed, so component rows count
    ''' neither in the amounts nor in CountDetail. Header discount and tax, and increase/decrease
    ''' rows of kind 1, are treated as percentages of the item total and recalculated; other kinds
    ''' keep their stored amounts.
    ''' </summary>
    Public Function Update_SummurizeInHeader(ByVal SL_BeforeInvoiceH_ID_ As Int64) As Boolean

        Update_SummurizeInHeader = False
        Dim SqlC As New SqlCommand
        Try

            Dim SqlT As String

            SqlT = ""
            SqlT &= "DECLARE @CountDetail AS INT = 0" & vbCrLf

            ' Money variables are DECIMAL(19,n), with n taken from
            ' AppSettings_.DecimalPlaceInMoney, or DECIMAL(19,0) when decimal places are off. Sums
            ' and percentage results are therefore rounded to that scale when assigned.
            If AppSettings_.IsDecimalPlaceInMoney Then
                SqlT &= "DECLARE @SumItemTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @SumDiscountItemTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @SumTaxItemTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @PayableTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf

                SqlT &= "DECLARE @DiscountTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SqlT &= "DECLARE @TaxTot AS DECIMAL(19," & AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf

            Else
                SqlT &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & vbCrLf

                SqlT &= "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & vbCrLf
                SqlT &= "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & vbCrLf
            End If

            ' The header's kind values are held as TINYINT and its percentages as FLOAT for the
            ' percentage formulas below.
            SqlT &= "DECLARE @SL_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & vbCrLf
            SqlT &= "DECLARE @SL_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & vbCrLf

            SqlT &= "DECLARE @DiscountPercent_H AS FLOAT" & vbCrLf
            SqlT &= "DECLARE @TaxPercent_H AS FLOAT" & vbCrLf
            SqlT &= "" & vbCrLf
            ' ISNULL turns the SUM over no rows into 0, while COUNT(*) already gives 0, so an
            ' empty header yields zeros.
            SqlT &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
            SqlT &= ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & vbCrLf
            SqlT &= ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & vbCrLf
            SqlT &= ",@CountDetail = COUNT(*)" & vbCrLf
            SqlT &= "FROM dbo.SL_BeforeInvoiceD A" & vbCrLf
            SqlT &= "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            ' Restricts all three sums and the count to top-level rows.
            SqlT &= "AND (A.SL_BeforeInvoiceD_ID IS NULL)" & vbCrLf
            SqlT &= "" & vbCrLf
            ' A NULL kind on the header counts as 2 and NULL percentages as 0. If no header row
            ' matches, these variables stay NULL, both IF tests fail, and no discount or tax is
            ' written.
            SqlT &= "SELECT @SL_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Discount,2)" & vbCrLf
            SqlT &= ",@SL_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Tax,2)" & vbCrLf
            SqlT &= ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & vbCrLf
            SqlT &= ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            SqlT &= "WHERE (A.RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "" & vbCrLf
            ' Kind 1: the discount is DiscountPercent of the item total, so 10 percent of a
            ' SumItemTot of 1000 gives 100. Without a positive item total the discount is reset to
            ' 0. Any other kind leaves the stored DiscountTot as entered.
            SqlT &= "IF @SL_Fix_PercentOrPrice_ID_Discount_H = 1" & vbCrLf
            SqlT &= "BEGIN" & vbCrLf
            SqlT &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            SqlT &= vbTab & "BEGIN" & vbCrLf
            SqlT &= vbTab & vbTab & "UPDATE SL_BeforeInvoiceH" & vbCrLf
            SqlT &= vbTab & vbTab & "SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & vbCrLf
            SqlT &= vbTab & vbTab & "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= vbTab & "END" & vbCrLf
            SqlT &= vbTab & "ELSE" & vbCrLf
            SqlT &= vbTab & "BEGIN" & vbCrLf
            SqlT &= vbTab & vbTab & "UPDATE SL_BeforeInvoiceH" & vbCrLf
            SqlT &= vbTab & vbTab & "SET DiscountTot = 0" & vbCrLf
            SqlT &= vbTab & vbTab & "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= vbTab & "END" & vbCrLf
            SqlT &= "END" & vbCrLf
            SqlT &= "" & vbCrLf
            ' Same rule for tax: kind 1 gives TaxPercent of SumItemTot, so 9 percent of 1000 gives
            ' 90, or 0 without a positive total; other kinds keep the stored TaxTot.
            SqlT &= "IF @SL_Fix_PercentOrPrice_ID_Tax_H = 1" & vbCrLf
            SqlT &= "BEGIN" & vbCrLf
            SqlT &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            SqlT &= vbTab & "BEGIN" & vbCrLf
            SqlT &= vbTab & vbTab & "UPDATE SL_BeforeInvoiceH" & vbCrLf
            SqlT &= vbTab & vbTab & "SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & vbCrLf
            SqlT &= vbTab & vbTab & "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= vbTab & "END" & vbCrLf
            SqlT &= vbTab & "ELSE" & vbCrLf
            SqlT &= vbTab & "BEGIN" & vbCrLf
            SqlT &= vbTab & vbTab & "UPDATE SL_BeforeInvoiceH" & vbCrLf
            SqlT &= vbTab & vbTab & "SET TaxTot = 0" & vbCrLf
            SqlT &= vbTab & vbTab & "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= vbTab & "END" & vbCrLf
            SqlT &= "END" & vbCrLf
            SqlT &= "" & vbCrLf

            ' Read after the two conditional updates, so @DiscountTot and @TaxTot hold the amounts
            ' just written, or the stored ones for other kinds.
            SqlT &= "SELECT @DiscountTot = A.DiscountTot" & vbCrLf
            SqlT &= ",@TaxTot = A.TaxTot" & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceH A" & vbCrLf
            SqlT &= "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf

            SqlT &= "" & vbCrLf
            ' Increase and decrease rows of kind 1 are recalculated as percentages of the item
            ' total. There is no test on @SumItemTot here; a zero total simply yields 0.
            SqlT &= "UPDATE SL_BeforeInvoiceIncrease" & vbCrLf
            SqlT &= "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & vbCrLf
            SqlT &= "WHERE (SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "AND (SL_Fix_PercentOrPrice_ID = 1)" & vbCrLf
            SqlT &= "" & vbCrLf
            SqlT &= "UPDATE SL_BeforeInvoiceDecrease" & vbCrLf
            SqlT &= "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & vbCrLf
            SqlT &= "WHERE (SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "AND (SL_Fix_PercentOrPrice_ID = 1)" & vbCrLf

            SqlT &= "" & vbCrLf
            ' These sums cover rows of every kind, recalculated or fixed, and ISNULL makes a
            ' header with none of them count as 0.
            SqlT &= "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceIncrease A" & vbCrLf
            SqlT &= "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "" & vbCrLf
            SqlT &= "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceDecrease A" & vbCrLf
            SqlT &= "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "" & vbCrLf
            ' Example: SumItemTot 1000, SumTaxItemTot 90, increases 20 and header TaxTot 90,
            ' against SumDiscountItemTot 50, decreases 10 and header DiscountTot 100, give
            ' (1000+90+20+90)-(50+10+100) = 1040. Both item-level and header-level tax and
            ' discount enter the total.
            SqlT &= "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & vbCrLf
            SqlT &= "" & vbCrLf
            ' All aggregates are written back in one UPDATE to the header row identified by the
            ' same parameter.
            SqlT &= "UPDATE dbo.SL_BeforeInvoiceH" & vbCrLf
            SqlT &= "SET SumItemTot = @SumItemTot" & vbCrLf
            SqlT &= ",SumDiscountItemTot = @SumDiscountItemTot" & vbCrLf
            SqlT &= ",SumTaxItemTot = @SumTaxItemTot" & vbCrLf
            SqlT &= ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & vbCrLf
            SqlT &= ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & vbCrLf
            SqlT &= ",PayableTot = @PayableTot" & vbCrLf
            SqlT &= ",CountDetail = @CountDetail" & vbCrLf
            SqlT &= "WHERE (RowID = @SL_BeforeInvoiceH_ID)" & vbCrLf

            SqlC.Connection = Connection_
            SqlC.Transaction() = Transaction_
            SqlC.CommandTimeout = 300
            SqlC.CommandText = SqlT
            ' @SL_BeforeInvoiceH_ID is the only parameter and is used by every statement in the
            ' batch.
            SqlC.Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)
            SqlC.ExecuteNonQuery()

            Update_SummurizeInHeader = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
            End With
        Finally
            SqlC.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a row together with its component rows. Delete_2 removes the rows whose
    ''' SL_BeforeInvoiceD_ID is RowID_, then Delete_3 removes the row itself, and each single delete
    ''' recalculates the header. Returns False at the first failure, with earlier deletes left in
    ''' the caller's transaction.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean

        Delete_ = False
        Try

            If Not Delete_2(RowID_) Then Exit Function

            If Not Delete_3(RowID_) Then Exit Function

            Delete_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        End Try
    End Function

    ''' <summary>
    ''' The parameter is the parent's RowID. Children are found through Select_All_2, which reads on
    ''' its own connection with READ UNCOMMITTED and so can see rows written but not yet committed
    ''' in the caller's transaction. With no children the loop does nothing and the result is True.
    ''' Only one level is visited.
    ''' </summary>
    Private Function Delete_2(ByVal SL_BeforeInvoiceD_ID_ As Int64) As Boolean

        Delete_2 = False
        Try

            Dim DT As DataTable = Select_All_2(SL_BeforeInvoiceD_ID_, "")

            For i As Int32 = 0 To DT.Rows.Count - 1
                ' Each child's RowID is read with -1 as the fallback and deleted one at a time
                ' through Delete_3.
                Dim RowID_x As Int64 = Validating.GetNumericValue(DT.Rows(i)(RowID), -1)
                If Not Delete_3(RowID_x) Then Exit Function
            Next

            Delete_2 = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        End Try

    End Function

    ''' <summary>
    ''' Deletes exactly one row by RowID and then recalculates that row's header.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Int64) As Boolean
        Delete_3 = False
        Dim SqlC As New SqlCommand
        Try

            Dim FieldsNam As Object()
            Dim FieldsVal As Object()

            ' A single name/value pair, RowID, forms the delete condition built by SQL_Builder.
            FieldsNam = New Object() _
                        {RowID _
                        }

            FieldsVal = New Object() _
                        {RowID_ _
                        }

            SqlC = SQL_Builder.Build_Delete_Command(TableName_, FieldsNam, FieldsVal)
            SqlC.Connection = Connection_
            SqlC.Transaction() = Transaction_
            SqlC.CommandTimeout = 300

            'بازیابی کد سربرگ این ردیف قبل از حذف
            Dim SL_BeforeInvoiceH_ID_ As Int64 = Get_SL_BeforeInvoiceH_ID(RowID_)
            ' Once the delete has run, the row is gone and the lookup would return -1, so the
            ' lookup has to happen first. A -1 here (no such row or lookup error) returns False
            ' without deleting anything.
            If SL_BeforeInvoiceH_ID_ = -1 Then Exit Function

            SqlC.ExecuteNonQuery()

            ' The recalculation runs after the delete, so the removed row no longer counts in the
            ' header totals.
            If Not Update_SummurizeInHeader(SL_BeforeInvoiceH_ID_) Then
                Exit Function
            End If

            Delete_3 = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Finally
            SqlC.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes every top-level row of a header through Delete_, which takes each row's components
    ''' along with it. Component rows are not in Select_All's result; they go with their parents. A
    ''' header with no rows returns True.
    ''' </summary>
    Public Function Delete_4(ByVal SL_BeforeInvoiceH_ID_ As Int64) As Boolean

        Delete_4 = False
        Try

            ' The list is read once before any delete, so later deletes do not change which rows
            ' the loop visits; "" adds no further condition.
            Dim DT As DataTable = Select_All(SL_BeforeInvoiceH_ID_, "")

            For i As Int32 = 0 To DT.Rows.Count - 1
                Dim RowID_x As Int64 = Validating.GetNumericValue(DT.Rows(i)(RowID), -1)
                If Not Delete_(RowID_x) Then Exit Function
            Next

            Delete_4 = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        End Try

    End Function

    ''' <summary>
    ''' Reads one row of this table by primary key, without joined columns, on a new connection from
    ''' CnString outside any transaction. An unknown RowID gives an empty table. Errors are recorded
    ''' in Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

        Dim Result_DS As New DataSet
        Dim SqlDA As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand
        Dim WhereClaus As String

        Try

            Cn.Open()

            ' The placeholder @RowID is bound below from RowID_.
            WhereClaus = "" & RowID & " = @" & RowID

            SqlC = SQL_Builder.Build_SelectAll_Command(TableName_, WhereClaus)
            SqlC.Connection = Cn
            ' Timeout in seconds for the read.
            SqlC.CommandTimeout = 2000
            SqlC.Parameters.AddWithValue("@" & RowID, RowID_)

            SqlDA.SelectCommand = SqlC
            SqlDA.Fill(Result_DS)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Unlike the write methods, this rethrows, so the caller gets the exception as well as
            ' Err_. The Return below is therefore only reached after a successful Fill.
            Throw
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            SqlC.Dispose()
            SqlDA.Dispose()
            ' The connection is closed only if it was opened, since Cn.Open itself may have been
            ' what failed.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Fill places the single result set in the DataSet's first table.
        Return Result_DS.Tables(0)

    End Function

    ''' <summary>
    '''ردیف های پیش فاکتور فروش را بر می گرداند.
    ''' </summary>
    ''' <param name="SL_BeforeInvoiceH_ID_"></param>
    Public Function Select_All(ByVal SL_BeforeInvoiceH_ID_ As Int64 _
                                         , ByVal Where_ As String) As DataTable

        ' Returns the header's top-level rows with the good name, unit name, technical number,
        ' barcode and count of component rows. Component rows are excluded here and are read
        ' through Select_All_2.
        Dim Result_DS As New DataSet
        Dim SqlDA As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand

        Try

            Dim SqlT As String

            SqlT = ""
            ' Picks the company's default coding system, which decides which code from
            ' CM_GoodCodes appears as Barcode. With no default row, the variable stays NULL and
            ' Barcode comes back NULL for every row.
            SqlT &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            SqlT &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            SqlT &= "FROM CM_CodingSystems CS" & vbCrLf
            SqlT &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            SqlT &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlT &= "" & vbCrLf


            Dim SqlT_Select As String

            SqlT_Select = ""
            ' LEFT JOINs keep every detail row even when its good, unit, code or technical number
            ' has no matching row; those columns then come back NULL.
            SqlT_Select &= "SELECT A.*" & vbCrLf
            SqlT_Select &= ",GC.Barcode" & vbCrLf
            SqlT_Select &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            SqlT_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            SqlT_Select &= ",GTNH.TechnicalNo" & vbCrLf
            ' Count_DocD is the number of component rows whose parent is this row; 0 for a row
            ' with no components.
            SqlT_Select &= ",(SELECT COUNT(*) FROM SL_BeforeInvoiceD DD WHERE (DD.SL_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            SqlT_Select &= "FROM SL_BeforeInvoiceD A " & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            SqlT_Select &= "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            ' Limits the result to rows entered directly, leaving out component rows.
            SqlT_Select &= "AND (A.SL_BeforeInvoiceD_ID IS NULL)" & vbCrLf
            SqlT_Select &= "" & vbCrLf


            Dim SqlT_All As String
            SqlT_All = ""
            ' READ UNCOMMITTED lets this session read rows not yet committed by other
            ' transactions, including the caller's, without waiting on their locks.
            SqlT_All &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlT_All &= SqlT & vbCrLf
            SqlT_All &= "SELECT * FROM " & vbCrLf
            ' The select is wrapped as derived table Q so that Where_ can filter on joined and
            ' computed columns such as Barcode or Count_DocD by name. Where_ is appended as text
            ' after WHERE (1=1), so it must be empty or begin with AND or OR.
            SqlT_All &= "(" & SqlT_Select & ")Q" & vbCrLf
            SqlT_All &= "WHERE (1=1) " & vbCrLf
            SqlT_All &= "" & Where_ & vbCrLf
            SqlT_All &= "" & vbCrLf

            Cn.Open()

            SqlC.Connection = Cn
            SqlC.CommandTimeout = 2000
            SqlC.CommandType = CommandType.Text
            SqlC.CommandText = SqlT_All

            With SqlC


                .Parameters.AddWithValue("@" & SL_BeforeInvoiceH_ID, SL_BeforeInvoiceH_ID_)
                ' The company ID is used only to choose the coding system; the detail rows
                ' themselves are not filtered by company.
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
            End With

            SqlDA.SelectCommand = SqlC
            SqlDA.Fill(Result_DS)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            SqlC.Dispose()
            SqlDA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Fill places the single result set in the DataSet's first table.
        Return Result_DS.Tables(0)

    End Function

    ''' <summary>
    '''ردیف های زیرمجموعه یک ردیف پیش فاکتور فروش را بر می گرداند.
    ''' </summary>
    ''' <param name="SL_BeforeInvoiceD_ID_"></param>
    Public Function Select_All_2(ByVal SL_BeforeInvoiceD_ID_ As Int64 _
                                         , ByVal Where_ As String) As DataTable

        ' Same query as Select_All, but returns the child rows of one row by SL_BeforeInvoiceD_ID,
        ' with no top-level condition. Delete_2 uses it to find components before deleting a
        ' parent.
        Dim Result_DS As New DataSet
        Dim SqlDA As New SqlDataAdapter
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand

        Try

            Dim SqlT As String

            SqlT = ""
            SqlT &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            SqlT &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            SqlT &= "FROM CM_CodingSystems CS" & vbCrLf
            SqlT &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            SqlT &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlT &= "" & vbCrLf


            Dim SqlT_Select As String

            SqlT_Select = ""
            SqlT_Select &= "SELECT A.*" & vbCrLf
            SqlT_Select &= ",GC.Barcode" & vbCrLf
            SqlT_Select &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            SqlT_Select &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            SqlT_Select &= ",GTNH.TechnicalNo" & vbCrLf
            SqlT_Select &= ",(SELECT COUNT(*) FROM SL_BeforeInvoiceD DD WHERE (DD.SL_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            SqlT_Select &= "FROM SL_BeforeInvoiceD A " & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            SqlT_Select &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            ' Matches rows whose parent is the given row, which is the link Insert_ and Update_
            ' set on component rows.
            SqlT_Select &= "WHERE (A.SL_BeforeInvoiceD_ID = @SL_BeforeInvoiceD_ID)" & vbCrLf
            SqlT_Select &= "" & vbCrLf


            Dim SqlT_All As String
            SqlT_All = ""
            SqlT_All &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlT_All &= SqlT & vbCrLf
            SqlT_All &= "SELECT * FROM " & vbCrLf
            SqlT_All &= "(" & SqlT_Select & ")Q" & vbCrLf
            SqlT_All &= "WHERE (1=1) " & vbCrLf
            SqlT_All &= "" & Where_ & vbCrLf
            SqlT_All &= "" & vbCrLf

            Cn.Open()

            SqlC.Connection = Cn
            SqlC.CommandTimeout = 2000
            SqlC.CommandType = CommandType.Text
            SqlC.CommandText = SqlT_All

            With SqlC


                ' Both parameters must be named exactly as the placeholders in the query text.
                .Parameters.AddWithValue("@" & SL_BeforeInvoiceD_ID, SL_BeforeInvoiceD_ID_)
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
            End With

            SqlDA.SelectCommand = SqlC
            SqlDA.Fill(Result_DS)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All_2"
            End With
            Throw
        Finally
            SqlC.Dispose()
            SqlDA.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Fill places the single result set in the DataSet's first table.
        Return Result_DS.Tables(0)

    End Function

    ''' <summary>
    ''' Returns a row's header ID, or -1 when the row is not found, the value cannot be read, or an
    ''' error occurs; errors are recorded in Err_ and not rethrown. It runs on its own connection,
    ''' and READ UNCOMMITTED lets it see a row the caller has just written in an uncommitted
    ''' transaction. Update_, Update_2 and Delete_3 call it that way.
    ''' </summary>
    Public Function Get_SL_BeforeInvoiceH_ID(ByVal RowID_ As Int64) As Int64

        Get_SL_BeforeInvoiceH_ID = -1
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand
        Try

            Dim SqlT As String

            SqlT = ""
            SqlT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlT &= "SELECT SL_BeforeInvoiceH_ID " & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceD A" & vbCrLf
            SqlT &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlT &= "" & vbCrLf

            Cn.Open()

            SqlC.Connection = Cn
            SqlC.CommandTimeout = 2000
            SqlC.CommandType = CommandType.Text
            SqlC.CommandText = SqlT

            With SqlC
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar gives Nothing when no row matches, and GetNumericValue is given -1
                ' as the fallback.
                Get_SL_BeforeInvoiceH_ID = Validating.GetNumericValue(SqlC.ExecuteScalar(), -1)
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SL_BeforeInvoiceH_ID"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SL_BeforeInvoiceH_ID"
            End With
        Finally
            ' The command reference is dropped and the connection closed if open; the -1 set at
            ' the start stands unless the scalar was read.
            SqlC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the good on a row with the same pattern as Get_SL_BeforeInvoiceH_ID: -1 for no row
    ''' or an error, which is recorded in Err_ and not rethrown.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Int64) As Int64

        Get_CM_Good_ID = -1
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand
        Try

            Dim SqlT As String

            SqlT = ""
            SqlT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlT &= "SELECT CM_Good_ID " & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceD A" & vbCrLf
            SqlT &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SqlT &= "" & vbCrLf

            Cn.Open()

            SqlC.Connection = Cn
            SqlC.CommandTimeout = 2000
            SqlC.CommandType = CommandType.Text
            SqlC.CommandText = SqlT

            With SqlC
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar gives Nothing when no row matches, and GetNumericValue is given -1
                ' as the fallback.
                Get_CM_Good_ID = Validating.GetNumericValue(SqlC.ExecuteScalar(), -1)
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Finally
            SqlC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Counts all rows of a header, component rows included, unlike the header's CountDetail, which
    ''' counts top-level rows only. An empty header gives 0, an error gives -1 with Err_ set. No
    ''' CommandTimeout is set, so the SqlCommand default applies.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal SL_BeforeInvoiceH_ID_ As Int64) As Int64

        Get_Count_RowID = -1
        Dim Cn As New SqlConnection(CnString)
        Dim SqlC As New SqlCommand
        Try

            Dim SqlT As String

            SqlT = ""
            SqlT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' COUNT always returns one row, so the -1 fallback is reached only through an error.
            SqlT &= "SELECT COUNT(A.RowID) " & vbCrLf
            SqlT &= "FROM SL_BeforeInvoiceD A" & vbCrLf
            SqlT &= "WHERE (A.SL_BeforeInvoiceH_ID = @SL_BeforeInvoiceH_ID)" & vbCrLf
            SqlT &= "" & vbCrLf

            Cn.Open()

            SqlC.Connection = Cn
            SqlC.CommandType = CommandType.Text
            SqlC.CommandText = SqlT

            With SqlC
                .Parameters.AddWithValue("@SL_BeforeInvoiceH_ID", SL_BeforeInvoiceH_ID_)
                Get_Count_RowID = Validating.GetNumericValue(SqlC.ExecuteScalar(), -1)
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message()
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch
            With Err_
                .ErrDesc = Err.Description()
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            SqlC = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

    End Function

End Class
End Namespace
