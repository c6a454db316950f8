Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports ERP_DatabaseLayer.General
Imports ERP_DatabaseLayer.Purchase
Imports ERP_DatabaseLayer.Warehouse
Imports ERP_DatabaseLayer.CommodityManagement


Namespace Purchase

''' <summary>
''' Holds the detail rows of a purchase invoice return and keeps their header in step. Writes go
''' through the Transaction_ and Connection_ that the caller supplies. Each row insert, update or
''' delete ends by rebuilding the header totals. Reads open their own connection. A row whose
''' PR_InvoiceReturnD_ID is null is a top-level item. A row whose PR_InvoiceReturnD_ID holds another
''' row's RowID is a component generated from that item, with zero price. Write methods record
''' failures in Err_ and return False instead of throwing.
''' </summary>
Public Class PR_InvoiceReturnD

#Region "Class Members"

  ''' <summary>
  ''' Prefix joined to a method name to fill Err_.ErrRutine, so a recorded error names the routine
  ''' it came from.
  ''' </summary>
  Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnD."

#Region "Table Attributes"

  ''' <summary>
  ''' Table that every builder command in this class targets; the same name is also written directly
  ''' into the SQL text of the summary and select queries, so renaming it means changing both.
  ''' </summary>
  Public Const TableName_ As String = "PR_InvoiceReturnD"

    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"

    ''' <summary>
    ''' Header this row belongs to; generated component rows carry the same header as their parent
    ''' item.
    ''' </summary>
    Public Const PR_InvoiceReturnH_ID As String = "PR_InvoiceReturnH_ID"
    ''' <summary>
    ''' Parent link to another row's RowID. Null marks a top-level item. The header sums and
    ''' Select_All filter on IS NULL, so component rows never add to the money totals. Select_All_2
    ''' finds components by this value.
    ''' </summary>
    Public Const PR_InvoiceReturnD_ID As String = "PR_InvoiceReturnD_ID"

    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID"
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"

    ''' <summary>
    ''' Stored per row. In the header, the column of the same name set to 1 makes
    ''' Update_SummurizeInHeader calculate the amount as a percentage. Generated component rows
    ''' always get 2 for both discount and tax.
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
    ''' <summary>
    ''' Random identifier written with each new row so that Insert_ can find the RowID the database
    ''' assigned, through Functions.Get_RowID_By_UniqueIdentifier.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

  ''' <summary>
  ''' Used by all write methods, so their commands run inside this one transaction and the caller
  ''' commits or rolls back a whole set of detail changes together; the Select and Get methods do
  ''' not use these fields.
  ''' </summary>
  Private Transaction_ As SqlTransaction
  Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal _Transaction As SqlTransaction)
            Me.Transaction_ = _Transaction
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal _Connection As SqlConnection)
            Me.Connection_ = _Connection
        End Set
    End Property

#End Region

  ''' <summary>
  ''' Use this constructor for inserts, updates and deletes; commands are only attached to the
  ''' connection and transaction here, so the connection must already be open and the transaction
  ''' begun on it.
  ''' </summary>
  Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

    Me.Transaction_ = _Transaction
    Me.Connection_ = _Connection

  End Sub

  ''' <summary>
  ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the Select and Get methods
  ''' because they build their own connection.
  ''' </summary>
  Public Sub New()

  End Sub

#Region "Insert"

    ''' <summary>
    ''' Adds one item and what follows from it: the detail row itself, a warehouse output line when
    ''' WH_OutputDocH.Get_RowID finds a document for this header, and one component row per entry in
    ''' the good's component list. Pass -1 for CM_GoodTechnicalNoH_ID_ or PR_InvoiceReturnD_ID_ to
    ''' store null. The first step that returns False stops the rest and the method returns False,
    ''' leaving earlier writes to the caller's transaction.
    ''' </summary>
    Public Function Insert_(ByVal PR_InvoiceReturnH_ID_ As Long _
                          , ByVal CM_Good_ID_ As Long _
                          , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                          , ByVal CM_MeasureUnit_ID_ As Long _
                          , ByVal PR_InvoiceReturnD_ID_ As Object _
                          , ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer _
                          , ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer _
                          , ByVal DiscountPercent_ As Decimal _
                          , ByVal DiscountTot_ As Decimal _
                          , ByVal TaxPercent_ As Decimal _
                          , ByVal TaxTot_ As Decimal _
                          , ByVal Quantity_ As Decimal _
                          , ByVal UnitPrice_ As Decimal _
                          , ByVal RowDesc_ As String _
                          , ByVal UniqueIdentifierValue_ As String _
                           ) As Boolean

    ' Set first so that any early Exit Function or caught exception reports failure.
    Insert_ = False

    Try

            ' Writes the item and rebuilds the header totals; Insert_2 records its own error, so a
            ' failure here only needs to stop.
            If Insert_2(PR_InvoiceReturnH_ID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_, PR_InvoiceReturnD_ID_, PR_Fix_PercentOrPrice_ID_Discount_, PR_Fix_PercentOrPrice_ID_Tax_, DiscountPercent_, DiscountTot_, TaxPercent_, TaxTot_, Quantity_, UnitPrice_, RowDesc_, UniqueIdentifierValue_) = False Then Exit Function

            ' The insert does not return the new key, so it is looked up by the
            ' UniqueIdentifierValue_ written with it. The result becomes the link stored on the
            ' warehouse line and on every component row. The caller must pass a value not already
            ' in the table.
            Dim PR_InvoiceReturnD_ID As Long = Functions.Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_)

            'Insert in Warehouse
            'Get First Choise WH_Doc
            Dim WH_OutputDocH_ As New ERP_DatabaseLayer.Warehouse.WH_OutputDocH(Transaction_, Connection_)
            ' A result of -1 skips the warehouse step entirely and the insert still goes on to the
            ' components.
            Dim WH_OutputDocH_ID_ As Long = WH_OutputDocH_.Get_RowID(2, PR_InvoiceReturnH_ID_, True)
            'Insert Details in FirstChoiseDoc
            If WH_OutputDocH_ID_ <> -1 Then
                'Insert Detail
                Dim UniqueIdentifierValue_D As String = Functions.Get_UniqueIdentifier.ToString
                Dim WH_OutputDocD_ As New ERP_DatabaseLayer.Warehouse.WH_OutputDocD(Transaction_, Connection_)
                ' Copies good, technical number, unit, quantity and unit price from the return row
                ' and passes the new return RowID, so the warehouse line can be traced back to it;
                ' a False result stops Insert_.
                If WH_OutputDocD_.Insert_(WH_OutputDocH_ID_ _
                                        , CM_Good_ID_ _
                                        , CM_GoodTechnicalNoH_ID_ _
                                        , CM_MeasureUnit_ID_ _
                                        , -1 _
                                        , -1 _
                                        , Quantity_ _
                                        , UnitPrice_ _
                                        , PR_InvoiceReturnD_ID _
                                        , "" _
                                        , UniqueIdentifierValue_D _
                                        ) = False Then Exit Function
            End If

            'Search Component Committee for CM_Good_ID
            Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good
            ' Only a good whose type value is 2 has its component list expanded into extra rows;
            ' any other good ends after the warehouse step.
            Dim CM_Fix_GoodType1_ID As Long = CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_)
            If CM_Fix_GoodType1_ID = 2 Then

                Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents

                ' An empty component list gives zero iterations, so a type-2 good without
                ' components still succeeds.
                Dim Dt As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                For i As Integer = 0 To Dt.Rows.Count - 1

                    ' Column names read here belong to the CM_GoodComponents result; the unit
                    ' column happens to share its name with this table's CM_MeasureUnit_ID
                    ' constant.
                    Dim CM_Good_ID_Component As Long = Validating.GetNumericValue(Dt.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component As Long = Validating.GetNumericValue(Dt.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = Validating.GetNumericValue(Dt.Rows(i)("ComponentQuantity"), -1)

                    Dim UniqueIdentifierValue_M As String = Functions.Get_UniqueIdentifier.ToString
                    ' Component quantity scales with the returned quantity: returning 3 of a good
                    ' whose list holds a part at 2.5 gives a component row with quantity 7.5.
                    Dim Quantity_M As Decimal = Quantity_ * ComponentQuantity
                    ' Each component row points to its parent through PR_InvoiceReturnD_ID and has
                    ' no technical number. It uses mode 2 for discount and tax, with zero
                    ' discount, tax and price, so all its totals are zero. Each call still
                    ' rebuilds the header, although the sums skip these rows.
                    If Insert_2(PR_InvoiceReturnH_ID_ _
                              , CM_Good_ID_Component _
                              , -1 _
                              , CM_MeasureUnit_ID_Component _
                              , PR_InvoiceReturnD_ID _
                              , 2 _
                              , 2 _
                              , 0 _
                              , 0 _
                              , 0 _
                              , 0 _
                              , Quantity_M _
                              , 0 _
                              , "" _
                              , UniqueIdentifierValue_M _
                              ) = False Then Exit Function
                Next
            End If

      Insert_ = True

    Catch ex As SqlException
      ' The error number is stored as VB's Err.Number, a slash, then the SqlException's ErrorCode,
      ' giving one string in the shared error record.
      Err_.ErrDesc = ex.Message
      Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Insert_"
    Catch ex As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Insert_"
    End Try

  End Function

    ''' <summary>
    ''' Writes a single detail row and then recalculates its header. It serves both items and
    ''' generated components. It does not touch the warehouse or the component list, so calling it
    ''' directly skips those steps.
    ''' </summary>
    Private Function Insert_2(ByVal PR_InvoiceReturnH_ID_ As Long _
                            , ByVal CM_Good_ID_ As Long _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Long _
                            , ByVal PR_InvoiceReturnD_ID_ As Object _
                            , ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer _
                            , ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer _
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

        Dim SQL_Command As New SqlCommand

        Try

            ' -1 is the caller's marker for no value; it becomes DBNull so the column is stored as
            ' SQL null rather than -1.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value
            If PR_InvoiceReturnD_ID_ = -1 Then PR_InvoiceReturnD_ID_ = DBNull.Value

            ' Row totals come only from quantity, price and the given discount and tax amounts.
            ' DiscountPercent_ and TaxPercent_ are stored but not used here. Example: quantity 4,
            ' price 25, discount 10 and tax 9 give TotalPrice 100, TotalPriceAfterDiscount 90 and
            ' PayableTot 99.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = TotalPrice_ + TaxTot_ - DiscountTot_

            ' The company is taken from PublicVariables.CurrentCompanyInfo_, not from the caller,
            ' so every new row is stamped with the company held there.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID

            ' Column names and values are paired by position: ColumnList and ValueList must keep
            ' the same length and order, or values land in the wrong columns.
            Dim ColumnList() As Object = {GN_Company_ID _
                                        , PR_InvoiceReturnH_ID _
                                        , PR_InvoiceReturnD_ID _
                                        , CM_Good_ID _
                                        , CM_GoodTechnicalNoH_ID _
                                        , CM_MeasureUnit_ID _
                                        , PR_Fix_PercentOrPrice_ID_Discount _
                                        , PR_Fix_PercentOrPrice_ID_Tax _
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

            Dim ValueList() As Object = {GN_Company_ID_ _
                                        , PR_InvoiceReturnH_ID_ _
                                        , PR_InvoiceReturnD_ID_ _
                                        , CM_Good_ID_ _
                                        , CM_GoodTechnicalNoH_ID_ _
                                        , CM_MeasureUnit_ID_ _
                                        , PR_Fix_PercentOrPrice_ID_Discount_ _
                                        , PR_Fix_PercentOrPrice_ID_Tax_ _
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

            ' The command runs on the caller's connection and transaction with a 300 second
            ' timeout.
            SQL_Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnList, ValueList)
            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            SQL_Command.CommandTimeout = 300
            SQL_Command.ExecuteNonQuery()

            ' Every row insert, components included, recalculates the header, so the header sums
            ' are current after each write inside the transaction.
            If Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then Exit Function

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
            SQL_Command.Dispose()
        End Try

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Replaces an existing item row in three steps. Its components are deleted, its own fields are
    ''' rewritten, and the component list of the good now on the row is expanded again using the new
    ''' quantity. The warehouse line written by Insert_ is not changed here. Any step that returns
    ''' False ends the method with False.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                          , ByVal CM_Good_ID_ As Long _
                          , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                          , ByVal CM_MeasureUnit_ID_ As Long _
                          , ByVal Quantity_ As Decimal _
                          , ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer _
                          , ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer _
                          , ByVal DiscountPercent_ As Decimal _
                          , ByVal DiscountTot_ As Decimal _
                          , ByVal TaxPercent_ As Decimal _
                          , ByVal TaxTot_ As Decimal _
                          , ByVal UnitPrice_ As Decimal _
                          , ByVal RowDesc_ As String _
                           ) As Boolean

        Update_ = False

        ' Components go first because the good or the quantity may have changed; regenerating them
        ' afterwards keeps the component rows matched to the row's current good and quantity.
        Try

            '` ----------------------------------------------------------------------------
            '` Delete All Components Of This Row
            If Delete_2(RowID_) = False Then Exit Function
            '` ----------------------------------------------------------------------------

            If Update_2(RowID_, CM_Good_ID_, CM_GoodTechnicalNoH_ID_, CM_MeasureUnit_ID_ _
                      , Quantity_, PR_Fix_PercentOrPrice_ID_Discount_, PR_Fix_PercentOrPrice_ID_Tax_, DiscountPercent_ _
                      , DiscountTot_, TaxPercent_, TaxTot_, UnitPrice_, RowDesc_) = False Then Exit Function

            'Search Component Committee for CM_Good_ID
            Dim CM_Good_ As New ERP_DatabaseLayer.CommodityManagement.CM_Good
            ' Same expansion rule as Insert_: only a good with type value 2 gets component rows,
            ' and it is the good now on the row that decides, not the one it had before.
            Dim CM_Fix_GoodType1_ID As Long = CM_Good_.Get_CM_Fix_GoodType1_ID(CM_Good_ID_)
            If CM_Fix_GoodType1_ID = 2 Then


                ' The item's own RowID becomes the parent link of every regenerated component.
                Dim PR_InvoiceReturnD_ID_ As Long = RowID_
                ' The header is read back from the database because Update_ is not given it.
                Dim PR_InvoiceReturnH_ID_ As Long = Get_PR_InvoiceReturnH_ID(RowID_)

                Dim CM_GoodComponents_ As New CommodityManagement.CM_GoodComponents

                Dim DtG As DataTable = CM_GoodComponents_.Select_All(CM_Good_ID_, "")
                For i As Integer = 0 To DtG.Rows.Count - 1

                    Dim CM_Good_ID_Component As Long = Validating.GetNumericValue(DtG.Rows(i)("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component As Long = Validating.GetNumericValue(DtG.Rows(i)(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity As Decimal = Validating.GetNumericValue(DtG.Rows(i)("ComponentQuantity"), -1)

                    Dim UniqueIdentifierValue_M As String = Functions.Get_UniqueIdentifier.ToString
                    ' Uses the updated quantity: changing the quantity from 3 to 4 with a 2.5
                    ' component deletes the old 7.5 row and writes a new one of 10.
                    Dim Quantity_M As Decimal = Quantity_ * ComponentQuantity
                    If Insert_2(PR_InvoiceReturnH_ID_ _
                              , CM_Good_ID_Component _
                              , -1 _
                              , CM_MeasureUnit_ID_Component _
                              , PR_InvoiceReturnD_ID_ _
                              , 2 _
                              , 2 _
                              , 0 _
                              , 0 _
                              , 0 _
                              , 0 _
                              , Quantity_M _
                              , 0 _
                              , "" _
                              , UniqueIdentifierValue_M _
                              ) = False Then Exit Function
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
    ''' Rewrites the editable columns of one row by RowID and then rebuilds its header; company,
    ''' header link, parent link and identifier are not in the column list and keep their values.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Long _
                            , ByVal CM_Good_ID_ As Long _
                            , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                            , ByVal CM_MeasureUnit_ID_ As Long _
                            , ByVal Quantity_ As Decimal _
                            , ByVal PR_Fix_PercentOrPrice_ID_Discount_ As Integer _
                            , ByVal PR_Fix_PercentOrPrice_ID_Tax_ As Integer _
                            , ByVal DiscountPercent_ As Decimal _
                            , ByVal DiscountTot_ As Decimal _
                            , ByVal TaxPercent_ As Decimal _
                            , ByVal TaxTot_ As Decimal _
                            , ByVal UnitPrice_ As Decimal _
                            , ByVal RowDesc_ As String _
                             ) As Boolean

        Update_2 = False

        Dim SQL_Command As New SqlCommand

        Try

            ' Only the technical number can be cleared here; the parent link is not part of this
            ' update.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            ' Same formulas as Insert_2, so an edited row's totals are recomputed from its new
            ' quantity, price and amounts.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = TotalPrice_ + TaxTot_ - DiscountTot_

            Dim ColumnList() As Object = {CM_Good_ID _
                                        , CM_GoodTechnicalNoH_ID _
                                        , CM_MeasureUnit_ID _
                                        , PR_Fix_PercentOrPrice_ID_Discount _
                                        , PR_Fix_PercentOrPrice_ID_Tax _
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

            Dim ValueList() As Object = {CM_Good_ID_ _
                                        , CM_GoodTechnicalNoH_ID_ _
                                        , CM_MeasureUnit_ID_ _
                                        , PR_Fix_PercentOrPrice_ID_Discount_ _
                                        , PR_Fix_PercentOrPrice_ID_Tax_ _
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

            ' The WHERE text names the @RowID parameter that is added just after, so the two names
            ' must stay in step.
            SQL_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnList, ValueList, "(" & RowID & " = @" & RowID & ")")
            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            SQL_Command.CommandTimeout = 300
            SQL_Command.Parameters.AddWithValue("@" & RowID, RowID_)
            SQL_Command.ExecuteNonQuery()

            ' The header is looked up after the update. If -1 comes back, the method returns False
            ' without recalculating any header.
            Dim PR_InvoiceReturnH_ID_ As Long = Get_PR_InvoiceReturnH_ID(RowID_)
            If PR_InvoiceReturnH_ID_ = -1 Then Exit Function
            If Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then Exit Function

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
            SQL_Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Recomputes all stored totals of one return header in a single batch on the caller's
    ''' transaction. It draws on the detail rows and on the header's increase and decrease lines.
    ''' Each row write calls it, and it can also be called directly. Only top-level rows are summed,
    ''' so components never change the money totals or CountDetail.
    ''' </summary>
    Public Function Update_SummurizeInHeader(ByVal PR_InvoiceReturnH_ID_ As Long) As Boolean
        Update_SummurizeInHeader = False

        Dim SQL_Command As New SqlCommand
        Try

            Dim SQLCmd As String = ""

            SQLCmd &= "DECLARE @CountDetail AS INT = 0" & vbCrLf

            ' The money variables take their scale from the app settings. With DecimalPlaceInMoney
            ' 2 they are DECIMAL(19,2). With the setting off they are DECIMAL(19,0), so sums are
            ' rounded to whole units when assigned.
            If PublicVariables.AppSettings_.IsDecimalPlaceInMoney = True Then
                SQLCmd &= "DECLARE @SumItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumDiscountItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumTaxItemTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @PayableTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @DiscountTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
                SQLCmd &= "DECLARE @TaxTot AS DECIMAL(19," & PublicVariables.AppSettings_.DecimalPlaceInMoney & ") = 0" & vbCrLf
            Else
                SQLCmd &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & vbCrLf
                SQLCmd &= "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & vbCrLf
            End If

            SQLCmd &= "DECLARE @PR_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & vbCrLf
            SQLCmd &= "DECLARE @PR_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & vbCrLf
            SQLCmd &= "DECLARE @DiscountPercent_H AS FLOAT" & vbCrLf
            SQLCmd &= "DECLARE @TaxPercent_H AS FLOAT" & vbCrLf
            SQLCmd &= "" & vbCrLf

            'Sum All Of Item Totals
            SQLCmd &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
            ' ISNULL makes the sums of an empty detail set 0 instead of null, and COUNT(*) then
            ' stores 0 as CountDetail.
            SQLCmd &= ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & vbCrLf
            SQLCmd &= ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & vbCrLf
            SQLCmd &= ",@CountDetail = COUNT(*)" & vbCrLf
            SQLCmd &= "FROM dbo.PR_InvoiceReturnD A" & vbCrLf
            SQLCmd &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            ' Excludes component rows, whose PR_InvoiceReturnD_ID points to a parent item.
            SQLCmd &= "AND (A.PR_InvoiceReturnD_ID IS NULL)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Null header modes default to 2 and null percentages to 0, so a header without
            ' settings keeps its stored discount and tax amounts.
            SQLCmd &= "SELECT @PR_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Discount,2)" & vbCrLf
            SQLCmd &= ",@PR_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.PR_Fix_PercentOrPrice_ID_Tax,2)" & vbCrLf
            SQLCmd &= ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & vbCrLf
            SQLCmd &= ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & vbCrLf
            SQLCmd &= "FROM PR_InvoiceReturnH A" & vbCrLf
            SQLCmd &= "WHERE (A.RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            'Percent
            SQLCmd &= "IF @PR_Fix_PercentOrPrice_ID_Discount_H = 1" & vbCrLf
            ' With header discount mode 1 the header discount is recalculated as a share of the
            ' item total: 5 percent of 2000 gives 100. A zero or negative item total sets it to 0.
            ' Any other mode leaves the stored DiscountTot as it is.
            SQLCmd &= "BEGIN" & vbCrLf
            SQLCmd &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            SQLCmd &= vbTab & "BEGIN" & vbCrLf
            SQLCmd &= vbTab & vbTab & "UPDATE PR_InvoiceReturnH" & vbCrLf
            SQLCmd &= vbTab & vbTab & "SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & vbCrLf
            SQLCmd &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= vbTab & "END" & vbCrLf
            SQLCmd &= vbTab & "ELSE" & vbCrLf
            SQLCmd &= vbTab & "BEGIN" & vbCrLf
            SQLCmd &= vbTab & vbTab & "UPDATE PR_InvoiceReturnH" & vbCrLf
            SQLCmd &= vbTab & vbTab & "SET DiscountTot = 0" & vbCrLf
            SQLCmd &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= vbTab & "END" & vbCrLf
            SQLCmd &= "END" & vbCrLf
            SQLCmd &= "" & vbCrLf

            'Percent
            SQLCmd &= "IF @PR_Fix_PercentOrPrice_ID_Tax_H = 1" & vbCrLf
            ' Tax follows the same rule with TaxPercent: 9 percent of 2000 gives 180. In any mode
            ' other than 1 the stored TaxTot is kept.
            SQLCmd &= "BEGIN" & vbCrLf
            SQLCmd &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            SQLCmd &= vbTab & "BEGIN" & vbCrLf
            SQLCmd &= vbTab & vbTab & "UPDATE PR_InvoiceReturnH" & vbCrLf
            SQLCmd &= vbTab & vbTab & "SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & vbCrLf
            SQLCmd &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= vbTab & "END" & vbCrLf
            SQLCmd &= vbTab & "ELSE" & vbCrLf
            SQLCmd &= vbTab & "BEGIN" & vbCrLf
            SQLCmd &= vbTab & vbTab & "UPDATE PR_InvoiceReturnH" & vbCrLf
            SQLCmd &= vbTab & vbTab & "SET TaxTot = 0" & vbCrLf
            SQLCmd &= vbTab & vbTab & "WHERE (RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= vbTab & "END" & vbCrLf
            SQLCmd &= "END" & vbCrLf
            SQLCmd &= "" & vbCrLf

            'Bring DiscountTot,TaxTot again
            SQLCmd &= "SELECT @DiscountTot = A.DiscountTot" & vbCrLf
            ' The header amounts are read back after the conditional updates, so the percent case
            ' and the fixed case both feed the payable total.
            SQLCmd &= ",@TaxTot = A.TaxTot" & vbCrLf
            SQLCmd &= "FROM PR_InvoiceReturnH A" & vbCrLf
            SQLCmd &= "WHERE (A.RowID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Increase lines in mode 1 are recalculated from the item total; lines in other modes
            ' keep their amount, and both kinds are summed afterwards.
            SQLCmd &= "UPDATE PR_InvoiceReturnIncrease" & vbCrLf
            SQLCmd &= "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & vbCrLf
            SQLCmd &= "WHERE (PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Decrease lines follow the same rule as increase lines, using DecreasePercent.
            SQLCmd &= "UPDATE PR_InvoiceReturnDecrease" & vbCrLf
            SQLCmd &= "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & vbCrLf
            SQLCmd &= "WHERE (PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "AND (PR_Fix_PercentOrPrice_ID = 1)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Sums every increase line of the header whatever its mode; no lines gives 0.
            SQLCmd &= "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & vbCrLf
            SQLCmd &= "FROM PR_InvoiceReturnIncrease A" & vbCrLf
            SQLCmd &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            SQLCmd &= "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & vbCrLf
            SQLCmd &= "FROM PR_InvoiceReturnDecrease A" & vbCrLf
            SQLCmd &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Adds item totals, item taxes, increases and header tax, then subtracts item
            ' discounts, decreases and header discount. Example: 2000 + 180 + 50 + 0 minus 100 +
            ' 30 + 100 gives 2000.
            SQLCmd &= "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & vbCrLf
            SQLCmd &= "" & vbCrLf

            ' Writes all sums and CountDetail back in one statement; the header DiscountTot and
            ' TaxTot were already set by the updates before it.
            SQLCmd &= "UPDATE dbo.PR_InvoiceReturnH" & vbCrLf
            SQLCmd &= "SET SumItemTot = @SumItemTot" & vbCrLf
            SQLCmd &= ",SumDiscountItemTot = @SumDiscountItemTot" & vbCrLf
            SQLCmd &= ",SumTaxItemTot = @SumTaxItemTot" & vbCrLf
            SQLCmd &= ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & vbCrLf
            SQLCmd &= ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & vbCrLf
            SQLCmd &= ",PayableTot = @PayableTot" & vbCrLf
            SQLCmd &= ",CountDetail = @CountDetail" & vbCrLf
            SQLCmd &= "WHERE (RowID = @PR_InvoiceReturnH_ID)" & vbCrLf

            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            SQL_Command.CommandTimeout = 300
            SQL_Command.CommandText = SQLCmd
            ' The header id is the only parameter; the decimal scale is written into the SQL text
            ' itself.
            SQL_Command.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)
            SQL_Command.ExecuteNonQuery()

            Update_SummurizeInHeader = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
        Finally
            SQL_Command.Dispose()
        End Try

    End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' Deletes one item row together with its components, each removal rebuilding the header.
  ''' Components are removed first, so no row is left pointing at a RowID that no longer exists. The
  ''' method returns False at the first failure.
  ''' </summary>
  Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False

    Try

            If Delete_2(RowID_) = False Then Exit Function

            If Delete_3(RowID_) = False Then Exit Function

      Delete_ = True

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

  ''' <summary>
  ''' Removes each component row whose parent is the given RowID, one at a time through Delete_3. No
  ''' components means an empty loop and a result of True. The list is read through Select_All_2 on
  ''' its own connection under READ UNCOMMITTED, so components written earlier in the open
  ''' transaction are still found.
  ''' </summary>
  Private Function Delete_2(ByVal PR_InvoiceReturnD_ID_ As Long) As Boolean

        Delete_2 = False

    Try


            'Get All Of Component For RowID_ As PR_InvoiceReturnD_ID
            Dim Dt As DataTable = Select_All_2(PR_InvoiceReturnD_ID_, "")

            'Delete All Of Component
            For b As Integer = 0 To Dt.Rows.Count - 1
                ' If the value comes back as -1, Get_PR_InvoiceReturnH_ID finds no row for it, so
                ' Delete_3 returns False and the loop stops.
                Dim RowID_ As Long = Validating.GetNumericValue(Dt.Rows(b)(RowID), -1)
                If Delete_3(RowID_) = False Then Exit Function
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

    ''' <summary>
    ''' Deletes exactly one row by RowID, without looking at its components, and then rebuilds its
    ''' header.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Long) As Boolean

        Delete_3 = False

        Dim SQL_Command As New SqlCommand

        Try

            Dim ColumnList() As Object = {RowID}
            Dim ValueList() As Object = {RowID_}
            SQL_Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnList, ValueList)
            SQL_Command.Connection = Connection_
            SQL_Command.Transaction = Transaction_
            SQL_Command.CommandTimeout = 300

            ' The header must be read before the delete, since the row it comes from is gone
            ' afterwards; -1 ends the method before anything is deleted.
            Dim PR_InvoiceReturnH_ID_ As Long = Get_PR_InvoiceReturnH_ID(RowID_)
            If PR_InvoiceReturnH_ID_ = -1 Then Exit Function

            SQL_Command.ExecuteNonQuery()

            ' Runs after the delete, so the removed row no longer counts in the header sums.
            If Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then Exit Function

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
            SQL_Command.Dispose()
        End Try

    End Function

  ''' <summary>
  ''' Clears a whole header by passing each top-level item to Delete_, which also removes that
  ''' item's components. A header without rows gives True. The method stops at the first row that
  ''' fails.
  ''' </summary>
  Public Function Delete_4(ByVal PR_InvoiceReturnH_ID_ As Long) As Boolean

        Delete_4 = False

    Try


            'Get All Of Rows For PR_InvoiceReturnH_ID
            Dim Dt As DataTable = Select_All(PR_InvoiceReturnH_ID_, "")

            'Delete All Of Rows
            For b As Integer = 0 To Dt.Rows.Count - 1
                ' Select_All returns only top-level items, so component rows are reached only
                ' through Delete_.
                Dim RowID_ As Long = Validating.GetNumericValue(Dt.Rows(b)(RowID), -1)
                If Delete_(RowID_) = False Then Exit Function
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

#End Region

#Region "Select"

  ''' <summary>
  ''' Returns the row with the given RowID as a one-table result, on a new connection from
  ''' PublicVariables.CnString. The local Connection_ hides the class field, so this read never
  ''' joins the caller's transaction. Errors are recorded and then rethrown. No match gives an empty
  ''' table.
  ''' </summary>
  Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

    Dim DS_ As New DataSet
    Dim DA_ As New SqlDataAdapter
    Dim Connection_ As New SqlConnection(PublicVariables.CnString)
    Dim SQL_Command As New SqlCommand

    Try
      Connection_.Open()

      SQL_Command = SQL_Builder.Build_SelectAll_Command(TableName_, "" & RowID & " = @" & RowID)
      SQL_Command.Connection = Connection_
      ' Reads here wait up to 2000 seconds, against 300 for the write commands.
      SQL_Command.CommandTimeout = 2000
      SQL_Command.Parameters.AddWithValue("@" & RowID, RowID_)
      DA_.SelectCommand = SQL_Command
      DA_.Fill(DS_)

    Catch ex As SqlException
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
      SQL_Command.Dispose()
      DA_.Dispose()
      If Connection_.State = ConnectionState.Open Then Connection_.Close()
    End Try

    Return DS_.Tables(0)

  End Function

    ''' <summary>
    ''' Lists the top-level items of a header with display fields: barcode, good name, unit name,
    ''' technical number, and Count_DocD, the number of component rows under each item. Where_ is
    ''' appended as raw SQL after WHERE (1=1), so it must be empty or start with AND. It must refer
    ''' to columns of the inner result Q, for example AND CM_Good_ID = 5.
    ''' </summary>
    Public Function Select_All(ByVal PR_InvoiceReturnH_ID_ As Long _
                              , ByVal Where_ As String _
                               ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim SQL_Connection As New SqlConnection(PublicVariables.CnString)
        Dim SQL_Command As New SqlCommand

        Try

            ' The barcode comes from the company's default coding system; if the company has none,
            ' the variable stays null, the join matches nothing and Barcode is null on every row.
            Dim GetCMCodingSystemsIDCmd As String = ""
            GetCMCodingSystemsIDCmd &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            GetCMCodingSystemsIDCmd &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            GetCMCodingSystemsIDCmd &= "FROM CM_CodingSystems CS" & vbCrLf
            GetCMCodingSystemsIDCmd &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            GetCMCodingSystemsIDCmd &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            GetCMCodingSystemsIDCmd &= "" & vbCrLf

            Dim SQLCmd_Join As String = ""
            SQLCmd_Join &= "SELECT A.*" & vbCrLf
            SQLCmd_Join &= ",GC.Barcode" & vbCrLf
            SQLCmd_Join &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            SQLCmd_Join &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            SQLCmd_Join &= ",GTNH.TechnicalNo" & vbCrLf
            ' Counts the children of each row, e.g. 2 for an item whose good has two components
            ' and 0 for a plain good.
            SQLCmd_Join &= ",(SELECT COUNT(*) FROM PR_InvoiceReturnD DD WHERE (DD.PR_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            SQLCmd_Join &= "FROM PR_InvoiceReturnD A " & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            SQLCmd_Join &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
            SQLCmd_Join &= "AND (A.PR_InvoiceReturnD_ID IS NULL)" & vbCrLf
            SQLCmd_Join &= "" & vbCrLf

            Dim SQLCmd_Main As String = ""
            ' READ UNCOMMITTED on this separate connection lets the query see rows written by a
            ' transaction that is still open; Delete_4 calls this method in the middle of such a
            ' write.
            SQLCmd_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLCmd_Main &= GetCMCodingSystemsIDCmd & vbCrLf
            SQLCmd_Main &= "SELECT * FROM " & vbCrLf
            ' Wrapping the join in Q lets Where_ filter on joined and computed columns such as
            ' Barcode or Count_DocD.
            SQLCmd_Main &= "(" & SQLCmd_Join & ")Q" & vbCrLf
            SQLCmd_Main &= "WHERE (1=1) " & vbCrLf
            SQLCmd_Main &= Where_ & vbCrLf
            SQLCmd_Main &= "" & vbCrLf

            SQL_Connection.Open()
            SQL_Command.Connection = SQL_Connection
            SQL_Command.CommandTimeout = 2000
            SQL_Command.CommandType = CommandType.Text
            SQL_Command.CommandText = SQLCmd_Main

            With SQL_Command
                .Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)
                ' The company parameter only selects the coding system; the detail rows themselves
                ' are filtered by header alone.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DA_.SelectCommand = SQL_Command
            DA_.Fill(DS_)

        Catch ex As SqlException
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
            SQL_Command.Dispose()
            DA_.Dispose()
            If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
        End Try

        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Same as Select_All, but it lists the component rows of one parent item instead of the items
    ''' of a header. The IS NULL filter is absent, because matching PR_InvoiceReturnD_ID already
    ''' selects only children. Where_ follows the same rules.
    ''' </summary>
    Public Function Select_All_2(ByVal PR_InvoiceReturnD_ID_ As Long _
                                , ByVal Where_ As String _
                                 ) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim SQL_Connection As New SqlConnection(PublicVariables.CnString)
        Dim SQL_Command As New SqlCommand

        Try

            Dim GetCMCodingSystemsIDCmd As String = ""
            GetCMCodingSystemsIDCmd &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            GetCMCodingSystemsIDCmd &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            GetCMCodingSystemsIDCmd &= "FROM CM_CodingSystems CS" & vbCrLf
            GetCMCodingSystemsIDCmd &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            GetCMCodingSystemsIDCmd &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            GetCMCodingSystemsIDCmd &= "" & vbCrLf

            Dim SQLCmd_Join As String = ""
            SQLCmd_Join &= "SELECT A.*" & vbCrLf
            SQLCmd_Join &= ",GC.Barcode" & vbCrLf
            SQLCmd_Join &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            SQLCmd_Join &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            SQLCmd_Join &= ",GTNH.TechnicalNo" & vbCrLf
            SQLCmd_Join &= ",(SELECT COUNT(*) FROM PR_InvoiceReturnD DD WHERE (DD.PR_InvoiceReturnD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            SQLCmd_Join &= "FROM PR_InvoiceReturnD A " & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            SQLCmd_Join &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            SQLCmd_Join &= "WHERE (A.PR_InvoiceReturnD_ID = @PR_InvoiceReturnD_ID)" & vbCrLf
            SQLCmd_Join &= "" & vbCrLf

            Dim SQLCmd_Main As String = ""
            SQLCmd_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLCmd_Main &= GetCMCodingSystemsIDCmd & vbCrLf
            SQLCmd_Main &= "SELECT * FROM " & vbCrLf
            SQLCmd_Main &= "(" & SQLCmd_Join & ")Q" & vbCrLf
            SQLCmd_Main &= "WHERE (1=1) " & vbCrLf
            SQLCmd_Main &= Where_ & vbCrLf
            SQLCmd_Main &= "" & vbCrLf

            SQL_Connection.Open()
            SQL_Command.Connection = SQL_Connection
            SQL_Command.CommandTimeout = 2000
            SQL_Command.CommandType = CommandType.Text
            SQL_Command.CommandText = SQLCmd_Main

            With SQL_Command
                .Parameters.AddWithValue("@PR_InvoiceReturnD_ID", PR_InvoiceReturnD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            DA_.SelectCommand = SQL_Command
            DA_.Fill(DS_)

        Catch ex As SqlException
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
            SQL_Command.Dispose()
            DA_.Dispose()
            If SQL_Connection.State = ConnectionState.Open Then SQL_Connection.Close()
        End Try

        Return DS_.Tables(0)

    End Function

#End Region

#Region "Fill"

  ''' <summary>
  ''' Returns the header of a detail row. The result starts at -1 and stays -1 when the query fails,
  ''' because errors are recorded in Err_ and not thrown, so callers test for -1. ExecuteScalar
  ''' gives Nothing when no row matches, and that goes to GetNumericValue with -1 as its second
  ''' argument.
  ''' </summary>
  Public Function Get_PR_InvoiceReturnH_ID(ByVal RowID_ As Long) As Long

    Dim Sales_ID_ As Long = -1
    Dim Connection_ As New SqlConnection(PublicVariables.CnString)
    Dim SQL_Command As New SqlCommand

    Try
      Dim SQLCmd_Main As String = ""
      ' Own connection under READ UNCOMMITTED, which lets Update_2 and Delete_3 read rows written
      ' in their still-open transaction.
      SQLCmd_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQLCmd_Main &= "SELECT PR_InvoiceReturnH_ID " & vbCrLf
      SQLCmd_Main &= "FROM PR_InvoiceReturnD A" & vbCrLf
      SQLCmd_Main &= "WHERE (A.RowID = @RowID)" & vbCrLf
      SQLCmd_Main &= "" & vbCrLf

      Connection_.Open()

      SQL_Command.Connection = Connection_
      SQL_Command.CommandTimeout = 2000
      SQL_Command.CommandType = CommandType.Text
      SQL_Command.CommandText = SQLCmd_Main
      SQL_Command.Parameters.AddWithValue("@RowID", RowID_)
      Sales_ID_ = Validating.GetNumericValue(SQL_Command.ExecuteScalar, -1)

    Catch ex As SqlException
      Err_.ErrDesc = ex.Message
      Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Get_PR_InvoiceReturnH_ID"
    Catch ex As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Get_PR_InvoiceReturnH_ID"
    Finally
      SQL_Command = Nothing
        If Connection_.State = ConnectionState.Open Then Connection_.Close()
    End Try

    Return Sales_ID_

  End Function

    ''' <summary>
    ''' Returns the good of a detail row by the same pattern as Get_PR_InvoiceReturnH_ID: -1 stays
    ''' the result when the query fails, and the error is recorded, not thrown.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long

        Dim CM_Good_ID_ As Long = -1
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim SQL_Command As New SqlCommand

        Try
            Dim SQLCmd_Main As String = ""
            SQLCmd_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQLCmd_Main &= "SELECT CM_Good_ID " & vbCrLf
            SQLCmd_Main &= "FROM PR_InvoiceReturnD A" & vbCrLf
            SQLCmd_Main &= "WHERE (A.RowID = @RowID)" & vbCrLf
            SQLCmd_Main &= "" & vbCrLf

            Connection_.Open()

            SQL_Command.Connection = Connection_
            SQL_Command.CommandTimeout = 2000
            SQL_Command.CommandType = CommandType.Text
            SQL_Command.CommandText = SQLCmd_Main
            SQL_Command.Parameters.AddWithValue("@RowID", RowID_)
            CM_Good_ID_ = Validating.GetNumericValue(SQL_Command.ExecuteScalar, -1)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
        Finally
            SQL_Command = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try

        Return CM_Good_ID_

    End Function

  ''' <summary>
  ''' Counts every detail row of a header, components included, unlike CountDetail in the header,
  ''' which counts top-level items only. Three items, one with two components, give 5 here and 3
  ''' there. No timeout is set, so the SqlCommand default of 30 seconds applies.
  ''' </summary>
  Public Function Get_Count_RowID(ByVal PR_InvoiceReturnH_ID_ As Long) As Long

    Dim Count_RowID As Long = -1
    Dim Connection_ As New SqlConnection(PublicVariables.CnString)
    Dim SQL_Command As New SqlCommand

    Try

      Dim SQLCmd_Main As String = ""
      SQLCmd_Main &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      SQLCmd_Main &= "SELECT COUNT(A.RowID) " & vbCrLf
      SQLCmd_Main &= "FROM PR_InvoiceReturnD A" & vbCrLf
      SQLCmd_Main &= "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
      SQLCmd_Main &= "" & vbCrLf

      Connection_.Open()

      SQL_Command.Connection = Connection_
      SQL_Command.CommandType = CommandType.Text
      SQL_Command.CommandText = SQLCmd_Main
      SQL_Command.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)
      Count_RowID = Validating.GetNumericValue(SQL_Command.ExecuteScalar, -1)

    Catch ex As SqlException
      Err_.ErrDesc = ex.Message
      Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
      Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
    Catch ex As Exception
      Err_.ErrDesc = Err.Description
      Err_.ErrNumber = Err.Number
      Err_.ErrRutine = ClassFullName_ & "Get_Count_RowID"
    Finally
      SQL_Command = Nothing
        If Connection_.State = ConnectionState.Open Then Connection_.Close()
    End Try

    Return Count_RowID

  End Function

#End Region

End Class

End Namespace
