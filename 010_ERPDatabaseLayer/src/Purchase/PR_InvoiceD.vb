Imports ERP_DatabaseLayer.General
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_DatabaseLayer.CommodityManagement
Imports ERP_DatabaseLayer.Warehouse

Namespace Purchase

    ''' <summary>
    ''' Data-access class for purchase invoice detail rows. It writes and deletes rows inside the
    ''' caller's Connection_ and Transaction_, and after each write it recomputes the totals on the
    ''' invoice header. Reads open their own connection. A good whose type is Set is expanded into
    ''' component rows that point back to their parent row through PR_InvoiceD_ID.
    ''' </summary>
    Public Class PR_InvoiceD

#Region "Variable"

        ''' <summary>
        ''' Prefix for the ErrRutine text recorded in Err_, so a logged error shows which method of
        ''' this class failed.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceD."

        ''' <summary>
        ''' Used by SQL_Builder and by the RowID lookup in Insert_. The hand-written SQL in this
        ''' class names PR_InvoiceD directly, so renaming the table means editing those strings as
        ''' well.
        ''' </summary>
        Public Const TableName_ As String = "PR_InvoiceD"

        ''' <summary>
        ''' Column-name constants. They serve both as column lists for SQL_Builder and as DataRow
        ''' keys; Insert_ and Update_ also use Me.CM_MeasureUnit_ID to read the unit column of the
        ''' components table.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PR_InvoiceH_ID As String = "PR_InvoiceH_ID"
        ''' <summary>
        ''' Self-reference to another detail row. It is NULL for rows entered directly on the
        ''' invoice and holds the parent RowID for component rows generated from a Set good. The
        ''' header summary, CountDetail and Select_All count only the NULL ones.
        ''' </summary>
        Public Const PR_InvoiceD_ID As String = "PR_InvoiceD_ID"
        Public Const CM_Good_ID As String = "CM_Good_ID"
        Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        ''' <summary>
        ''' Mode 1 is treated as a percentage when the header is summarised. Generated component
        ''' rows are written with 2 in this column and in the tax mode.
        ''' </summary>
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

#Region "Public Property"

        ''' <summary>
        ''' Shared by every write path and by Update_SummurizeInHeader, so all changes made by one
        ''' call chain commit or roll back together under the caller's control. Select and Get
        ''' methods do not use it.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Private Connection_ As SqlClient.SqlConnection
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property

#End Region

#Region "New"

        ''' <summary>
        ''' Supplies the connection and transaction that the insert, update, delete and summary
        ''' methods attach to their commands.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
                       ByVal _Connection As SqlClient.SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub
        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Only the Select and Get methods work
        ''' without them; write methods need both assigned through the properties first.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Insert"

        ''' <summary>
        ''' Inserts one invoice line. If the invoice already has a warehouse input document, it adds
        ''' a matching warehouse detail. If the good is a Set, it adds one zero-priced child row per
        ''' component. Each step stops at the first failure and returns False.
        ''' </summary>
        Public Function Insert_(ByVal PR_InvoiceH_ID_ As Int64, _
                            ByVal CM_Good_ID_ As Int64, _
                            ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                            ByVal CM_MeasureUnit_ID_ As Int64, _
                            ByVal PR_InvoiceD_ID_ As Object, _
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


            ' Starts as False so any Exit Function or caught exception returns failure. Errors go
            ' into Err_ and are not rethrown, and rows already written remain in Transaction_
            ' until the caller commits or rolls it back.
            Insert_ = False

            Dim RowID_ As Int64
            Dim IsSuccess As Boolean
            Dim WHID As WH_InputDocH
            Dim WHDI As WH_InputDocD
            Dim DocNo_ As String
            Dim WH_InputDocH_ID_ As Int64

            Try

                ' Writes the main row. A PR_InvoiceD_ID_ of -1 becomes NULL in Insert_2, which
                ' makes the row top-level, so it counts in the header totals.
                IsSuccess = Me.Insert_2(PR_InvoiceH_ID_, _
                                       CM_Good_ID_, _
                                       CM_GoodTechnicalNoH_ID_, _
                                       CM_MeasureUnit_ID_, _
                                       PR_InvoiceD_ID_, _
                                       PR_Fix_PercentOrPrice_ID_Discount_, _
                                       PR_Fix_PercentOrPrice_ID_Tax_, _
                                       DiscountPercent_, _
                                       DiscountTot_, _
                                       TaxPercent_, _
                                       TaxTot_, _
                                       Quantity_, _
                                       UnitPrice_, _
                                       RowDesc_, _
                                       UniqueIdentifierValue_)

                If IsSuccess = False Then
                    Exit Function
                End If

                ' The new RowID is recovered through the UniqueIdentifierValue_ just written,
                ' which is why every row this method inserts gets its own identifier string. The
                ' RowID becomes the parent link for component rows and is also handed to the
                ' warehouse detail.
                RowID_ = General.Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

                WHID = New WH_InputDocH(Transaction_, Connection_)
                ' A result of -1 means no warehouse input header was found for this invoice. In
                ' that case no warehouse detail is written and the method goes on to component
                ' expansion.
                WH_InputDocH_ID_ = WHID.Get_RowID(InputDocTypes.PurchaseInvoice, PR_InvoiceH_ID_, True)
                If WH_InputDocH_ID_ <> -1 Then

                    ' A fresh identifier string is generated for the warehouse detail's DocNo_
                    ' argument, separate from the invoice row's UniqueIdentifierValue_.
                    DocNo_ = General.Functions.Get_UniqueIdentifier.ToString

                    WHDI = New WH_InputDocD(Transaction_, Connection_)
                    ' Passes the same good, technical number, unit, quantity and unit price as the
                    ' invoice row, plus this row's RowID_, on the shared connection and
                    ' transaction.
                    IsSuccess = WHDI.Insert_(WH_InputDocH_ID_, _
                                            CM_Good_ID_, _
                                            CM_GoodTechnicalNoH_ID_, _
                                            CM_MeasureUnit_ID_, _
                                            -1, _
                                            Quantity_, _
                                            UnitPrice_, _
                                            RowID_, _
                                            "", _
                                            DocNo_)
                    If IsSuccess = False Then
                        Exit Function
                    End If

                End If

                Dim CM_Good As New CM_Good
                Dim CM_GoodComponents As CM_GoodComponents
                Dim CM_GoodComponents_Select_All As DataTable
                Dim NewCM_Good_ID_ As Int64
                Dim NewCM_MeasureUnit_ID_ As Int64
                Dim ComponentQuantity_ As Decimal
                Dim NewQuantity_ As Decimal
                Dim UniqueIdentifierValue As String

                ' Only goods whose type is CmFixGoodType1.Set are expanded. For any other type the
                ' method returns True after the main row and the optional warehouse row.
                If CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = CmFixGoodType1.Set Then

                    CM_GoodComponents = New CM_GoodComponents
                    ' Loads the component list of the purchased good. Each returned row yields one
                    ' child detail row.
                    CM_GoodComponents_Select_All = CM_GoodComponents.Select_All(CM_Good_ID_, "")

                    '--- Insert to Detail ---
                    For i As Integer = 0 To CM_GoodComponents_Select_All.Rows.Count - 1

                        ' Reads the component good, its unit and its per-set quantity from the
                        ' component row. The column names CM_Good_ID_Component and
                        ' ComponentQuantity belong to the components table.
                        NewCM_Good_ID_ = CType(Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)("CM_Good_ID_Component"), -1), Int64)
                        NewCM_MeasureUnit_ID_ = CType(Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)(Me.CM_MeasureUnit_ID), -1), Int64)
                        ComponentQuantity_ = Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)("ComponentQuantity"), -1)
                        UniqueIdentifierValue = General.Functions.Get_UniqueIdentifier.ToString

                        ' The component quantity scales with the purchased quantity. For example,
                        ' buying 3 sets of a good with 4 units of a component per set gives a
                        ' child row with quantity 12.
                        NewQuantity_ = Quantity_ * ComponentQuantity_

                        ' Child rows carry RowID_ as PR_InvoiceD_ID, mode 2 for discount and tax,
                        ' zero discount, tax and unit price, and an empty description. Their
                        ' totals are therefore 0, and the header summary skips them because their
                        ' parent link is not NULL.
                        IsSuccess = Me.Insert_2(PR_InvoiceH_ID_, _
                                                NewCM_Good_ID_, _
                                                -1, _
                                                NewCM_MeasureUnit_ID_, _
                                                RowID_, _
                                                2, _
                                                2, _
                                                0, _
                                                0, _
                                                0, _
                                                0, _
                                                NewQuantity_, _
                                                0, _
                                                "", _
                                                UniqueIdentifierValue)

                        If IsSuccess = False Then
                            Exit Function
                        End If

                    Next

                End If


                Insert_ = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            End Try

        End Function

        ''' <summary>
        ''' Writes one PR_InvoiceD row with its derived totals, then recomputes the header. Both
        ''' Insert_ (for main and component rows) and Update_ (for component rows) call it.
        ''' </summary>
        Private Function Insert_2(ByVal PR_InvoiceH_ID_ As Int64, _
                                  ByVal CM_Good_ID_ As Int64, _
                                  ByVal CM_GoodTechnicalNoH_ID_ As Object, _
                                  ByVal CM_MeasureUnit_ID_ As Int64, _
                                  ByVal PR_InvoiceD_ID_ As Object, _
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


            ' Returns False unless both the insert and the header recomputation succeed. Errors
            ' are recorded in Err_ under the routine name Insert_, the same label the public
            ' method uses.
            Insert_2 = False

            Dim ComCmd As New SqlClient.SqlCommand

            Try

                ' Callers pass -1 for "no technical number" or "no parent row". These become
                ' DBNull so the columns are stored as NULL; the top-level filter on PR_InvoiceD_ID
                ' IS NULL depends on that.
                If CM_GoodTechnicalNoH_ID_ = -1 Then
                    CM_GoodTechnicalNoH_ID_ = System.DBNull.Value
                End If

                If PR_InvoiceD_ID_ = -1 Then
                    PR_InvoiceD_ID_ = System.DBNull.Value
                End If

                ' Totals are derived here rather than taken from the caller. Example: quantity 5
                ' at 20 gives 100; with DiscountTot_ 10 and TaxTot_ 9, TotalPriceAfterDiscount is
                ' 90 and PayableTot is 99. DiscountPercent_ and TaxPercent_ are stored as given
                ' and not used in these sums.
                Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
                Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
                Dim PayableTot_ As Decimal = TotalPrice_ + TaxTot_ - DiscountTot_

                ' Each row is stamped with the company of PublicVariables.CurrentCompanyInfo_, not
                ' with a value from the caller.
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)

                ' Columns_Names and Columns_Values are paired by position, so adding or moving a
                ' column means changing both arrays at the same index.
                Dim Columns_Names As Object() = {GN_Company_ID, _
                                                PR_InvoiceH_ID, _
                                                PR_InvoiceD_ID, _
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
                Dim Columns_Values As Object() = {GN_Company_ID_, _
                                                    PR_InvoiceH_ID_, _
                                                    PR_InvoiceD_ID_, _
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

                ' The builder creates the INSERT from the two arrays. Connection and transaction
                ' are attached afterwards so the row joins the caller's unit of work.
                ComCmd = SQL_Builder.Build_Insert_Command(TableName_, Columns_Names, Columns_Values)
                ComCmd.Connection = Connection_
                ComCmd.Transaction = Transaction_
                ' Timeout in seconds for the insert.
                ComCmd.CommandTimeout = 300

                ComCmd.ExecuteNonQuery()

                ' The header summary is recomputed after every row, including each component row.
                ' After the last insert the header therefore reflects all rows written so far in
                ' this transaction.
                If Update_SummurizeInHeader(PR_InvoiceH_ID_) = False Then
                    Exit Function
                End If

                Insert_2 = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ComCmd.Dispose()

            End Try

        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Replaces an existing line. It first deletes the row's component children, then updates
        ''' the row itself, then regenerates children if the new good is a Set. Quantity_ comes
        ''' right after the unit id here, unlike the argument order of Insert_.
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

            ' Same failure convention as Insert_: False on the first failed step, with the error
            ' recorded in Err_. Earlier deletes stay in Transaction_.
            Update_ = False

            Dim IsSuccess As Boolean

            Try

                ' Delete_2 removes only the rows whose PR_InvoiceD_ID equals RowID_, leaving the
                ' row itself in place. Clearing them first lets the regeneration below match the
                ' current good and quantity.
                IsSuccess = Me.Delete_2(RowID_)

                If IsSuccess = False Then
                    Exit Function
                End If

                ' Updates the row's own values. Its parent link, header, company and identifier
                ' columns are not touched.
                IsSuccess = Me.Update_2(RowID_, _
                                        CM_Good_ID_, _
                                        CM_GoodTechnicalNoH_ID_, _
                                        CM_MeasureUnit_ID_, _
                                        Quantity_, _
                                        PR_Fix_PercentOrPrice_ID_Discount_, _
                                        PR_Fix_PercentOrPrice_ID_Tax_, _
                                        DiscountPercent_, _
                                        DiscountTot_, _
                                        TaxPercent_, _
                                        TaxTot_, _
                                        UnitPrice_, _
                                        RowDesc_)

                If IsSuccess = False Then
                    Exit Function
                End If

                Dim CM_Good As New CM_Good
                Dim CM_GoodComponents As CM_GoodComponents
                Dim CM_GoodComponents_Select_All As DataTable
                Dim NewCM_Good_ID_ As Int64
                Dim NewCM_MeasureUnit_ID_ As Int64
                Dim ComponentQuantity_ As Decimal
                Dim NewQuantity_ As Decimal
                Dim UniqueIdentifierValue As String
                ' Stays -1 unless the good is a Set, because the header id is needed only for the
                ' component inserts.
                Dim PR_InvoiceH_ID_ As Int64 = -1

                If CM_Good.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = CmFixGoodType1.Set Then

                    ' Component rows point to the row being updated, so a later Delete_2 or
                    ' Select_All_2 on this RowID finds them.
                    Dim PR_InvoiceD_ID_ As Int64 = RowID_

                    ' The header id is read from the database here because Update_ does not
                    ' receive it as an argument.
                    PR_InvoiceH_ID_ = Get_PR_InvoiceH_ID(RowID_)

                    CM_GoodComponents = New CM_GoodComponents
                    CM_GoodComponents_Select_All = CM_GoodComponents.Select_All(CM_Good_ID_, "")

                    '--- Insert to Detail ---
                    For i As Integer = 0 To CM_GoodComponents_Select_All.Rows.Count - 1

                        NewCM_Good_ID_ = CType(Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)("CM_Good_ID_Component"), -1), Int64)
                        NewCM_MeasureUnit_ID_ = CType(Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)(Me.CM_MeasureUnit_ID), -1), Int64)
                        ComponentQuantity_ = Validating.GetNumericValue(CM_GoodComponents_Select_All.Rows(i)("ComponentQuantity"), -1)
                        UniqueIdentifierValue = General.Functions.Get_UniqueIdentifier.ToString

                        ' Same scaling as in Insert_. For example, changing the quantity from 2 to
                        ' 5 with 3 units per set changes the component row from 6 to 15, because
                        ' the old children were deleted and these are new.
                        NewQuantity_ = Quantity_ * ComponentQuantity_

                        IsSuccess = Me.Insert_2(PR_InvoiceH_ID_, _
                                                NewCM_Good_ID_, _
                                                -1, _
                                                NewCM_MeasureUnit_ID_, _
                                                PR_InvoiceD_ID_, _
                                                2, _
                                                2, _
                                                0, _
                                                0, _
                                                0, _
                                                0, _
                                                NewQuantity_, _
                                                0, _
                                                "", _
                                                UniqueIdentifierValue)

                        If IsSuccess = False Then
                            Exit Function
                        End If

                    Next

                End If

                Update_ = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            End Try

        End Function

        ''' <summary>
        ''' Updates the editable columns of one row by RowID and recomputes the header.
        ''' PR_InvoiceH_ID, PR_InvoiceD_ID, GN_Company_ID and UniqueIdentifierValue are left as they
        ''' were.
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

            Dim ComCmd As New SqlClient.SqlCommand

            Try

                ' As in Insert_2, -1 means no technical number and is stored as NULL.
                If CM_GoodTechnicalNoH_ID_ = -1 Then
                    CM_GoodTechnicalNoH_ID_ = System.DBNull.Value
                End If

                ' Same derivation as in Insert_2, so a line's TotalPrice, TotalPriceAfterDiscount
                ' and PayableTot stay consistent whichever path wrote it.
                Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
                Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
                Dim PayableTot_ As Decimal = TotalPrice_ + TaxTot_ - DiscountTot_

                Dim Columns_Names As Object() = {CM_Good_ID, _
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

                Dim Columns_Values As Object() = {CM_Good_ID_, _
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

                ' The WHERE text refers to @RowID, so that parameter has to be added to the built
                ' command before it runs.
                ComCmd = SQL_Builder.Build_Update_Command(TableName_, Columns_Names, Columns_Values, "(RowID = @RowID)")
                ComCmd.Connection = Connection_
                ComCmd.Transaction = Transaction_
                ComCmd.CommandTimeout = 300

                ComCmd.Parameters.AddWithValue("@RowID", RowID_)
                ComCmd.ExecuteNonQuery()

                ' Looks up the header after the update, on a separate READ UNCOMMITTED connection.
                ' If the row is not found the method returns False, although the update has
                ' already executed in Transaction_.
                Dim PR_InvoiceH_ID_ As Int64 = Get_PR_InvoiceH_ID(RowID_)
                If PR_InvoiceH_ID_ = -1 Then
                    Exit Function
                End If

                If Update_SummurizeInHeader(PR_InvoiceH_ID_) = False Then
                    Exit Function
                End If

                Update_2 = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                ComCmd.Dispose()
            End Try

        End Function

#End Region

#Region "Update SummurizeInHeader"

        ''' <summary>
        ''' Recomputes the item sums, header discount and tax, percentage-based increases and
        ''' decreases, the payable total and the detail count for one invoice header, all in a
        ''' single T-SQL batch. It runs on Connection_ and Transaction_, so it sees rows written
        ''' earlier in the same transaction.
        ''' </summary>
        Public Function Update_SummurizeInHeader(ByVal PR_InvoiceH_ID_ As Int64) As Boolean

            Update_SummurizeInHeader = False

            Dim ComCmd As New SqlClient.SqlCommand

            Try

                Dim CmdText As String = ""

                ' @CountDetail keeps the COUNT(*) of top-level rows. That can differ from
                ' Get_Count_RowID, which also counts component rows.
                CmdText &= "DECLARE @CountDetail AS INT = 0" & vbNewLine

                ' The money variables use the configured number of decimal places, for example
                ' DECIMAL(19,2) when DecimalPlaceInMoney is 2. Otherwise they use scale 0, so the
                ' sums are held without a fractional part before being written to the header.
                If PublicVariables.AppSettings_.IsDecimalPlaceInMoney = True Then
                    CmdText &= "DECLARE @SumItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @SumDiscountItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @SumTaxItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @PayableTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @DiscountTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                    CmdText &= "DECLARE @TaxTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbNewLine
                Else
                    CmdText &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & vbNewLine
                    CmdText &= "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & vbNewLine
                End If

                ' Working copies of the header's discount and tax mode and percentages. They are
                ' filled by the SELECT on PR_InvoiceH below.
                CmdText &= "DECLARE @PR_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & vbNewLine
                CmdText &= "DECLARE @PR_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & vbNewLine
                CmdText &= "DECLARE @DiscountPercent_H AS FLOAT" & vbNewLine
                CmdText &= "DECLARE @TaxPercent_H AS FLOAT" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Sums only top-level rows, since component rows have a parent link. With no
                ' matching rows, ISNULL turns the SUMs into 0 and COUNT(*) gives 0.
                CmdText &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & vbNewLine
                CmdText &= ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & vbNewLine
                CmdText &= ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & vbNewLine
                CmdText &= ",@CountDetail = COUNT(*)" & vbNewLine
                CmdText &= "FROM dbo.PR_InvoiceD A" & vbNewLine
                CmdText &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= "AND (A.PR_InvoiceD_ID IS NULL)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' A NULL mode on the header is read as 2 and a NULL percent as 0. If the header
                ' row does not exist the variables stay NULL, and neither percentage branch runs.
                CmdText &= "SELECT @PR_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Discount,2)" & vbNewLine
                CmdText &= ",@PR_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Tax,2)" & vbNewLine
                CmdText &= ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & vbNewLine
                CmdText &= ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & vbNewLine
                CmdText &= "FROM PR_InvoiceH A" & vbNewLine
                CmdText &= "WHERE (A.RowID = @PR_InvoiceH_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Only in mode 1 is the header discount derived from a percentage. In any other
                ' mode the stored DiscountTot on the header is kept and read back below.
                CmdText &= "IF @PR_Fix_PercentOrPrice_ID_Discount_H = 1" & vbNewLine
                CmdText &= "BEGIN" & vbNewLine
                ' A percentage is applied only to a positive item sum; otherwise the discount is
                ' reset to 0. Example: SumItemTot 1000 with DiscountPercent_H 5 gives DiscountTot
                ' 50.
                CmdText &= vbTab & "IF @SumItemTot > 0" & vbNewLine
                CmdText &= vbTab & "BEGIN" & vbNewLine
                CmdText &= vbTab & vbTab & "UPDATE PR_InvoiceH" & vbNewLine
                CmdText &= vbTab & vbTab & "SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & vbNewLine
                CmdText &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= vbTab & "END" & vbNewLine
                CmdText &= vbTab & "ELSE" & vbNewLine
                CmdText &= vbTab & "BEGIN" & vbNewLine
                CmdText &= vbTab & vbTab & "UPDATE PR_InvoiceH" & vbNewLine
                CmdText &= vbTab & vbTab & "SET DiscountTot = 0" & vbNewLine
                CmdText &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= vbTab & "END" & vbNewLine
                CmdText &= "END" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Same rule for the header tax. Mode 1 with TaxPercent_H 9 on an item sum of 1000
                ' gives TaxTot 90; other modes keep the stored amount.
                CmdText &= "IF @PR_Fix_PercentOrPrice_ID_Tax_H = 1" & vbNewLine
                CmdText &= "BEGIN" & vbNewLine
                CmdText &= vbTab & "IF @SumItemTot > 0" & vbNewLine
                CmdText &= vbTab & "BEGIN" & vbNewLine
                CmdText &= vbTab & vbTab & "UPDATE PR_InvoiceH" & vbNewLine
                CmdText &= vbTab & vbTab & "SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & vbNewLine
                CmdText &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= vbTab & "END" & vbNewLine
                CmdText &= vbTab & "ELSE" & vbNewLine
                CmdText &= vbTab & "BEGIN" & vbNewLine
                CmdText &= vbTab & vbTab & "UPDATE PR_InvoiceH" & vbNewLine
                CmdText &= vbTab & vbTab & "SET TaxTot = 0" & vbNewLine
                CmdText &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= vbTab & "END" & vbNewLine
                CmdText &= "END" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Reads the discount and tax back after the conditional updates, so the payable
                ' total below uses either the freshly derived or the stored amounts.
                CmdText &= "SELECT @DiscountTot = A.DiscountTot" & vbNewLine
                CmdText &= ",@TaxTot = A.TaxTot" & vbNewLine
                CmdText &= "FROM PR_InvoiceH A" & vbNewLine
                CmdText &= "WHERE (A.RowID = @PR_InvoiceH_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Percentage rows (mode 1) among the invoice increases are rebased on the new item
                ' sum. For example, 2 percent of 1000 becomes 20. Rows in other modes keep their
                ' stored amount.
                CmdText &= "UPDATE PR_InvoiceIncrease" & vbNewLine
                CmdText &= "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & vbNewLine
                CmdText &= "WHERE (PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Same rebasing for invoice decreases. It has to run before the sums below so that
                ' they include the new amounts.
                CmdText &= "UPDATE PR_InvoiceDecrease" & vbNewLine
                CmdText &= "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & vbNewLine
                CmdText &= "WHERE (PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine
                CmdText &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Sums every increase row of the invoice, whatever its mode. ISNULL gives 0 when
                ' the invoice has none.
                CmdText &= "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & vbNewLine
                CmdText &= "FROM PR_InvoiceIncrease A" & vbNewLine
                CmdText &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                CmdText &= "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & vbNewLine
                CmdText &= "FROM PR_InvoiceDecrease A" & vbNewLine
                CmdText &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Example: items 1000, item tax 90, increases 20, header tax 0, item discounts 30,
                ' decreases 10, header discount 50 gives (1000+90+20+0) minus (30+10+50), which is
                ' 1020.
                CmdText &= "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & vbNewLine

                CmdText &= "" & vbNewLine
                ' Writes all the computed figures to the header in one UPDATE. DiscountTot and
                ' TaxTot were already set by the branches above when the mode was 1.
                CmdText &= "UPDATE dbo.PR_InvoiceH" & vbNewLine
                CmdText &= "SET SumItemTot = @SumItemTot" & vbNewLine
                CmdText &= ",SumDiscountItemTot = @SumDiscountItemTot" & vbNewLine
                CmdText &= ",SumTaxItemTot = @SumTaxItemTot" & vbNewLine
                CmdText &= ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & vbNewLine
                CmdText &= ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & vbNewLine
                CmdText &= ",PayableTot = @PayableTot" & vbNewLine
                CmdText &= ",CountDetail = @CountDetail" & vbNewLine
                CmdText &= "WHERE (RowID = @PR_InvoiceH_ID)" & vbNewLine

                ComCmd.Connection = Connection_
                ComCmd.Transaction = Transaction_
                ComCmd.CommandTimeout = 300
                ComCmd.CommandText = CmdText

                ' The only parameter. Every statement in the batch filters on this header id.
                ComCmd.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

                ComCmd.ExecuteNonQuery()

                Update_SummurizeInHeader = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With
            Finally
                ComCmd.Dispose()
            End Try

        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Removes one line together with its component children. Children go first, then the row
        ''' itself; each deletion also recomputes the header totals.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Delete_ = False

            Dim IsSuccess As Boolean

            Try

                ' Deletes the rows whose PR_InvoiceD_ID equals RowID_. For a row that is not a Set
                ' there are none, and this step succeeds without deleting anything.
                IsSuccess = Me.Delete_2(RowID_)
                If IsSuccess = False Then
                    Exit Function
                End If

                ' Deletes the row itself, which triggers one more header recomputation.
                IsSuccess = Me.Delete_3(RowID_)
                If IsSuccess = False Then
                    Exit Function
                End If

                Delete_ = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            End Try

        End Function

        ''' <summary>
        ''' The argument is the parent's RowID. Each child is deleted through Delete_3 so that the
        ''' header is recomputed after each removal.
        ''' </summary>
        Private Function Delete_2(ByVal PR_InvoiceD_ID_ As Int64) As Boolean

            Delete_2 = False

            Try

                ' Select_All_2 reads on its own READ UNCOMMITTED connection, so it also lists
                ' children inserted in the still-open Transaction_. If it throws, the exception is
                ' caught below and the method returns False.
                Dim Temp_Select_All As DataTable = Me.Select_All_2(PR_InvoiceD_ID_, "")

                For i As Integer = 0 To Temp_Select_All.Rows.Count - 1
                    ' A child whose RowID cannot be read yields -1. Delete_3 then finds no header
                    ' for it and returns False, which stops the loop.
                    Dim SubRowID_ As Int64 = CType(Validating.GetNumericValue(Temp_Select_All.Rows(i)(Me.RowID), -1), Int64)
                    If Me.Delete_3(SubRowID_) = False Then
                        Exit Function
                    End If
                Next

                Delete_2 = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_2"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_2"
                End With
            End Try

        End Function

        Private Function Delete_3(ByVal RowID_ As Int64) As Boolean

            ' Returns False if the row has no header, if the delete fails, or if the recomputation
            ' fails.
            Delete_3 = False

            Dim ComCmd As New SqlClient.SqlCommand

            Try

                Dim Columns_Names As Object() = {Me.RowID}
                Dim Columns_Values As Object() = {RowID_}

                ' The DELETE is built as a match on RowID only, using the paired name and value
                ' arrays.
                ComCmd = SQL_Builder.Build_Delete_Command(TableName_, Columns_Names, Columns_Values)
                ComCmd.Connection = Connection_
                ComCmd.Transaction = Transaction_
                ComCmd.CommandTimeout = 300

                ' The header id must be read before the delete, because afterwards the row is
                ' gone. When it is -1 the method exits and the DELETE is never run.
                Dim PR_InvoiceH_ID_ As Int64 = Get_PR_InvoiceH_ID(RowID_)
                If PR_InvoiceH_ID_ = -1 Then
                    Exit Function
                End If

                ComCmd.ExecuteNonQuery()

                ' Recomputes the header so that its sums and CountDetail no longer include the
                ' removed row.
                If Update_SummurizeInHeader(PR_InvoiceH_ID_) = False Then
                    Exit Function
                End If

                Delete_3 = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_3"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_3"
                End With
            Finally
                ComCmd.Dispose()
            End Try

        End Function

        '--- For Delete by Master ---
        Public Function Delete_4(ByVal PR_InvoiceH_ID_ As Int64) As Boolean

            ' Deletes every line of one invoice header, for use when the header itself is removed.
            ' It stops and returns False at the first line that fails.
            Delete_4 = False

            Try

                ' Select_All lists only top-level rows. Component rows are removed through Delete_
                ' on their parent instead of being deleted on their own.
                Dim Temp_Select_All As DataTable = Me.Select_All(PR_InvoiceH_ID_, "")

                For i As Integer = 0 To Temp_Select_All.Rows.Count - 1

                    Dim RowID_ As Int64 = CType(Validating.GetNumericValue(Temp_Select_All.Rows(i)(Me.RowID), -1), Int64)

                    ' Each call removes the line's children, then the line, recomputing the header
                    ' after every single deletion.
                    If Me.Delete_(RowID_) = False Then
                        Exit Function
                    End If

                Next

                Delete_4 = True

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_4"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_4"
                End With
            End Try

        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' Returns the raw PR_InvoiceD row with the given RowID, read on a separate connection. If
        ''' there is no match the table is empty.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim Temp_Ds As New DataSet
            Dim Temp_Da As New SqlClient.SqlDataAdapter
            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Temp_Cn.Open()

                ' The builder produces a SELECT on the table with this filter text, so the @RowID
                ' parameter has to be added to the returned command.
                Temp_Cm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Temp_Cm.Connection = Temp_Cn
                ' Timeout in seconds, much longer than the 300 used for writes.
                Temp_Cm.CommandTimeout = 2000

                Temp_Cm.Parameters.AddWithValue("@RowID", RowID_)
                Temp_Da.SelectCommand = Temp_Cm
                Temp_Da.Fill(Temp_Ds)

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Unlike the write methods, the Select methods record the error in Err_ and then
                ' rethrow it, so callers get an exception rather than a result value.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                Temp_Cm.Dispose()
                Temp_Da.Dispose()
                ' The connection is closed in Finally so that it is released even when Fill
                ' throws.
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

            Return Temp_Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns the top-level lines of one invoice with the good name, unit name, technical
        ''' number, default-system barcode and number of component children. Where_ can narrow the
        ''' result further.
        ''' </summary>
        Public Function Select_All(ByVal PR_InvoiceH_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Temp_Ds As New DataSet
            Dim Temp_Da As New SqlClient.SqlDataAdapter
            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Dim CmdText As String = ""

                ' Looks up the company's default coding system once, for the barcode join. If
                ' there is none the variable stays NULL, no code row matches, and Barcode comes
                ' back NULL.
                CmdText &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                CmdText &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                CmdText &= "FROM CM_CodingSystems CS" & vbNewLine
                CmdText &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                CmdText &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                Dim SubCmdText As String = ""

                SubCmdText &= "SELECT A.*" & vbNewLine
                SubCmdText &= ",GC.Barcode" & vbNewLine
                SubCmdText &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SubCmdText &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SubCmdText &= ",GTNH.TechnicalNo" & vbNewLine

                ' Count_DocD is the number of component rows attached to each line, which is 0 for
                ' goods that were not expanded.
                SubCmdText &= ",(SELECT COUNT(*) FROM PR_InvoiceD DD WHERE (DD.PR_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine

                SubCmdText &= "FROM PR_InvoiceD A " & vbNewLine
                ' LEFT JOINs keep a line even when its good, unit, code or technical number has no
                ' matching row; the missing columns are NULL.
                SubCmdText &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine

                SubCmdText &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine
                SubCmdText &= "AND (A.PR_InvoiceD_ID IS NULL)" & vbNewLine

                SubCmdText &= "" & vbNewLine

                Dim MainCmdText As String = ""

                ' The read runs on its own connection outside Transaction_. READ UNCOMMITTED lets
                ' it see rows the open transaction has written without waiting on their locks.
                MainCmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                MainCmdText &= CmdText & vbNewLine

                MainCmdText &= "SELECT * FROM " & vbNewLine

                ' Wrapping the query as derived table Q lets Where_ filter on computed or aliased
                ' columns such as Count_DocD or CM_Good_ID_N.
                MainCmdText &= "(" & SubCmdText & ")Q" & vbNewLine

                MainCmdText &= "WHERE (1=1) " & vbNewLine

                ' Where_ is appended as is after WHERE (1=1). It therefore has to be empty or a
                ' fragment that starts with AND or OR and names columns of Q.
                MainCmdText &= Where_ & vbNewLine
                MainCmdText &= "" & vbNewLine

                Temp_Cn.Open()

                Temp_Cm.Connection = Temp_Cn
                Temp_Cm.CommandTimeout = 2000
                Temp_Cm.CommandType = CommandType.Text
                Temp_Cm.CommandText = MainCmdText
                With Temp_Cm
                    .Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)
                    ' The company id feeds only the coding-system lookup; the line filter itself
                    ' uses just the header id.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                Temp_Da.SelectCommand = Temp_Cm
                Temp_Da.Fill(Temp_Ds)

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Temp_Cm.Dispose()
                Temp_Da.Dispose()
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

            ' The assignment SELECT and the SET statement return no result set, so Tables(0) holds
            ' the final SELECT.
            Return Temp_Ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns the component rows whose parent is the given detail RowID, with the same joined
        ''' columns and Where_ handling as Select_All.
        ''' </summary>
        Public Function Select_All_2(ByVal PR_InvoiceD_ID_ As Int64, ByVal Where_ As String) As DataTable

            Dim Temp_Ds As New DataSet
            Dim Temp_Da As New SqlClient.SqlDataAdapter
            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Dim CmdText As String = ""

                CmdText &= "DECLARE @CM_CodingSystems_ID AS INT" & vbNewLine
                CmdText &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbNewLine
                CmdText &= "FROM CM_CodingSystems CS" & vbNewLine
                CmdText &= "WHERE (CS.IsDefault = 1)" & vbNewLine
                CmdText &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbNewLine

                CmdText &= "" & vbNewLine
                Dim SubCmdText As String = ""

                SubCmdText &= "SELECT A.*" & vbNewLine
                SubCmdText &= ",GC.Barcode" & vbNewLine
                SubCmdText &= ",G.RowName AS CM_Good_ID_N" & vbNewLine
                SubCmdText &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbNewLine
                SubCmdText &= ",GTNH.TechnicalNo" & vbNewLine

                SubCmdText &= ",(SELECT COUNT(*) FROM PR_InvoiceD DD WHERE (DD.PR_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbNewLine

                SubCmdText &= "FROM PR_InvoiceD A " & vbNewLine
                SubCmdText &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbNewLine
                SubCmdText &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbNewLine

                ' This filter has no IS NULL condition, so only child rows match, and no header id
                ' is involved.
                SubCmdText &= "WHERE (A.PR_InvoiceD_ID = @PR_InvoiceD_ID)" & vbNewLine

                SubCmdText &= "" & vbNewLine

                Dim MainCmdText As String = ""

                MainCmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                MainCmdText &= CmdText & vbNewLine

                MainCmdText &= "SELECT * FROM " & vbNewLine

                MainCmdText &= "(" & SubCmdText & ")Q" & vbNewLine

                MainCmdText &= "WHERE (1=1) " & vbNewLine

                MainCmdText &= Where_ & vbNewLine
                MainCmdText &= "" & vbNewLine

                Temp_Cn.Open()

                Temp_Cm.Connection = Temp_Cn
                Temp_Cm.CommandTimeout = 2000
                Temp_Cm.CommandType = CommandType.Text
                Temp_Cm.CommandText = MainCmdText
                With Temp_Cm
                    .Parameters.AddWithValue("@PR_InvoiceD_ID", PR_InvoiceD_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                End With

                Temp_Da.SelectCommand = Temp_Cm
                Temp_Da.Fill(Temp_Ds)

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All_2"
                End With
                Throw
            Finally
                Temp_Cm.Dispose()
                Temp_Da.Dispose()
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

            Return Temp_Ds.Tables(0)

        End Function

#End Region

#Region "Get"

        ''' <summary>
        ''' Returns the header id of one detail row, or -1 when the row does not exist or the query
        ''' fails. Errors are recorded in Err_ but not rethrown.
        ''' </summary>
        Public Function Get_PR_InvoiceH_ID(ByVal RowID_ As Int64) As Int64

            Get_PR_InvoiceH_ID = -1

            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Dim CmdText As String = ""

                ' This lookup uses its own connection, not Transaction_. READ UNCOMMITTED lets it
                ' see rows the caller's open transaction has just inserted or updated.
                CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                CmdText &= "SELECT PR_InvoiceH_ID " & vbNewLine
                CmdText &= "FROM PR_InvoiceD A" & vbNewLine
                CmdText &= "WHERE (A.RowID = @RowID)" & vbNewLine

                CmdText &= "" & vbNewLine

                Temp_Cn.Open()

                Temp_Cm.Connection = Temp_Cn
                Temp_Cm.CommandTimeout = 2000
                Temp_Cm.CommandType = CommandType.Text
                Temp_Cm.CommandText = CmdText

                Temp_Cm.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar returns Nothing when no row matches; that case is handled here
                ' together with the -1 argument.
                Get_PR_InvoiceH_ID = CLng(Validating.GetNumericValue(Temp_Cm.ExecuteScalar, -1))

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_PR_InvoiceH_ID"
                End With
            Finally
                Temp_Cm = Nothing
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

        End Function

        ''' <summary>
        ''' Returns the good id of one detail row, or -1 on no match or error, with the same
        ''' connection and isolation setup as Get_PR_InvoiceH_ID.
        ''' </summary>
        Public Function Get_CM_Good_ID(ByVal RowID_ As Int64) As Int64

            Get_CM_Good_ID = -1

            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Dim CmdText As String = ""

                CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                CmdText &= "SELECT CM_Good_ID " & vbNewLine
                CmdText &= "FROM PR_InvoiceD A" & vbNewLine
                CmdText &= "WHERE (A.RowID = @RowID)" & vbNewLine

                CmdText &= "" & vbNewLine

                Temp_Cn.Open()

                Temp_Cm.Connection = Temp_Cn
                Temp_Cm.CommandTimeout = 2000
                Temp_Cm.CommandType = CommandType.Text
                Temp_Cm.CommandText = CmdText

                Temp_Cm.Parameters.AddWithValue("@RowID", RowID_)

                Get_CM_Good_ID = CLng(Validating.GetNumericValue(Temp_Cm.ExecuteScalar, -1))

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
                End With
            Finally
                Temp_Cm = Nothing
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

        End Function

        ''' <summary>
        ''' Counts every detail row of a header, component rows included. It can therefore exceed
        ''' the CountDetail stored on the header, which counts only top-level rows.
        ''' </summary>
        Public Function Get_Count_RowID(ByVal PR_InvoiceH_ID_ As Int64) As Int64

            Get_Count_RowID = -1

            Dim Temp_Cn As New SqlConnection(CnString)
            Dim Temp_Cm As New SqlCommand

            Try

                Dim CmdText As String = ""

                CmdText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine

                CmdText &= "SELECT COUNT(A.RowID) " & vbNewLine
                CmdText &= "FROM PR_InvoiceD A" & vbNewLine
                CmdText &= "WHERE (A.PR_InvoiceH_ID = @PR_InvoiceH_ID)" & vbNewLine

                CmdText &= "" & vbNewLine

                Temp_Cn.Open()

                Temp_Cm.Connection = Temp_Cn
                ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies
                ' instead of the 2000 used by the other reads.
                Temp_Cm.CommandType = CommandType.Text
                Temp_Cm.CommandText = CmdText

                Temp_Cm.Parameters.AddWithValue("@PR_InvoiceH_ID", PR_InvoiceH_ID_)

                ' COUNT returns 0 for a header with no rows. -1 is returned only when an error is
                ' caught.
                Get_Count_RowID = CLng(Validating.GetNumericValue(Temp_Cm.ExecuteScalar, -1))

            Catch SQLExc As SqlException
                With Err_
                    .ErrDesc = SQLExc.Message
                    .ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                Temp_Cm = Nothing
                If Temp_Cn.State = ConnectionState.Open Then Temp_Cn.Close()
            End Try

        End Function

#End Region

    End Class

End Namespace
