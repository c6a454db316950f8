Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data.SqlClient

Namespace Purchase
    ''' <summary>
    ''' Data access for the detail rows of PR_BeforeInvoiceD. Each row belongs to a header through
    ''' PR_BeforeInvoiceH_ID. A row whose PR_BeforeInvoiceD_ID is NULL is a top-level line. A row
    ''' whose PR_BeforeInvoiceD_ID holds another row's RowID is a component row generated from that
    ''' line's good. Every write recalculates the header totals through Update_SummurizeInHeader,
    ''' and the reads open their own connection. Write methods report failure by returning False
    ''' after filling ERP_Common.PublicVariables.Err_; the Select methods fill Err_ and then
    ''' rethrow.
    ''' </summary>
    Public Class PR_BeforeInvoiceD
#Region "Constants"
        ''' <summary>
        ''' Prefix for ErrRutine, so each logged error names its routine, e.g. ClassFullName_ +
        ''' "Delete_3".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_BeforeInvoiceD."
        ''' <summary>
        ''' Table name handed to SQL_Builder and Get_RowID_By_UniqueIdentifier. The hand-written
        ''' queries below spell PR_BeforeInvoiceD literally, so renaming the table means editing
        ''' those strings too.
        ''' </summary>
        Public Const TableName_ As String = "PR_BeforeInvoiceD"
        ''' <summary>
        ''' Column names, used both as field lists for the SQL_Builder commands and as keys when
        ''' reading DataRow items, so each must match a table column exactly. PR_BeforeInvoiceD_ID
        ''' is the self-reference that ties a component row to its parent line.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PR_BeforeInvoiceH_ID As String = "PR_BeforeInvoiceH_ID"
        Public Const PR_BeforeInvoiceD_ID As String = "PR_BeforeInvoiceD_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        Public Const PR_Fix_PercentOrPrice_ID_Discount As String = "PR_Fix_PercentOrPrice_ID_Discount"
        Public Const PR_Fix_PercentOrPrice_ID_Tax As String = "PR_Fix_PercentOrPrice_ID_Tax"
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
#End Region

#Region "Properties"
        ''' <summary>
        ''' Transaction attached to every write command; the Select and Get_ methods ignore it.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Set this, together with Connection, before any Insert_, Update_ or Delete_ call. No
        ''' method here opens, commits or rolls back either one, so the caller owns both and decides
        ''' what a False result leads to.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Transaction = Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Connection = Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "New"
        ''' <summary>
        ''' Constructor for writing: keeps the caller's open connection and transaction for all
        ''' later write commands.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing, which is enough for the Select and Get_
        ''' methods because they open their own connection from CnString.
        ''' </summary>
        Public Sub New()

        End Sub
#End Region

#Region "Methods"

#Region "Insert"

        ''' <summary>
        ''' Adds a top-level line and, when the good's type is KalayeDastejat, one component row per
        ''' entry of that good's component list. Pass -1 as CM_GoodTechnicalNoH_ID_ or
        ''' PR_BeforeInvoiceD_ID_ to store NULL. Returns True only when the line and every component
        ''' row were written. Otherwise rows already written stay in the caller's transaction and
        ''' Err_ describes the failure.
        ''' </summary>
        Public Function Insert_(ByVal PR_BeforeInvoiceH_ID_ As Int64, _
                                ByVal CM_Good_ID_ As Int64, _
                                ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                                ByVal CM_MeasureUnit_ID_ As Int64, _
                                ByVal PR_BeforeInvoiceD_ID_ As Object, _
                                ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                                ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                                ByVal DiscountPercent_ As Decimal, _
                                ByVal DiscountTot_ As Decimal, _
                                ByVal TaxPercent_ As Decimal, _
                                ByVal TaxTot_ As Decimal, _
                                ByVal Quantity_ As Decimal, _
                                ByVal UnitPrice_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean

            ' The result stays False unless the last statement of the Try is reached.
            Insert_ = False
            Try

                ' The main line is written first because its RowID is needed as the parent link of
                ' the component rows.
                If Not Insert_2(PR_BeforeInvoiceH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, _
                                PR_BeforeInvoiceD_ID_, PR_Fix_PercentOrPrice_ID_Discount_, PR_Fix_PercentOrPrice_ID_Tax_, DiscountPercent_, _
                                DiscountTot_, TaxPercent_, TaxTot_, Quantity_, UnitPrice_, RowDesc_, UniqueIdentifierValue_) Then GoTo Err1

                ' The new row is found again through the unique identifier written with it,
                ' because Insert_2 does not return the generated RowID. The caller must therefore
                ' pass a UniqueIdentifierValue_ that no other row of the table holds.
                Dim PR_BeforeInvoiceD_ID As Int64 = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                Dim FGood As New ERP_DatabaseLayer.CommodityManagement.CM_Good
                ' Only goods of this type expand into component rows; for any other type the
                ' method ends with the single line.
                If FGood.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = ERP_Common.Enums.CM_Fix_GoodType1.KalayeDastejat Then
                    Dim FGoodComponent As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents
                    ' An empty where clause returns every component entry recorded for this good.
                    Dim oDataTable As DataTable = FGoodComponent.Select_All(CM_Good_ID_, "")

                    ' With an empty component list the loop does nothing and the line stands
                    ' alone.
                    For i As Integer = 0 To oDataTable.Rows.Count - 1
                        Dim CM_Good_ID_Component As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item("CM_Good_ID_Component"), -1)
                        Dim CM_MeasureUnit_ID As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item(PR_BeforeInvoiceD.CM_MeasureUnit_ID), -1)
                        Dim ComponentQuantity As Decimal = Validating.GetNumericValue(oDataTable.Rows(i).Item("ComponentQuantity"), -1)
                        ' A fresh identifier per component keeps each generated row
                        ' distinguishable by UniqueIdentifierValue.
                        Dim UniqueIdentifierValue As String = General.Functions.Get_UniqueIdentifier.ToString
                        ' Component quantity scales with the line. For example, 4 units of a good
                        ' whose component entry has ComponentQuantity 2.5 produce a component row
                        ' with Quantity 10.
                        Dim Q As Decimal = (Quantity_ * ComponentQuantity)

                        ' Component rows get zero discount, tax and unit price, GheymatSabet for
                        ' both percent-or-price kinds, no technical number (-1 becomes NULL) and
                        ' an empty description. Their own totals are therefore 0, and the header
                        ' summary also leaves them out by their non-NULL PR_BeforeInvoiceD_ID.
                        If Not Insert_2(PR_BeforeInvoiceH_ID_, CM_Good_ID_Component, -1, CM_MeasureUnit_ID, _
                                        PR_BeforeInvoiceD_ID, ERP_Common.Enums.PR_Fix_PercentOrPrice.GheymatSabet, ERP_Common.Enums.PR_Fix_PercentOrPrice.GheymatSabet, _
                                        0, 0, 0, 0, Q, 0, "", UniqueIdentifierValue) Then

                            ' The first failing component stops the loop; the main line and any
                            ' components already written are not removed here.
                            GoTo Err1
                        End If

                    Next
                End If

                Insert_ = True
' Target of the GoTo jumps above; reaching it by a jump skips setting the result, so Insert_
' returns False.
Err1:
            Catch ex As SqlException
                ' Errors are not rethrown. They go into the shared Err_ record, and the caller
                ' sees only False, so it must read Err_ to learn the cause.
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' ErrNumber joins the VB Err.Number and the SqlException's ErrorCode with a
                    ' slash.
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    ' For non-SQL exceptions only the VB error number is kept, and the description
                    ' comes from the Err object rather than from ex.
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Writes one row of either kind and then refreshes its header's totals. TotalPrice,
        ''' TotalPriceAfterDiscount and PayableTot are computed here instead of being passed in, so
        ''' the stored line totals always follow from quantity, unit price, discount amount and tax
        ''' amount. The percent fields are stored as given; DiscountTot_ and TaxTot_ are not derived
        ''' from them here.
        ''' </summary>
        Private Function Insert_2(ByVal PR_BeforeInvoiceH_ID_ As Int64, _
                                  ByVal CM_Good_ID_ As Int64, _
                                  ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                                  ByVal CM_MeasureUnit_ID_ As Int64, _
                                  ByVal PR_BeforeInvoiceD_ID_ As Object, _
                                  ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                                  ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                                  ByVal DiscountPercent_ As Decimal, _
                                  ByVal DiscountTot_ As Decimal, _
                                  ByVal TaxPercent_ As Decimal, _
                                  ByVal TaxTot_ As Decimal, _
                                  ByVal Quantity_ As Decimal, _
                                  ByVal UnitPrice_ As Decimal, _
                                  ByVal RowDesc_ As String, _
                                  ByVal UniqueIdentifierValue_ As String) As Boolean

            Insert_2 = False
            ' Created before the Try so that Finally always has something to dispose. The command
            ' returned by SQL_Builder replaces it below.
            Dim SQL_Builder_ As New SqlCommand
            Try
                ' -1 is the marker for "no technical number" and "no parent line". Both become
                ' DBNull so the columns hold NULL, and a NULL PR_BeforeInvoiceD_ID is what makes a
                ' row a top-level line.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
                If PR_BeforeInvoiceD_ID_ = -1 Then PR_BeforeInvoiceD_ID_ = DBNull.Value

                ' Example: Quantity 3, UnitPrice 100, DiscountTot 20 and TaxTot 9 give TotalPrice
                ' 300, TotalPriceAfterDiscount 280 and PayableTot 289.
                Dim TotalPrice_ = (Quantity_ * UnitPrice_)
                Dim TotalPriceAfterDiscount_ = (TotalPrice_ - DiscountTot_)
                Dim PayableTot_ = (TotalPrice_ + TaxTot_ - DiscountTot_)

                ' Every new row is stamped with the company currently selected in the session, not
                ' with one supplied by the caller.
                Dim GN_Company_ID_ As Int32 = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID

                ' Field names and AddValue are paired by position, so both arrays must keep the
                ' same order and length whenever a column is added or removed.
                Dim DBFieldName() As Object = {GN_Company_ID, _
                                     PR_BeforeInvoiceH_ID, _
                                     PR_BeforeInvoiceD_ID, _
                                     CM_Good_ID, _
                                     CM_GoodTechnicalNoH_ID, _
                                     CM_MeasureUnit_ID, _
                                     PR_Fix_PercentOrPrice_ID_Discount, _
                                     PR_Fix_PercentOrPrice_ID_Tax, _
                                     DiscountPercent, _
                                     DiscountTot, _
                                     TaxPercent, _
                                     TaxTot, _
                                     Quantity, _
                                     UnitPrice, _
                                     TotalPrice, _
                                     TotalPriceAfterDiscount, _
                                     PayableTot, _
                                     RowDesc, _
                                     UniqueIdentifierValue}

                Dim AddValue() As Object = {GN_Company_ID_, _
                                  PR_BeforeInvoiceH_ID_, _
                                  PR_BeforeInvoiceD_ID_, _
                                  CM_Good_ID_, _
                                  CM_GoodTechnicalNoH_ID_, _
                                  CM_MeasureUnit_ID_, _
                                  PR_Fix_PercentOrPrice_ID_Discount_, _
                                  PR_Fix_PercentOrPrice_ID_Tax_, _
                                  DiscountPercent_, _
                                  DiscountTot_, _
                                  TaxPercent_, _
                                  TaxTot_, _
                                  Quantity_, _
                                  UnitPrice_, _
                                  TotalPrice_, _
                                  TotalPriceAfterDiscount_, _
                                  PayableTot_, _
                                  RowDesc_, _
                                  UniqueIdentifierValue_}

                ' The builder turns the paired arrays into an INSERT for TableName_, which then
                ' runs on the caller's connection inside its transaction.
                SQL_Builder_ = SQL_Builder.Build_Insert_Command(TableName_, DBFieldName, AddValue)
                SQL_Builder_.Connection = Connection_
                SQL_Builder_.Transaction = Transaction_
                ' CommandTimeout is in seconds, so 300 allows five minutes.
                SQL_Builder_.CommandTimeout = 300
                SQL_Builder_.ExecuteNonQuery()

                ' Header sums are recomputed after every row, so a line with n components triggers
                ' n + 1 summary runs inside the same transaction.
                If Not Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_) Then GoTo Err1

                Insert_2 = True
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            Finally
                ' Disposes whichever command SQL_Builder_ holds at this point, on success and
                ' failure alike.
                SQL_Builder_.Dispose()
            End Try
' Outside the Try: a GoTo lands here after Finally has run, leaving the result False.
Err1:
        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Changes an existing top-level line and rebuilds its component rows in three steps. The
        ''' old components are deleted, the line is rewritten, and components are generated again
        ''' from the good's current component list using the new quantity. The components therefore
        ''' always reflect the component list at the time of the last update. The row's header and
        ''' parent link stay unchanged.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
                                    ByVal CM_Good_ID_ As Int64, _
                                    ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                                    ByVal CM_MeasureUnit_ID_ As Int64, _
                                    ByVal Quantity_ As Decimal, _
                                    ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                                    ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                                    ByVal DiscountPercent_ As Decimal, _
                                    ByVal DiscountTot_ As Decimal, _
                                    ByVal TaxPercent_ As Decimal, _
                                    ByVal TaxTot_ As Decimal, _
                                    ByVal UnitPrice_ As Decimal, _
                                    ByVal RowDesc_ As String) As Boolean

            Update_ = False
            Try

                ' Removing the old components first matters. If the quantity changed, or the good
                ' changed to one without components, the old rows would otherwise remain with
                ' stale goods or quantities.
                If Not Delete_2(RowID_) Then GoTo Err1

                If Not Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, Quantity_, _
                                PR_Fix_PercentOrPrice_ID_Discount_, PR_Fix_PercentOrPrice_ID_Tax_, DiscountPercent_, _
                                DiscountTot_, TaxPercent_, TaxTot_, UnitPrice_, RowDesc_) Then GoTo Err1


                Dim FGood As New ERP_DatabaseLayer.CommodityManagement.CM_Good
                If FGood.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = ERP_Common.Enums.CM_Fix_GoodType1.KalayeDastejat Then
                    ' The row just updated is the parent of the regenerated components.
                    Dim PR_BeforeInvoiceD_ID As Int64 = RowID_

                    ' Update_ is not given the header, so it is read from the row; components must
                    ' land on the same header as their parent.
                    Dim PR_BeforeInvoiceH_ID As Int64 = Get_PR_BeforeInvoiceH_ID(RowID_)

                    Dim FGoodComponent As New ERP_DatabaseLayer.CommodityManagement.CM_GoodComponents
                    Dim oDataTable As DataTable = FGoodComponent.Select_All(CM_Good_ID_, "")

                    ' Same expansion as in Insert_: one row per component entry, with quantity
                    ' equal to the line quantity times ComponentQuantity.
                    For i As Integer = 0 To oDataTable.Rows.Count - 1
                        Dim CM_Good_ID_Component As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item("CM_Good_ID_Component"), -1)
                        Dim CM_MeasureUnit_ID As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item(PR_BeforeInvoiceD.CM_MeasureUnit_ID), -1)
                        Dim ComponentQuantity As Decimal = Validating.GetNumericValue(oDataTable.Rows(i).Item("ComponentQuantity"), -1)
                        Dim UniqueIdentifierValue As String = General.Functions.Get_UniqueIdentifier.ToString
                        Dim Q As Decimal = (Quantity_ * ComponentQuantity)

                        ' Same component defaults as in Insert_: zero amounts and unit price,
                        ' GheymatSabet for both kinds, no technical number and a fresh unique
                        ' identifier.
                        If Not Insert_2(PR_BeforeInvoiceH_ID, CM_Good_ID_Component, -1, CM_MeasureUnit_ID, _
                                        PR_BeforeInvoiceD_ID, ERP_Common.Enums.PR_Fix_PercentOrPrice.GheymatSabet, ERP_Common.Enums.PR_Fix_PercentOrPrice.GheymatSabet, _
                                        0, 0, 0, 0, Q, 0, "", UniqueIdentifierValue) Then

                            GoTo Err1
                        End If

                    Next
                End If

                Update_ = True
Err1:
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Rewrites the editable columns of one row by RowID and then refreshes its header.
        ''' GN_Company_ID, PR_BeforeInvoiceH_ID, PR_BeforeInvoiceD_ID and UniqueIdentifierValue are
        ''' not in the field list, so an update never moves a row to another company, header or
        ''' parent.
        ''' </summary>
        Private Function Update_2(ByVal RowID_ As Int64, _
                                    ByVal CM_Good_ID_ As Int64, _
                                    ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                                    ByVal CM_MeasureUnit_ID_ As Int64, _
                                    ByVal Quantity_ As Decimal, _
                                    ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                                    ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                                    ByVal DiscountPercent_ As Decimal, _
                                    ByVal DiscountTot_ As Decimal, _
                                    ByVal TaxPercent_ As Decimal, _
                                    ByVal TaxTot_ As Decimal, _
                                    ByVal UnitPrice_ As Decimal, _
                                    ByVal RowDesc_ As String) As Boolean

            Update_2 = False
            Dim SQL_Builder_ As New SqlCommand
            Try
                ' Only the technical number needs the -1 to NULL conversion, because the parent
                ' link is not among the updated columns.
                If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

                ' Same derivation as Insert_2. For example, Quantity 2, UnitPrice 50, DiscountTot
                ' 10 and TaxTot 5 store 100, 90 and 95.
                Dim TotalPrice_ = (Quantity_ * UnitPrice_)
                Dim TotalPriceAfterDiscount_ = (TotalPrice_ - DiscountTot_)
                Dim PayableTot_ = (TotalPrice_ + TaxTot_ - DiscountTot_)

                Dim DBFieldName() As Object = {CM_Good_ID, _
                                    CM_GoodTechnicalNoH_ID, _
                                    CM_MeasureUnit_ID, _
                                    PR_Fix_PercentOrPrice_ID_Discount, _
                                    PR_Fix_PercentOrPrice_ID_Tax, _
                                    DiscountPercent, _
                                    DiscountTot, _
                                    TaxPercent, _
                                    TaxTot, _
                                    Quantity, _
                                    UnitPrice, _
                                    TotalPrice, _
                                    TotalPriceAfterDiscount, _
                                    PayableTot, _
                                    RowDesc}

                Dim AddValue() As Object = {CM_Good_ID_, _
                                  CM_GoodTechnicalNoH_ID_, _
                                  CM_MeasureUnit_ID_, _
                                  PR_Fix_PercentOrPrice_ID_Discount_, _
                                  PR_Fix_PercentOrPrice_ID_Tax_, _
                                  DiscountPercent_, _
                                  DiscountTot_, _
                                  TaxPercent_, _
                                  TaxTot_, _
                                  Quantity_, _
                                  UnitPrice_, _
                                  TotalPrice_, _
                                  TotalPriceAfterDiscount_, _
                                  PayableTot_, _
                                  RowDesc_}

                ' The builder receives the where clause as text; @RowID in it is supplied as a
                ' parameter just below.
                SQL_Builder_ = SQL_Builder.Build_Update_Command(TableName_, DBFieldName, AddValue, "(RowID = @RowID)")
                SQL_Builder_.Connection = Connection_
                SQL_Builder_.Transaction = Transaction_
                SQL_Builder_.CommandTimeout = 300
                SQL_Builder_.Parameters.AddWithValue("@RowID", RowID_)
                SQL_Builder_.ExecuteNonQuery()


                ' The header is looked up after the update. -1, the fallback handed to
                ' GetNumericValue, is taken as "row not found", and the method returns False
                ' without touching any header.
                Dim PR_BeforeInvoiceH_ID_ As Int64 = Get_PR_BeforeInvoiceH_ID(RowID_)
                If PR_BeforeInvoiceH_ID_ = -1 Then GoTo Err1
                If Not Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_) Then GoTo Err1

                Update_2 = True
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            Finally
                SQL_Builder_.Dispose()
            End Try
Err1:
        End Function

        ''' <summary>
        ''' Recomputes one header's totals in a single batch on the caller's transaction. The batch
        ''' covers the sums of the top-level lines, the header-level discount and tax when they are
        ''' percentages, the percent-based increase and decrease rows, the payable amount and the
        ''' line count. It runs after each insert, update and delete of a line. Being public, other
        ''' code can call it to refresh a header after changing increases or decreases.
        ''' </summary>
        Public Function Update_SummurizeInHeader(ByVal PR_BeforeInvoiceH_ID_ As Int64) As Boolean

            Update_SummurizeInHeader = False
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim SQLQuery As String = ""
                ' @CountDetail and every money variable start at 0, so a header without lines ends
                ' up with zeros rather than NULLs.
                SQLQuery &= "DECLARE @CountDetail AS INT = 0" & ControlChars.NewLine

                ' Money variables get the configured number of decimal places, and the setting is
                ' written straight into the SQL text. With DecimalPlaceInMoney = 2 they are
                ' DECIMAL(19,2), so a sum of 10.456 is held as 10.46.
                If ERP_Common.PublicVariables.AppSettings_.IsDecimalPlaceInMoney Then

                    SQLQuery &= "DECLARE @SumItemTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumDiscountItemTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumTaxItemTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @PayableTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @DiscountTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @TaxTot AS DECIMAL(19," & ERP_Common.PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & ControlChars.NewLine

                Else

                    ' Without decimal places money is DECIMAL(19,0), so sums and the payable
                    ' amount are rounded to whole units on assignment, e.g. 10.6 becomes 11.
                    SQLQuery &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine
                    SQLQuery &= "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & ControlChars.NewLine

                End If

                ' Holds the header's kind for discount and tax and its two percentages, read from
                ' the header row further down.
                SQLQuery &= "DECLARE @PR_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & ControlChars.NewLine
                SQLQuery &= "DECLARE @PR_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & ControlChars.NewLine
                SQLQuery &= "DECLARE @DiscountPercent_H AS FLOAT" & ControlChars.NewLine
                SQLQuery &= "DECLARE @TaxPercent_H AS FLOAT" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine

                ' Only top-level lines are summed and counted; rows with a non-NULL
                ' PR_BeforeInvoiceD_ID are components and are left out. ISNULL keeps the sums at 0
                ' when there are no lines, because SUM over no rows yields NULL.
                SQLQuery &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & ControlChars.NewLine
                SQLQuery &= ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & ControlChars.NewLine
                SQLQuery &= ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & ControlChars.NewLine
                SQLQuery &= ",@CountDetail = COUNT(*)" & ControlChars.NewLine
                SQLQuery &= "FROM dbo.PR_BeforeInvoiceD A" & ControlChars.NewLine
                SQLQuery &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "AND (A.PR_BeforeInvoiceD_ID IS NULL)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' A NULL kind on the header counts as 2, which matches neither IF check below, so
                ' the stored header amounts are kept. If the header row does not exist, these
                ' variables stay NULL and both checks are false as well.
                SQLQuery &= "SELECT @PR_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Discount,2)" & ControlChars.NewLine
                SQLQuery &= ",@PR_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Tax,2)" & ControlChars.NewLine
                SQLQuery &= ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & ControlChars.NewLine
                SQLQuery &= ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceH A" & ControlChars.NewLine
                SQLQuery &= "WHERE (A.RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Kind 1 recomputes the header discount as a percentage of the line total, e.g.
                ' DiscountPercent 5 on a SumItemTot of 1000 gives 50. A line total of 0 or less
                ' sets the discount to 0. Any other kind keeps the DiscountTot already stored on
                ' the header.
                SQLQuery &= "IF @PR_Fix_PercentOrPrice_ID_Discount_H = 1" & ControlChars.NewLine
                SQLQuery &= "BEGIN" & ControlChars.NewLine
                SQLQuery &= "	IF @SumItemTot > 0" & ControlChars.NewLine
                SQLQuery &= "	BEGIN" & ControlChars.NewLine
                SQLQuery &= "		UPDATE PR_BeforeInvoiceH" & ControlChars.NewLine
                SQLQuery &= "		SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & ControlChars.NewLine
                SQLQuery &= "		WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "	END" & ControlChars.NewLine
                SQLQuery &= "	ELSE" & ControlChars.NewLine
                SQLQuery &= "	BEGIN" & ControlChars.NewLine
                SQLQuery &= "		UPDATE PR_BeforeInvoiceH" & ControlChars.NewLine
                SQLQuery &= "		SET DiscountTot = 0" & ControlChars.NewLine
                SQLQuery &= "		WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "	END" & ControlChars.NewLine
                SQLQuery &= "END" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Same rule for header tax, e.g. TaxPercent 4 on a SumItemTot of 1000 gives 40.
                SQLQuery &= "IF @PR_Fix_PercentOrPrice_ID_Tax_H = 1" & ControlChars.NewLine
                SQLQuery &= "BEGIN" & ControlChars.NewLine
                SQLQuery &= "	IF @SumItemTot > 0" & ControlChars.NewLine
                SQLQuery &= "	BEGIN" & ControlChars.NewLine
                SQLQuery &= "		UPDATE PR_BeforeInvoiceH" & ControlChars.NewLine
                SQLQuery &= "		SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & ControlChars.NewLine
                SQLQuery &= "		WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "	END" & ControlChars.NewLine
                SQLQuery &= "	ELSE" & ControlChars.NewLine
                SQLQuery &= "	BEGIN" & ControlChars.NewLine
                SQLQuery &= "		UPDATE PR_BeforeInvoiceH" & ControlChars.NewLine
                SQLQuery &= "		SET TaxTot = 0" & ControlChars.NewLine
                SQLQuery &= "		WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "	END" & ControlChars.NewLine
                SQLQuery &= "END" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Read back after the possible updates above, so both fixed amounts and freshly
                ' computed percentages enter the payable sum. A NULL in either header column makes
                ' its variable NULL, and @PayableTot then becomes NULL too.
                SQLQuery &= "SELECT @DiscountTot = A.DiscountTot" & ControlChars.NewLine
                SQLQuery &= ",@TaxTot = A.TaxTot" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceH A" & ControlChars.NewLine
                SQLQuery &= "WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Increase rows of kind 1 are rescaled to the new line total, e.g. IncreasePercent
                ' 3 on 1000 gives 30; rows of other kinds keep their stored amounts. Decrease rows
                ' below follow the same rule.
                SQLQuery &= "UPDATE PR_BeforeInvoiceIncrease" & ControlChars.NewLine
                SQLQuery &= "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & ControlChars.NewLine
                SQLQuery &= "WHERE (PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                SQLQuery &= "UPDATE PR_BeforeInvoiceDecrease" & ControlChars.NewLine
                SQLQuery &= "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & ControlChars.NewLine
                SQLQuery &= "WHERE (PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' These sums are taken after the rescaling, so they include the new amounts.
                ' ISNULL gives 0 when the header has no increase or decrease rows.
                SQLQuery &= "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceIncrease A" & ControlChars.NewLine
                SQLQuery &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                SQLQuery &= "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceDecrease A" & ControlChars.NewLine
                SQLQuery &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Example: SumItemTot 1000, SumTaxItemTot 90, increases 30 and header tax 40,
                ' minus SumDiscountItemTot 20, decreases 10 and header discount 50, gives 1160 -
                ' 80 = 1080. Line-level and header-level tax and discount both count.
                SQLQuery &= "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine
                ' Stores all computed values in one statement. Header DiscountTot and TaxTot were
                ' already written above when they are percentage-based.
                SQLQuery &= "UPDATE dbo.PR_BeforeInvoiceH" & ControlChars.NewLine
                SQLQuery &= "SET SumItemTot = @SumItemTot" & ControlChars.NewLine
                SQLQuery &= ",SumDiscountItemTot = @SumDiscountItemTot" & ControlChars.NewLine
                SQLQuery &= ",SumTaxItemTot = @SumTaxItemTot" & ControlChars.NewLine
                SQLQuery &= ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & ControlChars.NewLine
                SQLQuery &= ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & ControlChars.NewLine
                SQLQuery &= ",PayableTot = @PayableTot" & ControlChars.NewLine
                SQLQuery &= ",CountDetail = @CountDetail" & ControlChars.NewLine
                SQLQuery &= "WHERE (RowID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine

                ' Runs on the caller's connection and transaction, so the header changes commit or
                ' roll back together with the line change that caused them.
                SQL_Builder_.Connection = Connection_
                SQL_Builder_.Transaction = Transaction_
                SQL_Builder_.CommandTimeout = 300
                SQL_Builder_.CommandText = SQLQuery
                SQL_Builder_.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)
                SQL_Builder_.ExecuteNonQuery()

                Update_SummurizeInHeader = True
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Update_SummurizeInHeader"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Update_SummurizeInHeader"
                End With
            Finally
                SQL_Builder_.Dispose()
            End Try
        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Deletes a line together with its component rows, refreshing the header after each
        ''' removed row. Components go first, so the parent is deleted only after its children are
        ''' gone.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Delete_ = False
            Try

                If Not Delete_2(RowID_) Then GoTo Err1

                If Not Delete_3(RowID_) Then GoTo Err1

                Delete_ = True
Err1:
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Delete_"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Delete_"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Deletes, one at a time through Delete_3, every row whose PR_BeforeInvoiceD_ID equals the
        ''' given RowID, i.e. the component rows of one line. The line itself is kept, which Update_
        ''' depends on.
        ''' </summary>
        Private Function Delete_2(ByVal PR_BeforeInvoiceD_ID_ As Int64) As Boolean

            Delete_2 = False
            Try
                ' Select_All_2 reads on its own connection at READ UNCOMMITTED, so component rows
                ' written earlier in the caller's still-open transaction are visible to it.
                Dim oDataTable As DataTable = Select_All_2(PR_BeforeInvoiceD_ID_, "")

                For i As Integer = 0 To oDataTable.Rows.Count - 1
                    ' If RowID cannot be read this gives -1; Delete_3 then finds no header and
                    ' returns False.
                    Dim RowID_ As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item(PR_BeforeInvoiceD.RowID), -1)

                    If Not Delete_3(RowID_) Then GoTo Err1

                Next

                Delete_2 = True
Err1:
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Delete_2"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Delete_2"
                End With
            End Try
        End Function

        ''' <summary>
        ''' Deletes one row by RowID and refreshes the header it belonged to.
        ''' </summary>
        Private Function Delete_3(ByVal RowID_ As Int64) As Boolean

            Delete_3 = False
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim DBFieldName() As Object = {RowID}
                Dim AddValue() As Object = {RowID_}

                SQL_Builder_ = SQL_Builder.Build_Delete_Command(TableName_, DBFieldName, AddValue)
                SQL_Builder_.Connection = Connection_
                SQL_Builder_.Transaction = Transaction_
                SQL_Builder_.CommandTimeout = 300

                ' The header must be read before the DELETE runs, because afterwards the row
                ' holding the link no longer exists. A row that is not found gives -1, and the
                ' method returns False before deleting anything.
                Dim PR_BeforeInvoiceH_ID_ As Int64 = Get_PR_BeforeInvoiceH_ID(RowID_)
                If PR_BeforeInvoiceH_ID_ = -1 Then GoTo Err1

                SQL_Builder_.ExecuteNonQuery()


                If Not Update_SummurizeInHeader(PR_BeforeInvoiceH_ID_) Then GoTo Err1

                Delete_3 = True
Err1:
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Delete_3"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Delete_3"
                End With
            Finally
                SQL_Builder_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Deletes every line of a header, each with its components, through Delete_. Select_All
        ''' returns only top-level lines, so components are reached through their parents rather
        ''' than listed twice. Stops at the first failure, leaving earlier deletions in the caller's
        ''' transaction.
        ''' </summary>
        Public Function Delete_4(ByVal PR_BeforeInvoiceH_ID_ As Int64) As Boolean

            Delete_4 = False
            Try
                Dim oDataTable As DataTable = Select_All(PR_BeforeInvoiceH_ID_, "")

                For i As Integer = 0 To oDataTable.Rows.Count - 1
                    Dim RowID_ As Int64 = Validating.GetNumericValue(oDataTable.Rows(i).Item(PR_BeforeInvoiceD.RowID), -1)

                    If Not Delete_(RowID_) Then GoTo Err1

                Next

                Delete_4 = True
Err1:
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Delete_4"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Delete_4"
                End With
            End Try
        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' Returns all columns of the row with the given RowID. The read uses a new connection from
        ''' CnString, outside the caller's transaction.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim oDataSet As New DataSet
            Dim SQL_Adapter As New SqlDataAdapter

            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try

                Cn.Open()
                SQL_Builder_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandTimeout = 2000
                SQL_Builder_.Parameters.AddWithValue("@RowID", RowID_)

                SQL_Adapter.SelectCommand = SQL_Builder_
                SQL_Adapter.Fill(oDataSet)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Select_By_RowID"
                End With
                ' Unlike the write methods, the read methods rethrow after logging, so callers get
                ' an exception rather than a result.
                Throw
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Select_By_RowID"
                End With
                Throw
            Finally
                SQL_Builder_.Dispose()
                SQL_Adapter.Dispose()
                ' Closes only the connection opened here; the DataSet keeps its rows after the
                ' close.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            ' Read after Finally. Any exception has already been rethrown by the catches, so this
            ' line runs only after a completed Fill.
            Select_By_RowID = oDataSet.Tables(0)

        End Function
        ''' <summary>
        ''' Returns the top-level lines of a header with display columns added. These are the good's
        ''' name, the measure unit's name, the technical number, the barcode in the company's
        ''' default coding system, and Count_DocD, the number of component rows under each line.
        ''' </summary>
        Public Function Select_All(ByVal PR_BeforeInvoiceH_ID_ As Int64 _
                                   , ByVal Where_ As String _
                                   ) As DataTable

            Dim oDataSet As New DataSet
            Dim SQL_Adapter As New SqlDataAdapter

            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim DeclareSection As String = ""
                ' Looks up the current company's default coding system. If none is marked default,
                ' the variable stays NULL, the barcode join matches nothing, and Barcode is NULL
                ' on every row.
                DeclareSection &= "DECLARE @CM_CodingSystems_ID AS INT" & ControlChars.NewLine
                DeclareSection &= "SELECT @CM_CodingSystems_ID = CS.RowID" & ControlChars.NewLine
                DeclareSection &= "FROM CM_CodingSystems CS" & ControlChars.NewLine
                DeclareSection &= "WHERE (CS.IsDefault = 1)" & ControlChars.NewLine
                DeclareSection &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                DeclareSection &= "" & ControlChars.NewLine

                Dim SQLQuery As String = ""
                SQLQuery &= "SELECT A.*" & ControlChars.NewLine
                SQLQuery &= ",GC.Barcode" & ControlChars.NewLine
                SQLQuery &= ",G.RowName AS CM_Good_ID_N" & ControlChars.NewLine
                SQLQuery &= ",MU.RowName AS CM_MeasureUnit_ID_N" & ControlChars.NewLine
                SQLQuery &= ",GTNH.TechnicalNo" & ControlChars.NewLine
                ' Count_DocD counts the rows whose parent link points at this line, so it is 0 for
                ' a line without components.
                SQLQuery &= ",(SELECT COUNT(*) FROM PR_BeforeInvoiceD DD WHERE (DD.PR_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceD A " & ControlChars.NewLine
                ' LEFT JOINs keep a line even when its good, unit or technical number has no
                ' match; the corresponding name columns are then NULL.
                SQLQuery &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & ControlChars.NewLine
                SQLQuery &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQLQuery &= "AND (A.PR_BeforeInvoiceD_ID IS NULL)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine

                Dim SQL As String = ""
                ' READ UNCOMMITTED lets the read see rows not yet committed by other transactions,
                ' including the caller's own open write transaction, without waiting on its locks.
                SQL = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL &= DeclareSection & ControlChars.NewLine
                ' Wrapping the query as derived table Q lets Where_ filter on computed columns
                ' such as Count_DocD or CM_Good_ID_N as well as on table columns.
                SQL &= "SELECT * FROM " & ControlChars.NewLine
                SQL &= "(" & SQLQuery & ")Q" & ControlChars.NewLine
                SQL &= "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ is appended as raw text after WHERE (1=1), so it must be empty or start
                ' with AND or OR, e.g. "AND Count_DocD > 0".
                SQL &= Where_ & ControlChars.NewLine
                SQL &= "" & ControlChars.NewLine

                Cn.Open()
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandTimeout = 2000
                SQL_Builder_.CommandType = CommandType.Text
                SQL_Builder_.CommandText = SQL

                With SQL_Builder_
                    .Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)
                    ' GN_Company_ID only selects the default coding system; the lines themselves
                    ' are filtered by header alone.
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                SQL_Adapter.SelectCommand = SQL_Builder_
                SQL_Adapter.Fill(oDataSet)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Select_All"
                End With
                Throw
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Select_All"
                End With
                Throw
            Finally
                SQL_Builder_.Dispose()
                SQL_Adapter.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_All = oDataSet.Tables(0)

        End Function
        ''' <summary>
        ''' Returns the same columns as Select_All, but for the component rows of one line, selected
        ''' by their parent link, instead of the top-level lines of a header. Delete_2 calls it with
        ''' an empty Where_.
        ''' </summary>
        Public Function Select_All_2(ByVal PR_BeforeInvoiceD_ID_ As Int64 _
                                    , ByVal Where_ As String _
                                    ) As DataTable

            Dim oDataSet As New DataSet
            Dim SQL_Adapter As New SqlDataAdapter

            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim DeclareSection As String = ""
                DeclareSection &= "DECLARE @CM_CodingSystems_ID AS INT" & ControlChars.NewLine
                DeclareSection &= "SELECT @CM_CodingSystems_ID = CS.RowID" & ControlChars.NewLine
                DeclareSection &= "FROM CM_CodingSystems CS" & ControlChars.NewLine
                DeclareSection &= "WHERE (CS.IsDefault = 1)" & ControlChars.NewLine
                DeclareSection &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
                DeclareSection &= "" & ControlChars.NewLine

                Dim SQLQuery As String = ""
                SQLQuery &= "SELECT A.*" & ControlChars.NewLine
                SQLQuery &= ",GC.Barcode" & ControlChars.NewLine
                SQLQuery &= ",G.RowName AS CM_Good_ID_N" & ControlChars.NewLine
                SQLQuery &= ",MU.RowName AS CM_MeasureUnit_ID_N" & ControlChars.NewLine
                SQLQuery &= ",GTNH.TechnicalNo" & ControlChars.NewLine
                SQLQuery &= ",(SELECT COUNT(*) FROM PR_BeforeInvoiceD DD WHERE (DD.PR_BeforeInvoiceD_ID = A.RowID)) AS Count_DocD" & ControlChars.NewLine
                SQLQuery &= "FROM PR_BeforeInvoiceD A " & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & ControlChars.NewLine
                SQLQuery &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & ControlChars.NewLine
                ' No IS NULL filter here, because the parent link itself selects the rows.
                SQLQuery &= "WHERE (A.PR_BeforeInvoiceD_ID = @PR_BeforeInvoiceD_ID)" & ControlChars.NewLine
                SQLQuery &= "" & ControlChars.NewLine

                Dim SQL As String = ""
                SQL = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL &= DeclareSection & ControlChars.NewLine
                SQL &= "SELECT * FROM " & ControlChars.NewLine
                SQL &= "(" & SQLQuery & ")Q" & ControlChars.NewLine
                SQL &= "WHERE (1=1) " & ControlChars.NewLine
                SQL &= Where_ & ControlChars.NewLine
                SQL &= "" & ControlChars.NewLine

                Cn.Open()
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandTimeout = 2000
                SQL_Builder_.CommandType = CommandType.Text
                SQL_Builder_.CommandText = SQL

                With SQL_Builder_
                    .Parameters.AddWithValue("@PR_BeforeInvoiceD_ID", PR_BeforeInvoiceD_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                SQL_Adapter.SelectCommand = SQL_Builder_
                SQL_Adapter.Fill(oDataSet)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Select_All_2"
                End With
                Throw
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Select_All_2"
                End With
                Throw
            Finally
                SQL_Builder_.Dispose()
                SQL_Adapter.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Select_All_2 = oDataSet.Tables(0)

        End Function

#End Region

        ''' <summary>
        ''' Returns the header of a row, or -1 when no value is read or the query fails. It uses its
        ''' own connection, separate from the caller's transaction. READ UNCOMMITTED still lets it
        ''' see rows inserted in that transaction but not yet committed.
        ''' </summary>
        Public Function Get_PR_BeforeInvoiceH_ID(ByVal RowID_ As Int64) As Int64

            Get_PR_BeforeInvoiceH_ID = -1
            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL &= "SELECT PR_BeforeInvoiceH_ID " & ControlChars.NewLine
                SQL &= "FROM PR_BeforeInvoiceD A" & ControlChars.NewLine
                SQL &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                SQL &= "" & ControlChars.NewLine

                Cn.Open()
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandTimeout = 2000
                SQL_Builder_.CommandType = CommandType.Text
                SQL_Builder_.CommandText = SQL
                SQL_Builder_.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns the first column of the first row, or Nothing when no row
                ' matches. The -1 passed as fallback is the value callers test for.
                Get_PR_BeforeInvoiceH_ID = Validating.GetNumericValue(SQL_Builder_.ExecuteScalar, -1)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Get_PR_BeforeInvoiceH_ID"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Get_PR_BeforeInvoiceH_ID"
                End With
            Finally
                ' Only the reference is dropped here; the connection is closed on the next line
                ' whether or not the query succeeded.
                SQL_Builder_ = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Returns the good of a row, or -1 when no value is read or the query fails, reading the
        ''' same way as Get_PR_BeforeInvoiceH_ID.
        ''' </summary>
        Public Function Get_CM_Good_ID(ByVal RowID_ As Int64) As Int64

            Get_CM_Good_ID = -1
            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL &= "SELECT CM_Good_ID " & ControlChars.NewLine
                SQL &= "FROM PR_BeforeInvoiceD A" & ControlChars.NewLine
                SQL &= "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
                SQL &= "" & ControlChars.NewLine

                Cn.Open()
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandTimeout = 2000
                SQL_Builder_.CommandType = CommandType.Text
                SQL_Builder_.CommandText = SQL
                SQL_Builder_.Parameters.AddWithValue("@RowID", RowID_)
                Get_CM_Good_ID = Validating.GetNumericValue(SQL_Builder_.ExecuteScalar, -1)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Get_CM_Good_ID"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Get_CM_Good_ID"
                End With
            Finally
                SQL_Builder_ = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

        ''' <summary>
        ''' Counts every row of a header, component rows included, unlike the header's CountDetail,
        ''' which counts top-level lines only. For example, two lines, one with three components,
        ''' give 5 here but 2 in CountDetail. Returns -1 on error. No CommandTimeout is set, so the
        ''' SqlCommand default of 30 seconds applies.
        ''' </summary>
        Public Function Get_Count_RowID(ByVal PR_BeforeInvoiceH_ID_ As Int64) As Int64

            Get_Count_RowID = -1
            Dim Cn As New SqlConnection(ERP_Common.PublicVariables.CnString)
            Dim SQL_Builder_ As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                SQL &= "SELECT COUNT(A.RowID) " & ControlChars.NewLine
                SQL &= "FROM PR_BeforeInvoiceD A" & ControlChars.NewLine
                SQL &= "WHERE (A.PR_BeforeInvoiceH_ID = @PR_BeforeInvoiceH_ID)" & ControlChars.NewLine
                SQL &= "" & ControlChars.NewLine

                Cn.Open()
                SQL_Builder_.Connection = Cn
                SQL_Builder_.CommandType = CommandType.Text
                SQL_Builder_.CommandText = SQL
                SQL_Builder_.Parameters.AddWithValue("@PR_BeforeInvoiceH_ID", PR_BeforeInvoiceH_ID_)

                Get_Count_RowID = Validating.GetNumericValue(SQL_Builder_.ExecuteScalar, -1)
            Catch ex As SqlException
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Get_Count_RowID"
                End With
            Catch ex As Exception
                With ERP_Common.PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Get_Count_RowID"
                End With
            Finally
                SQL_Builder_ = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
        End Function

#End Region

    End Class
End Namespace
