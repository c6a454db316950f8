Imports System.Data.SqlClient
Imports ERP_DatabaseLayer.General
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_DatabaseLayer.CommodityManagement

Namespace Sale
''' <summary>
''' Data access for sales invoice detail rows. Writes go through the caller's Transaction_ and
''' Connection_, and each write ends by recomputing the invoice header totals. A good whose type
''' equals GoodKind.FinalGo also gets one zero-priced child row per component, linked back through
''' SL_InvoiceD_ID. Select_* and Get_* open their own connection from CnString and never use
''' Transaction_.
''' </summary>
Public Class SL_InvoiceD
    ''' <summary>
    ''' This prefix is joined with the method name into Err_.ErrRutine, so a recorded error names
    ''' the routine where it was caught.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.SL_InvoiceD."

    ''' <summary>
    ''' The column-name constants below serve two purposes: they are the entries of the Field arrays
    ''' sent to SQL_Builder, and they are the DataRow column names read back. Renaming one changes
    ''' both the generated SQL and the row lookups.
    ''' </summary>
    Public Const TableName_ As String = "SL_InvoiceD"
    Public Const RowID As String = "RowID" 'int
    Public Const GN_Company_ID As String = "GN_Company_ID" 'int
    Public Const SL_InvoiceH_ID As String = "SL_InvoiceH_ID" 'int
    ''' <summary>
    ''' Links a component row to the RowID of the detail row it was expanded from. The column is
    ''' NULL for lines entered directly. Header totals, CountDetail, Select_All and Delete_4 only
    ''' consider rows where it is NULL.
    ''' </summary>
    Public Const SL_InvoiceD_ID As String = "SL_InvoiceD_ID" 'int
    Public Const CM_Good_ID As String = "CM_Good_ID" 'bigint
    Public Const CM_GoodTechnicalNoH_ID As String = "CM_GoodTechnicalNoH_ID" 'bigint
    Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID" 'bigint
    ''' <summary>
    ''' Insert_2 and Update_2 store these two mode values exactly as given. Update_SummurizeInHeader
    ''' tests the header's columns of the same name for 1; it never reads these detail values.
    ''' </summary>
    Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount" 'tinyint
    Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax" 'tinyint
    Public Const DiscountPercent As String = "DiscountPercent" 'decimal
    Public Const DiscountTot As String = "DiscountTot" 'decimal
    Public Const TaxPercent As String = "TaxPercent" 'decimal
    Public Const TaxTot As String = "TaxTot" 'decimal
    Public Const Quantity As String = "Quantity" 'decimal
    Public Const UnitPrice As String = "UnitPrice" 'decimal
    ''' <summary>
    ''' TotalPrice, TotalPriceAfterDiscount and PayableTot are never taken from callers. Insert_2
    ''' and Update_2 derive them from Quantity, UnitPrice, DiscountTot and TaxTot.
    ''' </summary>
    Public Const TotalPrice As String = "TotalPrice" 'decimal
    Public Const PayableTot As String = "PayableTot" 'decimal
    Public Const TotalPriceAfterDiscount As String = "TotalPriceAfterDiscount" 'decimal
    Public Const RowDesc As String = "RowDesc" 'nvarchar
    ''' <summary>
    ''' Insert_ uses this value to find the RowID of the row it has just inserted. Each component
    ''' row and each warehouse line therefore gets its own value from Get_UniqueIdentifier.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" 'uniqueidentifier

    ''' <summary>
    ''' Every write in this class uses this transaction and connection, and Insert_ hands them to
    ''' the warehouse classes. The invoice line, its warehouse line and the header totals therefore
    ''' all change in one transaction. The class never commits or rolls it back.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Use this constructor for any write. Both arguments are kept as they are and attached to
    ''' every command built later.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' This leaves the transaction and connection as Nothing. Select_* and Get_* still work because
    ''' they open their own connection. A write command, however, has no connection: ExecuteNonQuery
    ''' throws, the Catch records the error in Err_, and the method returns False.
    ''' </summary>
    Public Sub New()

    End Sub


#Region "Insert , Update , Delete"

    ''' <summary>
    ''' Inserts one top-level invoice line, adds a matching line to the invoice's warehouse output
    ''' document if one exists, and expands FinalGo goods into component rows. Returns True only if
    ''' every step succeeds. At the first failure it stops and returns False with Err_ filled. Rows
    ''' written before the failure stay in Transaction_.
    ''' </summary>
    Public Function Insert_(ByVal SL_InvoiceH_ID_ As Long _
                           , ByVal CM_Good_ID_ As Long _
                           , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                           , ByVal CM_MeasureUnit_ID_ As Long _
                           , ByVal SL_InvoiceD_ID_ As Object _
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

        ' Result_ becomes True only on the last line of the Try block. Every Exit Try and every
        ' caught exception skips that line.
        Dim Result_ As Boolean = False

        Try
            ' Insert_2 has already refreshed the header totals by the time it returns True.
            If Not Insert_2(SL_InvoiceH_ID_ _
                          , CM_Good_ID_ _
                          , CM_GoodTechnicalNoH_ID_ _
                          , CM_MeasureUnit_ID_ _
                          , SL_InvoiceD_ID_ _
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
                          ) Then Exit Try

            ' Insert_2 does not return the new key, so the row is found again by the unique
            ' identifier just written. Irl is then used both as the warehouse line's
            ' back-reference and as the parent link of the component rows. A non-numeric lookup
            ' result makes CLng throw, which ends in False.
            Dim Irl As Long = CLng(Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_))

            '------------------(SL_OutputDocH , SL_OutputDocD)
            Dim CWH As New ERP_DatabaseLayer.Warehouse.WH_OutputDocH(Transaction_, Connection_)
            ' Looks up the warehouse output document header belonging to this invoice. A result of
            ' -1 means none was found. In that case no warehouse line is written, and the insert
            ' continues with the component step.
            Dim OutputDocH_ID As Long = CWH.Get_RowID(13, SL_InvoiceH_ID_, True)
            If OutputDocH_ID <> -1 Then
                ' The warehouse line gets its own identifier rather than reusing the invoice
                ' line's value.
                Dim UniqueIdentifierValue_StDocD As String = Get_UniqueIdentifier.ToString()
                Dim CWD As New ERP_DatabaseLayer.Warehouse.WH_OutputDocD(Transaction_, Connection_)


                ' The warehouse line copies the good, technical number, unit, quantity and unit
                ' price of the invoice line. It receives Irl, so it points back to the invoice row
                ' just created. A False result aborts the whole insert.
                If Not CWD.Insert_(OutputDocH_ID _
                                  , CM_Good_ID_ _
                                  , CM_GoodTechnicalNoH_ID_ _
                                  , CM_MeasureUnit_ID_ _
                                  , -1 _
                                  , -1 _
                                  , Quantity_ _
                                  , UnitPrice_ _
                                  , Irl _
                                  , "" _
                                  , UniqueIdentifierValue_StDocD _
                                  ) Then Exit Try
            End If
            '------------------
            Dim CG As New CM_Good()
            ' Only goods whose type id equals GoodKind.FinalGo are expanded. Other goods finish
            ' here with True. Component rows are added to the invoice only, never to the warehouse
            ' document.
            If CG.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = GoodKind.FinalGo Then
                Dim CF As New CM_GoodComponents()
                ' Each row returned for this good becomes one child row. An empty table means no
                ' children, and the method still returns True.
                Dim Dt As DataTable = CF.Select_All(CM_Good_ID_, "")

                For i As Integer = 0 To Dt.Rows.Count - 1
                    Dim CM_Good_ID_Component_ As Long = Validating.GetNumericValue(Dt.Rows(i).Item("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component_ As Long = Validating.GetNumericValue(Dt.Rows(i).Item(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity_ As Decimal = Validating.GetNumericValue(Dt.Rows(i).Item("ComponentQuantity"), -1)
                    Dim UniqueIdentifierValue_F As String = Get_UniqueIdentifier.ToString()
                    ' The component quantity is scaled by the line quantity. For example, 3
                    ' finished units with a ComponentQuantity of 2.5 give QTY 7.5.
                    Dim QTY As Decimal = Quantity_ * ComponentQuantity_
                    ' Each child row has Irl as its parent link, -1 as the technical number
                    ' (stored as NULL), and zero price, discount and tax. Its TotalPrice and
                    ' PayableTot are therefore 0. Because it has a parent link, the header sums
                    ' ignore it. Each call also recomputes the header again, once per component.
                    If Not Insert_2(SL_InvoiceH_ID_ _
                                  , CM_Good_ID_Component_ _
                                  , -1 _
                                  , CM_MeasureUnit_ID_Component_ _
                                  , Irl _
                                  , ERP_Enum.PriceKind.JoziPrice _
                                  , ERP_Enum.TaxListKind.ND _
                                  , 0 _
                                  , 0 _
                                  , 0 _
                                  , 0 _
                                  , QTY _
                                  , 0 _
                                  , "" _
                                  , UniqueIdentifierValue_F _
                                  ) Then Exit Try
                Next
            End If


            Result_ = True

        Catch ex_Sql As SqlException
            ' ErrNumber combines the VB error number and SqlException.ErrorCode as "number/code".
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Writes one detail row and then refreshes the header totals. Insert_ uses it for the main
    ''' line, and both Insert_ and Update_ use it for component rows.
    ''' </summary>
    Private Function Insert_2(ByVal SL_InvoiceH_ID_ As Long _
                          , ByVal CM_Good_ID_ As Long _
                          , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                          , ByVal CM_MeasureUnit_ID_ As Long _
                          , ByVal SL_InvoiceD_ID_ As Object _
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

        Dim Result_ As Boolean = False

        Dim Cmd As New SqlCommand()
        Try
            ' Only the exact value -1 becomes NULL for the technical number and the parent link.
            ' Any other value is stored as given.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value

            If SL_InvoiceD_ID_ = -1 Then SL_InvoiceD_ID_ = DBNull.Value


            ' Worked example: Quantity 4, UnitPrice 25, DiscountTot 10, TaxTot 9. Then TotalPrice
            ' is 100, TotalPriceAfterDiscount is 90, and PayableTot is 100 + 9 - 10 = 99.
            ' DiscountPercent and TaxPercent are stored but play no part in these figures.
            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_

            ' The company is taken from CurrentCompanyInfo_, not from the caller. A row always
            ' belongs to the company currently selected.
            Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)


            ' Field and Value are paired by position. Adding or removing a column needs matching
            ' entries at the same index in both arrays. RowID is not listed, so the database
            ' supplies it.
            Dim Field() As Object = {GN_Company_ID _
                                      , SL_InvoiceH_ID _
                                      , SL_InvoiceD_ID _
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

            Dim Value() As Object = {GN_Company_ID_ _
                                      , SL_InvoiceH_ID_ _
                                      , SL_InvoiceD_ID_ _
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

            Cmd = SQL_Builder.Build_Insert_Command(TableName_, Field, Value)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300

            'Execute query.
            Cmd.ExecuteNonQuery()


            ' The header is recomputed inside the same transaction right after the insert. Its
            ' sums already include the new row before Insert_ continues.
            If Not Update_SummurizeInHeader(SL_InvoiceH_ID_) Then
                Exit Try
            End If

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            ' Exit Try inside a Catch leaves the Try statement. Finally still runs and disposes
            ' the command.
            Exit Try

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            Exit Try
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Updates a line by rebuilding it. First the existing component children are removed, then the
    ''' row's own columns are updated, then components are expanded again from the current component
    ''' list and the new quantity. The invoice header and UniqueIdentifierValue cannot be changed
    ''' through this method. Returns False at the first failed step.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
                           , ByVal CM_Good_ID_ As Long _
                           , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                           , ByVal CM_MeasureUnit_ID_ As Long _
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

        Dim Result_ As Boolean = False

        ' Delete_2 removes only the rows whose SL_InvoiceD_ID equals RowID_, not the row itself.
        ' This way, children created for the old good or the old quantity do not survive the
        ' update.
        Try
            'Delete ...
            If Not Delete_2(RowID_) Then Exit Try

            ' If the good is changed to one that is not FinalGo, the children removed above are
            ' simply not recreated.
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
                          , RowDesc_) Then Exit Try

            Dim CG As New CM_Good()
            ' The test uses the new good, not the one stored before the update.
            If CG.Get_CM_Fix_GoodType1_ID(CM_Good_ID_) = GoodKind.FinalGo Then
                Dim IrlMain As Long = RowID_
                ' Update_ is not given the header id, so it is read from the row being updated. -1
                ' means the row was not found, and the method ends with False after the update has
                ' already run.
                Dim SL_InvoiceH_ID_ As Long = Get_SL_InvoiceH_ID(RowID_)
                If SL_InvoiceH_ID_ = -1 Then Exit Try

                Dim CF As New CM_GoodComponents()
                Dim Dt2 As DataTable = CF.Select_All(CM_Good_ID_, "")

                For i As Integer = 0 To Dt2.Rows.Count - 1
                    Dim CM_Good_ID_Component_ As Long = Validating.GetNumericValue(Dt2.Rows(i).Item("CM_Good_ID_Component"), -1)
                    Dim CM_MeasureUnit_ID_Component_ As Long = Validating.GetNumericValue(Dt2.Rows(i).Item(CM_MeasureUnit_ID), -1)
                    Dim ComponentQuantity_ As Decimal = Validating.GetNumericValue(Dt2.Rows(i).Item("ComponentQuantity"), -1)
                    Dim UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString()
                    Dim QTY As Decimal = Quantity_ * ComponentQuantity_
                    ' Same expansion as in Insert_, with IrlMain as the parent link. With a
                    ' quantity of 2 and a ComponentQuantity of 4, the child row gets QTY 8.
                    If Not Insert_2(SL_InvoiceH_ID_ _
                                  , CM_Good_ID_Component_ _
                                  , -1 _
                                  , CM_MeasureUnit_ID_Component_ _
                                  , IrlMain _
                                  , ERP_Enum.PriceKind.JoziPrice _
                                  , ERP_Enum.TaxListKind.ND _
                                  , 0 _
                                  , 0 _
                                  , 0 _
                                  , 0 _
                                  , QTY _
                                  , 0 _
                                  , "" _
                                  , UniqueIdentifierValue_ _
                                  ) Then Exit Try
                Next
            End If

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        End Try

        Return Result_
    End Function
    ''' <summary>
    ''' Updates the editable columns of one row by RowID. The derived totals are recomputed exactly
    ''' as in Insert_2, and the header is refreshed afterwards. SL_InvoiceH_ID, the parent link and
    ''' the company are not among the updated columns.
    ''' </summary>
    Private Function Update_2(ByVal RowID_ As Long _
                           , ByVal CM_Good_ID_ As Long _
                           , ByVal CM_GoodTechnicalNoH_ID_ As Object _
                           , ByVal CM_MeasureUnit_ID_ As Long _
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

        Dim Result_ As Boolean = False

        Dim Cmd As New SqlCommand()

        Try
            ' Only the technical number needs the -1-to-NULL conversion here. The parent link is
            ' not part of the update.
            If CM_GoodTechnicalNoH_ID_ = -1 Then CM_GoodTechnicalNoH_ID_ = DBNull.Value


            Dim TotalPrice_ As Decimal = Quantity_ * UnitPrice_
            Dim TotalPriceAfterDiscount_ As Decimal = TotalPrice_ - DiscountTot_
            Dim PayableTot_ As Decimal = (TotalPrice_ + TaxTot_) - DiscountTot_


            Dim Field() As Object = {CM_Good_ID _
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

            Dim Value() As Object = {CM_Good_ID_ _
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

            ' The WHERE text names @RowID, and that parameter is supplied further down. The Field
            ' and Value arrays follow the same rule as in Insert_2: they must stay aligned by
            ' position.
            Cmd = SQL_Builder.Build_Update_Command(TableName_, Field, Value, "(RowID = @RowID)")
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300

            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            'Execute query.
            Cmd.ExecuteNonQuery()

            ' Get_SL_InvoiceH_ID runs on its own connection with READ UNCOMMITTED. It can
            ' therefore read this row even while Transaction_ holds the update uncommitted.
            Dim SL_InvoiceH_ID_ As Long = Get_SL_InvoiceH_ID(RowID_)
            If SL_InvoiceH_ID_ = -1 Then Exit Try
            If Not Update_SummurizeInHeader(SL_InvoiceH_ID_) Then
                Exit Try
            End If

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit Try

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            Exit Try
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Recomputes all totals of one invoice header in a single T-SQL batch on the shared
    ''' transaction. The inputs are its top-level detail rows, its increase rows and its decrease
    ''' rows. Every insert, update and delete in this class calls it. It returns False and fills
    ''' Err_ when the batch fails.
    ''' </summary>
    Public Function Update_SummurizeInHeader(ByVal SL_InvoiceH_ID_ As Long) As Boolean
        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand()
        Try

            Dim Clms As String = ""

            ' @CountDetail ends up counting only top-level lines, because the detail query below
            ' filters out component rows.
            Clms &= "DECLARE @CountDetail AS INT = 0" & vbCrLf


            ' The money variables use scale DecimalPlaceInMoney when IsDecimalPlaceInMoney is set,
            ' and scale 0 otherwise. Each value assigned to them is rounded to that scale. For
            ' example, with scale 0 a sum of 12.6 is held as 13, and PayableTot is computed from
            ' the rounded figures.
            If AppSettings_.IsDecimalPlaceInMoney Then
                Clms &= "DECLARE @SumItemTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @SumDiscountItemTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @SumTaxItemTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @PayableTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @DiscountTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
                Clms &= "DECLARE @TaxTot AS DECIMAL(19," & CStr(AppSettings_.DecimalPlaceInMoney) & ") = 0" & vbCrLf
            Else
                Clms &= "DECLARE @SumItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @SumDiscountItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @SumTaxItemTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @SumInvoiceIncreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @SumInvoiceDecreaseTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @PayableTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @DiscountTot AS DECIMAL(19,0) = 0" & vbCrLf
                Clms &= "DECLARE @TaxTot AS DECIMAL(19,0) = 0" & vbCrLf
            End If

            Clms &= "DECLARE @SL_Fix_PercentOrPrice_ID_Discount_H AS TINYINT" & vbCrLf
            Clms &= "DECLARE @SL_Fix_PercentOrPrice_ID_Tax_H AS TINYINT" & vbCrLf

            ' The header percentages are read into FLOAT variables, so the percent calculations
            ' below are done in floating point before the result is stored.
            Clms &= "DECLARE @DiscountPercent_H AS FLOAT" & vbCrLf
            Clms &= "DECLARE @TaxPercent_H AS FLOAT" & vbCrLf

            Clms &= vbCrLf
            ' SumItemTot sums TotalPrice, the amount before discount. Line discounts and line
            ' taxes are therefore carried separately. SUM over no rows gives NULL, which ISNULL
            ' turns into 0, so a header with no lines gets zero totals.
            Clms &= "SELECT @SumItemTot = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
            Clms &= ",@SumDiscountItemTot = ISNULL(SUM(A.DiscountTot),0)" & vbCrLf
            Clms &= ",@SumTaxItemTot = ISNULL(SUM(A.TaxTot),0)" & vbCrLf
            Clms &= ",@CountDetail = COUNT(*)" & vbCrLf
            Clms &= "FROM dbo.SL_InvoiceD A" & vbCrLf
            Clms &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= "AND (A.SL_InvoiceD_ID IS NULL)" & vbCrLf


            Clms &= vbCrLf
            ' A NULL header mode becomes 2, which counts as "not 1" in the tests below. If the
            ' header row does not exist at all, the variables stay NULL, neither IF branch runs,
            ' and every later UPDATE affects no rows.
            Clms &= "SELECT @SL_Fix_PercentOrPrice_ID_Discount_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Discount,2)" & vbCrLf
            Clms &= ",@SL_Fix_PercentOrPrice_ID_Tax_H = ISNULL(A.SL_Fix_PercentOrPrice_ID_Tax,2)" & vbCrLf
            Clms &= ",@DiscountPercent_H = ISNULL(A.DiscountPercent,0)" & vbCrLf
            Clms &= ",@TaxPercent_H = ISNULL(A.TaxPercent,0)" & vbCrLf
            Clms &= "FROM SL_InvoiceH A" & vbCrLf
            Clms &= "WHERE (A.RowID = @SL_InvoiceH_ID)" & vbCrLf

            Clms &= vbCrLf
            ' When the header discount mode is 1, DiscountTot is recomputed from the header
            ' percent. For example, 5 percent of a SumItemTot of 1000 gives 50. With no positive
            ' item total it becomes 0. With any other mode, the stored DiscountTot is left as it
            ' is.
            Clms &= "IF @SL_Fix_PercentOrPrice_ID_Discount_H = 1" & vbCrLf
            Clms &= "BEGIN" & vbCrLf
            Clms &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            Clms &= vbTab & "BEGIN" & vbCrLf
            Clms &= vbTab & vbTab & "UPDATE SL_InvoiceH" & vbCrLf
            Clms &= vbTab & vbTab & "SET DiscountTot = ((@DiscountPercent_H * @SumItemTot) / 100)" & vbCrLf
            Clms &= vbTab & vbTab & "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= vbTab & "END" & vbCrLf
            Clms &= vbTab & "ELSE" & vbCrLf
            Clms &= vbTab & "BEGIN" & vbCrLf
            Clms &= vbTab & vbTab & "UPDATE SL_InvoiceH" & vbCrLf
            Clms &= vbTab & vbTab & "SET DiscountTot = 0" & vbCrLf
            Clms &= vbTab & vbTab & "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= vbTab & "END" & vbCrLf
            Clms &= "END" & vbCrLf


            Clms &= vbCrLf
            ' The header tax follows the same rule. For example, 9 percent of 1000 gives TaxTot
            ' 90. With any mode other than 1, the stored TaxTot is left unchanged.
            Clms &= "IF @SL_Fix_PercentOrPrice_ID_Tax_H = 1" & vbCrLf
            Clms &= "BEGIN" & vbCrLf
            Clms &= vbTab & "IF @SumItemTot > 0" & vbCrLf
            Clms &= vbTab & "BEGIN" & vbCrLf
            Clms &= vbTab & vbTab & "UPDATE SL_InvoiceH" & vbCrLf
            Clms &= vbTab & vbTab & "SET TaxTot = ((@TaxPercent_H * @SumItemTot) / 100)" & vbCrLf
            Clms &= vbTab & vbTab & "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= vbTab & "END" & vbCrLf
            Clms &= vbTab & "ELSE" & vbCrLf
            Clms &= vbTab & "BEGIN" & vbCrLf
            Clms &= vbTab & vbTab & "UPDATE SL_InvoiceH" & vbCrLf
            Clms &= vbTab & vbTab & "SET TaxTot = 0" & vbCrLf
            Clms &= vbTab & vbTab & "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= vbTab & "END" & vbCrLf
            Clms &= "END" & vbCrLf

            Clms &= vbCrLf
            ' The header discount and tax are read back after the possible rewrite, so the payable
            ' total uses the current figures whichever branch ran.
            Clms &= "SELECT @DiscountTot = A.DiscountTot" & vbCrLf
            Clms &= ",@TaxTot = A.TaxTot" & vbCrLf
            Clms &= "FROM SL_InvoiceH A" & vbCrLf
            Clms &= "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf


            Clms &= vbCrLf
            ' Increase and decrease rows with mode 1 are rescaled to the new item total. For
            ' example, 2 percent of 1000 gives 20. Rows with other modes keep their stored
            ' amounts. These updates must run before the sums below read them.
            Clms &= "UPDATE SL_InvoiceIncrease" & vbCrLf
            Clms &= "SET IncreaseTot = ((IncreasePercent * @SumItemTot) / 100)" & vbCrLf
            Clms &= "WHERE (SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= "AND (SL_Fix_PercentOrPrice_ID = 1)" & vbCrLf

            Clms &= vbCrLf
            Clms &= "UPDATE SL_InvoiceDecrease" & vbCrLf
            Clms &= "SET DecreaseTot = ((DecreasePercent * @SumItemTot) / 100)" & vbCrLf
            Clms &= "WHERE (SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= "AND (SL_Fix_PercentOrPrice_ID = 1)" & vbCrLf


            Clms &= vbCrLf
            ' The sums cover every increase and decrease row of the header, whatever their mode.
            ' With no rows, the sum is 0.
            Clms &= "SELECT @SumInvoiceIncreaseTot = ISNULL(SUM(A.IncreaseTot),0)" & vbCrLf
            Clms &= "FROM SL_InvoiceIncrease A" & vbCrLf
            Clms &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf

            Clms &= vbCrLf
            Clms &= "SELECT @SumInvoiceDecreaseTot = ISNULL(SUM(A.DecreaseTot),0)" & vbCrLf
            Clms &= "FROM SL_InvoiceDecrease A" & vbCrLf
            Clms &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf


            Clms &= vbCrLf
            ' Worked example: items 1000, line taxes 90, increases 20, header tax 50, line
            ' discounts 30, decreases 10, header discount 50. Then PayableTot is (1000 + 90 + 20 +
            ' 50) - (30 + 10 + 50) = 1070.
            Clms &= "SET @PayableTot = ((@SumItemTot + @SumTaxItemTot + @SumInvoiceIncreaseTot + @TaxTot) - (@SumDiscountItemTot + @SumInvoiceDecreaseTot + @DiscountTot) )" & vbCrLf



            Clms &= vbCrLf
            ' The header's DiscountTot and TaxTot were already written by the conditional updates
            ' above. This statement stores the sums, the payable total and the line count.
            Clms &= "UPDATE dbo.SL_InvoiceH" & vbCrLf
            Clms &= "SET SumItemTot = @SumItemTot" & vbCrLf
            Clms &= ",SumDiscountItemTot = @SumDiscountItemTot" & vbCrLf
            Clms &= ",SumTaxItemTot = @SumTaxItemTot" & vbCrLf
            Clms &= ",SumInvoiceIncreaseTot = @SumInvoiceIncreaseTot" & vbCrLf
            Clms &= ",SumInvoiceDecreaseTot = @SumInvoiceDecreaseTot" & vbCrLf
            Clms &= ",PayableTot = @PayableTot" & vbCrLf
            Clms &= ",CountDetail = @CountDetail" & vbCrLf
            Clms &= "WHERE (RowID = @SL_InvoiceH_ID)" & vbCrLf


            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300

            Cmd.CommandText = Clms

            ' The header id is the only parameter. The only value placed directly into the SQL
            ' text is the scale taken from AppSettings_.
            Cmd.Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)
            Cmd.ExecuteNonQuery()
            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
            End With
        Finally
            Cmd.Dispose()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Removes a line and its component children. The children go first through Delete_2, then the
    ''' row itself through Delete_3. Each delete recomputes the header, so the totals are correct
    ''' after every step.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False

        Try

            If Not Delete_2(RowID_) Then Exit Try

            If Not Delete_3(RowID_) Then Exit Try

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' The argument is a parent RowID. Every child row linked to it is deleted one by one, while
    ''' the parent is kept. With no children, it returns True. Select_All_2 reads with READ
    ''' UNCOMMITTED on another connection, so it also sees children written but not yet committed
    ''' under Transaction_.
    ''' </summary>
    Private Function Delete_2(ByVal SL_InvoiceD_ID_ As Long) As Boolean

        Dim Result_ As Boolean = False

        Try
            Dim Dt As DataTable = Select_All_2(SL_InvoiceD_ID_, "")

            For i As Integer = 0 To Dt.Rows.Count - 1
                ' A row whose RowID cannot be read becomes -1. Delete_3 then finds no header for
                ' it and returns False, which stops the loop.
                Dim RowID_ As Long = Validating.GetNumericValue(Dt.Rows(i).Item(RowID), -1)
                If Not Delete_3(RowID_) Then
                    Exit Try
                End If
            Next

            Result_ = True


        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_2"
            End With
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Deletes one row by RowID and then refreshes the totals of the header it belonged to.
    ''' </summary>
    Private Function Delete_3(ByVal RowID_ As Long) As Boolean

        Dim Result_ As Boolean = False
        Dim Cmd As New SqlCommand()
        Try
            Dim Field() As Object = {RowID}
            Dim Value() As Object = {RowID_}

            Cmd = SQL_Builder.Build_Delete_Command(TableName_, Field, Value)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300

            ' The header id has to be read while the row still exists, so this lookup comes before
            ' ExecuteNonQuery. If it returns -1, nothing is deleted and the method returns False.
            Dim SL_InvoiceH_ID_ As Long = Get_SL_InvoiceH_ID(RowID_)
            If SL_InvoiceH_ID_ = -1 Then Exit Try
            'Execute query.
            Cmd.ExecuteNonQuery()

            If Not Update_SummurizeInHeader(SL_InvoiceH_ID_) Then
                Exit Try
            End If

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_3"
            End With

        Finally
            Cmd.Dispose()
        End Try

        Return Result_

    End Function


    ''' <summary>
    ''' Deletes every top-level line of a header through Delete_, which also removes each line's
    ''' component children. It stops at the first failure, and earlier deletes stay in the
    ''' transaction. A header with no lines gives True.
    ''' </summary>
    Public Function Delete_4(ByVal SL_InvoiceH_ID_ As Long) As Boolean

        Dim Result_ As Boolean = False

        Try

            Dim Dt As DataTable = Select_All(SL_InvoiceH_ID_, "")

            For i As Integer = 0 To Dt.Rows.Count - 1
                Dim RowID_ As Long = Validating.GetNumericValue(Dt.Rows(i).Item(RowID), -1)
                If Not Delete_(RowID_) Then
                    Exit Try
                End If
            Next

            Result_ = True

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_4"
            End With
        End Try

        Return Result_

    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Reads one row by RowID on its own connection, outside Transaction_. Errors are recorded in
    ''' Err_ and then rethrown, unlike the write methods. The result is the first table filled,
    ''' which is empty when no row matches.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dt_ As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try

            Cn_.Open()

            'Creating SQL query.
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn_
            ' The read commands allow 2000 seconds, compared with 300 for the writes.
            Cmd.CommandTimeout = 2000

            'Add paramiters that user entered...
            Cmd.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = Cmd
            Da.Fill(Dt_)

        Catch ex_SQL As SqlException
            With Err_
                .ErrDesc = ex_SQL.Message
                .ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Dt_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns the top-level lines of one header, each with barcode, good name, unit name,
    ''' technical number and its count of component rows. Where_ is appended after WHERE (1=1) and
    ''' filters the outer query Q. It must therefore be empty or begin with AND, and it may use any
    ''' column Q exposes. Rows come back in ascending RowID order.
    ''' </summary>
    Public Function Select_All(ByVal SL_InvoiceH_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable

        Dim Dt_ As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim Clms, Str_Declare, Str_Where As String
            Clms = ""
            Str_Declare = ""
            Str_Where = ""

            Str_Declare = ""
            ' Finds the company's default coding system for the barcode join. If there is none,
            ' the variable stays NULL, the join matches nothing, and Barcode is NULL. If several
            ' rows match, the variable keeps a value from one of them.
            Str_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_Declare &= "FROM CM_CodingSystems CS" & vbCrLf
            Str_Declare &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            Str_Declare &= vbCrLf

            Clms = ""
            Clms &= "SELECT A.*" & vbCrLf
            Clms &= ",GC.Barcode" & vbCrLf
            Clms &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Clms &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Clms &= ",GTNH.TechnicalNo" & vbCrLf
            ' Count_DocD is the number of component rows linked to each line. It is 0 for lines of
            ' goods that are not FinalGo.
            Clms &= ",(SELECT COUNT(*) FROM SL_InvoiceD DD WHERE (DD.SL_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            Clms &= "FROM SL_InvoiceD A " & vbCrLf
            Clms &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            Clms &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Clms &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Clms &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            Clms &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            Clms &= "AND (A.SL_InvoiceD_ID IS NULL)" & vbCrLf

            Clms &= vbCrLf
            ' READ UNCOMMITTED lets this separate connection see rows written but not yet
            ' committed, including those written under Transaction_ on the write connection.
            Str_Where = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= Str_Declare & vbCrLf
            Str_Where &= "SELECT * FROM " & vbCrLf
            Str_Where &= "(" & Clms & ")Q" & vbCrLf
            Str_Where &= "WHERE (1=1) " & vbCrLf
            Str_Where &= Where_ & vbCrLf
            Str_Where &= "ORDER BY RowID ASC" & vbCrLf
            Str_Where &= "" & vbCrLf

            Cn_.Open()

            With Cmd
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Where

                'Add paramiters that user entered...
                .Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)
                ' The company id is needed only by the coding-system lookup in the declare
                ' section.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Dt_)

        Catch ex_SQL As SqlException
            With Err_
                .ErrDesc = ex_SQL.Message
                .ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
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
            Cmd.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Dt_.Tables(0)

    End Function
    ''' <summary>
    ''' Returns the component rows of one line, matched by their parent link, with the same extra
    ''' columns as Select_All. The query has no ORDER BY, so the row order is not fixed. Delete_2
    ''' relies on this method to find children.
    ''' </summary>
    Public Function Select_All_2(ByVal SL_InvoiceD_ID_ As Long _
                               , ByVal Where_ As String _
                               ) As DataTable

        Dim Dt_ As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand

        Try
            Dim Clms, Str_Declare, Str_Where As String
            Clms = ""
            Str_Declare = ""
            Str_Where = ""

            Str_Declare = ""
            Str_Declare &= "DECLARE @CM_CodingSystems_ID AS INT" & vbCrLf
            Str_Declare &= "SELECT @CM_CodingSystems_ID = CS.RowID" & vbCrLf
            Str_Declare &= "FROM CM_CodingSystems CS" & vbCrLf
            Str_Declare &= "WHERE (CS.IsDefault = 1)" & vbCrLf
            Str_Declare &= "AND (CS.GN_Company_ID = @GN_Company_ID)" & vbCrLf

            Str_Declare &= vbCrLf

            Clms = ""
            Clms &= "SELECT A.*" & vbCrLf
            Clms &= ",GC.Barcode" & vbCrLf
            Clms &= ",G.RowName AS CM_Good_ID_N" & vbCrLf
            Clms &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            Clms &= ",GTNH.TechnicalNo" & vbCrLf
            Clms &= ",(SELECT COUNT(*) FROM SL_InvoiceD DD WHERE (DD.SL_InvoiceD_ID = A.RowID)) AS Count_DocD" & vbCrLf
            Clms &= "FROM SL_InvoiceD A " & vbCrLf
            Clms &= "LEFT JOIN CM_Good G ON A.CM_Good_ID = G.RowID" & vbCrLf
            Clms &= "LEFT JOIN CM_GoodCodes GC ON A.CM_Good_ID = GC.CM_Good_ID AND GC.CM_CodingSystems_ID = @CM_CodingSystems_ID" & vbCrLf
            Clms &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            Clms &= "LEFT JOIN CM_GoodTechnicalNoH GTNH ON A.CM_GoodTechnicalNoH_ID = GTNH.RowID" & vbCrLf
            Clms &= "WHERE (A.SL_InvoiceD_ID = @SL_InvoiceD_ID)" & vbCrLf

            Clms &= vbCrLf
            Str_Where = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Where &= Str_Declare & vbCrLf
            Str_Where &= "SELECT * FROM " & vbCrLf
            Str_Where &= "(" & Clms & ")Q" & vbCrLf
            Str_Where &= "WHERE (1=1) " & vbCrLf
            Str_Where &= Where_ & vbCrLf
            Str_Where &= "" & vbCrLf

            Cn_.Open()

            With Cmd
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Where

                'Add paramiters that user entered...
                .Parameters.AddWithValue("@SL_InvoiceD_ID", SL_InvoiceD_ID_)
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            End With

            Da.SelectCommand = Cmd
            Da.Fill(Dt_)

        Catch ex_SQL As SqlException
            With Err_
                .ErrDesc = ex_SQL.Message
                .ErrNumber = Err.Number & "/" & ex_SQL.ErrorCode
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
            Cmd.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Dt_.Tables(0)

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Returns the header id of a detail row, or -1 when the row does not exist or the query fails.
    ''' Unlike the Select methods, it records errors without rethrowing them. Its own READ
    ''' UNCOMMITTED connection lets it find rows still uncommitted under Transaction_.
    ''' </summary>
    Public Function Get_SL_InvoiceH_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand()


        Try
            Dim str_Query As String = ""

            str_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Query &= "SELECT SL_InvoiceH_ID " & vbCrLf
            str_Query &= "FROM SL_InvoiceD A" & vbCrLf
            str_Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            str_Query &= "" & vbCrLf

            Cn_.Open()
            With Cmd
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = str_Query

                'Add paramiters that user entered...
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns Nothing when no row matches. -1 is the fallback passed to
                ' GetNumericValue for that case.
                Result_ = Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SL_InvoiceH_ID"
            End With
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Returns the good of a detail row, using the same lookup pattern, with -1 for a missing row
    ''' or a failed query.
    ''' </summary>
    Public Function Get_CM_Good_ID(ByVal RowID_ As Long) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand()


        Try
            Dim str_Query As String = ""

            str_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Query &= "SELECT CM_Good_ID " & vbCrLf
            str_Query &= "FROM SL_InvoiceD A" & vbCrLf
            str_Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            str_Query &= "" & vbCrLf

            Cn_.Open()
            With Cmd
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = str_Query

                'Add paramiters that user entered...
                .Parameters.AddWithValue("@RowID", RowID_)
                Result_ = Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CM_Good_ID"
            End With
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_
    End Function

    ''' <summary>
    ''' Counts every detail row of the header, component children included, so the result can differ
    ''' from the header's CountDetail. For example, one FinalGo line with 3 components gives 4 here
    ''' but a CountDetail of 1. No CommandTimeout is set, so the SqlCommand default applies. Returns
    ''' -1 on failure.
    ''' </summary>
    Public Function Get_Count_RowID(ByVal SL_InvoiceH_ID_ As Long) As Long
        Dim Result_ As Long = -1

        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand()


        Try
            Dim str_Query As String = ""

            str_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            str_Query &= "SELECT COUNT(A.RowID) " & vbCrLf
            str_Query &= "FROM SL_InvoiceD A" & vbCrLf
            str_Query &= "WHERE (A.SL_InvoiceH_ID = @SL_InvoiceH_ID)" & vbCrLf
            str_Query &= "" & vbCrLf

            Cn_.Open()
            With Cmd
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = str_Query

                'Add paramiters that user entered...
                .Parameters.AddWithValue("@SL_InvoiceH_ID", SL_InvoiceH_ID_)
                Result_ = Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch ex_Sql As SqlException
            With Err_
                .ErrDesc = ex_Sql.Message
                .ErrNumber = Err.Number & "/" & ex_Sql.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_Count_RowID"
            End With
        Finally
            Cmd = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Result_
    End Function


#End Region

End Class
End Namespace
