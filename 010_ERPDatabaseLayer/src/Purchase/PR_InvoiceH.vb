Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Purchase
    ''' <summary>
    ''' Reads and writes purchase invoice header rows in PR_InvoiceH. Insert_, the Update_ methods
    ''' and Delete_ run on the Connection_ and Transaction_ given by the caller, so several calls
    ''' can share one transaction with the PR_InvoiceD and GN_Appendix work they start. The read
    ''' methods open their own connection from PublicVariables.CnString. Failures in the write
    ''' methods are not thrown: they are recorded in PublicVariables.Err_ and the method returns
    ''' False.
    ''' </summary>
    Public Class PR_InvoiceH

        ''' <summary>
        ''' Prefix joined with the method name to fill Err_.ErrRutine, so a recorded error carries
        ''' the routine it came from.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceH."
        ''' <summary>
        ''' Passed to SQL_Builder by Insert_, the Update_ methods and Delete_. The hand-written
        ''' SELECT texts name PR_InvoiceH literally, so renaming the table means changing both
        ''' places.
        ''' </summary>
        Public Const TableName_ As String = "PR_InvoiceH"
        'Fields
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID_Vendor As String = "GN_Person_GN_Fix_PersonType_ID_Vendor"
        Public Const GN_Person_GN_Fix_PersonType_ID_Supplier As String = "GN_Person_GN_Fix_PersonType_ID_Supplier"
        ''' <summary>
        ''' Discount and tax kind columns. Insert_ writes NULL to both, and Update_Discount and
        ''' Update_Tax later set them to an Enums.PR_Fix_PercentOrPrice value chosen from the
        ''' percent and the total they are given.
        ''' </summary>
        Public Const PR_Fix_PercentOrPrice_ID_Discount As String = "PR_Fix_PercentOrPrice_ID_Discount"
        Public Const PR_Fix_PercentOrPrice_ID_Tax As String = "PR_Fix_PercentOrPrice_ID_Tax"
        ''' <summary>
        ''' Links to an order-to-buy header and a receive/pay header. Insert_ does not list these
        ''' columns; only Update_PR_OrderToBuyH_ID and Update_TR_RecPayH_ID write them.
        ''' </summary>
        Public Const PR_OrderToBuyH_ID As String = "PR_OrderToBuyH_ID"
        Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
        Public Const PR_AccDocPatternType_InvoiceH_ID As String = "PR_AccDocPatternType_InvoiceH_ID"
        Public Const DocNo As String = "DocNo"
        Public Const FDate As String = "FDate"
        Public Const Conditions As String = "Conditions"
        Public Const DiscountPercent As String = "DiscountPercent"
        Public Const DiscountTot As String = "DiscountTot"
        Public Const TaxPercent As String = "TaxPercent"
        Public Const TaxTot As String = "TaxTot"
        ''' <summary>
        ''' Count and sum columns start at zero in Insert_. Nothing in this class computes them;
        ''' Update_Discount and Update_Tax leave that to PR_InvoiceD.Update_SummurizeInHeader after
        ''' storing their own values.
        ''' </summary>
        Public Const CountDetail As String = "CountDetail"
        Public Const SumItemTot As String = "SumItemTot"
        Public Const SumDiscountItemTot As String = "SumDiscountItemTot"
        Public Const SumTaxItemTot As String = "SumTaxItemTot"
        Public Const SumInvoiceIncreaseTot As String = "SumInvoiceIncreaseTot"
        Public Const SumInvoiceDecreaseTot As String = "SumInvoiceDecreaseTot"
        Public Const PayableTot As String = "PayableTot"
        Public Const RowDesc As String = "RowDesc"
        ''' <summary>
        ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Every update
        ''' method fills UpdatedBy, FDateUpdate, FTimeUpdate and UpdateServerDateTime, and passes a
        ''' RowUpdateVersion + 1 expression.
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        ''' <summary>
        ''' Supplied by the caller of Insert_. None of the update methods include it in their field
        ''' lists, so it keeps its first value.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
        'Local Variables
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Shared by every write command and by the PR_InvoiceD and GN_Appendix objects created
        ''' inside the write methods. The read methods, IsUnique_DocNo and the Get_ methods ignore
        ''' both fields.
        ''' </summary>
        Private Connection_ As SqlConnection
        'Properties (Get/Set)
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting Connection or Transaction after construction repoints the instance. The next
        ''' write uses whatever is set at that moment.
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
        ''' Use this constructor before calling any write method. Each command is given both
        ''' objects, and ADO.NET requires the connection to be open and the transaction to belong to
        ''' it.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the read methods,
        ''' CanEdit and CanDelete, because they open their own connections. A write from such an
        ''' instance fails at ExecuteNonQuery, the failure is recorded, and the method returns
        ''' False.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Adds one header row for the current company and user, with all counts and totals zeroed
        ''' and no discount or tax kind. Detail rows are not written here. The new RowID is not
        ''' returned. True only means ExecuteNonQuery finished without an exception.
        ''' </summary>
        Public Function Insert_(ByVal PR_AccDocPatternType_InvoiceH_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, ByVal DocNo_ As Long, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Insert As New SqlClient.SqlCommand
            Try
                'Initialize
                Dim GN_Company_ID_ As Int32 = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' Date and time are taken on the client, as strings from FarsiDate.strFarsiDate
                ' and MyFormatTime. Server time is not used here.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                'Initialize Values
                Dim DiscountPercent__ As Decimal = 0
                Dim DiscountTot__ As Decimal = 0
                Dim TaxPercent__ As Decimal = 0
                Dim TaxTot__ As Decimal = 0
                Dim CountDetail__ As Int32 = 0
                Dim SumItemTot__ As Decimal = 0
                Dim SumDiscountItemTot__ As Decimal = 0
                Dim SumTaxItemTot__ As Decimal = 0
                Dim SumInvoiceIncreaseTot__ As Decimal = 0
                Dim SumInvoiceDecreaseTot__ As Decimal = 0
                Dim PayableTot__ As Decimal = 0
                ' DBNull.Value stores the kind columns as NULL until a discount or tax is set
                ' through Update_Discount or Update_Tax.
                Dim PR_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
                Dim PR_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value

                ' Column list for the insert. xValues below keeps the same order entry for entry,
                ' so adding a column means inserting into both arrays at the same position.
                Dim xFields() As Object = {GN_Company_ID _
                    , GN_Person_GN_Fix_PersonType_ID_Vendor _
                    , GN_Person_GN_Fix_PersonType_ID_Supplier _
                    , PR_AccDocPatternType_InvoiceH_ID _
                    , PR_Fix_PercentOrPrice_ID_Discount _
                    , PR_Fix_PercentOrPrice_ID_Tax _
                    , DocNo _
                    , FDate _
                    , Conditions _
                    , DiscountPercent _
                    , DiscountTot _
                    , TaxPercent _
                    , TaxTot _
                    , CountDetail _
                    , SumItemTot _
                    , SumDiscountItemTot _
                    , SumTaxItemTot _
                    , SumInvoiceIncreaseTot _
                    , SumInvoiceDecreaseTot _
                    , PayableTot _
                    , RowDesc _
                    , InsertedBy _
                    , FDateInsert _
                    , FTimeInsert _
                    , UniqueIdentifierValue}

                ' Values in xFields order, which differs from the parameter order of Insert_. For
                ' example, PR_AccDocPatternType_InvoiceH_ID_ is the first argument but the fourth
                ' value, and DocNo_ is the fourth argument but the seventh value.
                Dim xValues() As Object = {GN_Company_ID_ _
                    , GN_Person_GN_Fix_PersonType_ID_Vendor_ _
                    , GN_Person_GN_Fix_PersonType_ID_Supplier_ _
                    , PR_AccDocPatternType_InvoiceH_ID_ _
                    , PR_Fix_PercentOrPrice_ID_Discount_ _
                    , PR_Fix_PercentOrPrice_ID_Tax_ _
                    , DocNo_ _
                    , FDate_ _
                    , Conditions_ _
                    , DiscountPercent__ _
                    , DiscountTot__ _
                    , TaxPercent__ _
                    , TaxTot__ _
                    , CountDetail__ _
                    , SumItemTot__ _
                    , SumDiscountItemTot__ _
                    , SumTaxItemTot__ _
                    , SumInvoiceIncreaseTot__ _
                    , SumInvoiceDecreaseTot__ _
                    , PayableTot__ _
                    , RowDesc_ _
                    , InsertedBy_ _
                    , FDateInsert_ _
                    , FTimeInsert_ _
                    , UniqueIdentifierValue_}

                ' SQL_Builder builds the command from the table name and the two arrays. The
                ' shared connection, the shared transaction and a 300 second timeout are attached
                ' afterwards.
                Cmd_Insert = SQL_Builder.Build_Insert_Command(TableName_, xFields, xValues)
                Cmd_Insert.Connection = Connection_
                Cmd_Insert.Transaction = Transaction_
                Cmd_Insert.CommandTimeout = 300
                ' The affected row count is not read. Success means only that no exception was
                ' raised.
                Cmd_Insert.ExecuteNonQuery()

                Ret = True
            Catch ex As SqlException
                ' For a SqlException the server message and a combined number are stored, and
                ' control falls through to return False. The number is Err.Number and ex.ErrorCode
                ' joined by a slash.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                ' Any other failure is recorded from the VB Err object. This includes the CInt
                ' overflow above and a command with no connection.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                ' Runs whether or not the insert succeeded, so the command is disposed on both
                ' paths.
                Cmd_Insert.Dispose()

            End Try

            Return Ret
        End Function

        ''' <summary>
        ''' Rewrites the editable header fields of row RowID_ and stamps the update audit columns.
        ''' The company, the amounts, the kind columns and the two link columns are left as they
        ''' are. A RowID_ that matches no row still returns True, because the row count is not
        ''' checked.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal PR_AccDocPatternType_InvoiceH_ID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, ByVal DocNo_ As Long, ByVal FDate_ As String, ByVal Conditions_ As String, ByVal RowDesc_ As String) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Update As New SqlClient.SqlCommand
            Try
                'Initialize
                Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Both values are the <<Sql_Keyword>> marker followed by SQL text, GETDATE() and
                ' (RowUpdateVersion + 1). They are handed to Build_Update_Command instead of
                ' values computed on the client.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                'Initialize Values

                Dim xFields() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor _
                , GN_Person_GN_Fix_PersonType_ID_Supplier _
                , PR_AccDocPatternType_InvoiceH_ID _
                , DocNo _
                , FDate _
                , Conditions _
                , RowDesc _
                , UpdatedBy _
                , FDateUpdate _
                , FTimeUpdate _
                , UpdateServerDateTime _
                , RowUpdateVersion}

                Dim xValues() As Object = {GN_Person_GN_Fix_PersonType_ID_Vendor_ _
                    , GN_Person_GN_Fix_PersonType_ID_Supplier_ _
                    , PR_AccDocPatternType_InvoiceH_ID_ _
                    , DocNo_ _
                    , FDate_ _
                    , Conditions_ _
                    , RowDesc_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                ' The WHERE text is built from the RowID constant as (RowID = @RowID). The id
                ' itself is bound as a parameter after the builder returns, so it never becomes
                ' part of the SQL text.
                Cmd_Update = SQL_Builder.Build_Update_Command(TableName_, xFields, xValues, "(" & RowID & " = @" & RowID & ")")
                Cmd_Update.Connection = Connection_
                Cmd_Update.Transaction = Transaction_
                Cmd_Update.CommandTimeout = 300
                ' AddWithValue infers the parameter type from the Long argument, which maps to
                ' bigint.
                Cmd_Update.Parameters.AddWithValue("@" & RowID, RowID_)
                'End: Setting Value for Parameters

                Cmd_Update.ExecuteNonQuery()
                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Cmd_Update.Dispose()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Stores the invoice-level discount percent, discount total and discount kind. It then
        ''' runs PR_InvoiceD.Update_SummurizeInHeader for the same header on the shared transaction.
        ''' True only when both steps succeed.
        ''' </summary>
        Public Function Update_Discount(ByVal RowID_ As Long, ByVal DiscountPercent_ As Decimal, ByVal DiscountTot_ As Decimal) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Update As New SqlClient.SqlCommand
            Try
                ' Kind rule: a percent above zero gives Percent; a zero percent with a positive
                ' total gives Price; anything else stays NULL. For example, (5, 250) gives
                ' Percent, (0, 250) gives Price, and (0, 0) gives NULL. A negative percent also
                ' gives NULL, because it is neither above nor equal to zero.
                Dim PR_Fix_PercentOrPrice_ID_Discount_ As Object = DBNull.Value
                If DiscountPercent_ > 0 Then
                    PR_Fix_PercentOrPrice_ID_Discount_ = Enums.PR_Fix_PercentOrPrice.Percent
                ElseIf DiscountPercent_ = 0 And DiscountTot_ > 0 Then
                    PR_Fix_PercentOrPrice_ID_Discount_ = Enums.PR_Fix_PercentOrPrice.Price
                End If
                'Initialize
                Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Only the three discount columns and the audit columns are written. Tax and the
                ' sum columns are untouched by this statement.
                Dim xFields() As Object = {DiscountPercent _
                    , DiscountTot _
                    , PR_Fix_PercentOrPrice_ID_Discount _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion}

                Dim xValues() As Object = {DiscountPercent_ _
                    , DiscountTot_ _
                    , PR_Fix_PercentOrPrice_ID_Discount_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                ' Same keyed WHERE text and @RowID binding as in Update_.
                Cmd_Update = SQL_Builder.Build_Update_Command(TableName_, xFields, xValues, "(" & RowID & " = @" & RowID & ")")
                Cmd_Update.Connection = Connection_
                Cmd_Update.Transaction = Transaction_
                Cmd_Update.CommandTimeout = 300
                Cmd_Update.Parameters.AddWithValue("@" & RowID, RowID_)

                ' The header is written first. The summary call runs afterwards on the same
                ' transaction, so within that transaction it sees the discount values just stored.
                Cmd_Update.ExecuteNonQuery()

                'SummuriseDetail
                Dim PRID As New PR_InvoiceD(Transaction_, Connection_)
                ' If the summary returns False, Exit Function leaves with the function's implicit
                ' value, which is False. The header update has already run by then; its outcome
                ' rests with whoever owns Transaction_.
                If Not PRID.Update_SummurizeInHeader(RowID_) Then Exit Function

                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Cmd_Update.Dispose()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Tax counterpart of Update_Discount. It uses the same kind rule with TaxPercent_ and
        ''' TaxTot_, writes only the tax and audit columns, and then runs the same summary step.
        ''' </summary>
        Public Function Update_Tax(ByVal RowID_ As Long, ByVal TaxPercent_ As Decimal, ByVal TaxTot_ As Decimal) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Update As New SqlClient.SqlCommand
            Try
                ' For example, TaxPercent_ 9 with any total gives Percent; 0 with TaxTot_ 120
                ' gives Price; 0 with 0 leaves NULL.
                Dim PR_Fix_PercentOrPrice_ID_Tax_ As Object = DBNull.Value
                If TaxPercent_ > 0 Then
                    PR_Fix_PercentOrPrice_ID_Tax_ = Enums.PR_Fix_PercentOrPrice.Percent
                ElseIf TaxPercent_ = 0 And TaxTot_ > 0 Then
                    PR_Fix_PercentOrPrice_ID_Tax_ = Enums.PR_Fix_PercentOrPrice.Price
                End If


                'Initialize
                Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim xFields() As Object = {TaxPercent _
                    , TaxTot _
                    , PR_Fix_PercentOrPrice_ID_Tax _
                    , UpdatedBy _
                    , FDateUpdate _
                    , FTimeUpdate _
                    , UpdateServerDateTime _
                    , RowUpdateVersion}

                Dim xValues() As Object = {TaxPercent_ _
                    , TaxTot_ _
                    , PR_Fix_PercentOrPrice_ID_Tax_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                ' Keyed on RowID_ exactly like the other update methods; the @RowID value is bound
                ' after the builder returns.
                Cmd_Update = SQL_Builder.Build_Update_Command(TableName_, xFields, xValues, "(" & RowID & " = @" & RowID & ")")
                Cmd_Update.Connection = Connection_
                Cmd_Update.Transaction = Transaction_
                Cmd_Update.CommandTimeout = 300
                Cmd_Update.Parameters.AddWithValue("@" & RowID, RowID_)

                Cmd_Update.ExecuteNonQuery()

                'SummuriseDetail
                Dim PRID As New PR_InvoiceD(Transaction_, Connection_)
                ' Same summary step and the same False-through-Exit-Function path as in
                ' Update_Discount.
                If Not PRID.Update_SummurizeInHeader(RowID_) Then Exit Function

                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                Cmd_Update.Dispose()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Sets or clears the order-to-buy link of one header. The parameter is typed Object so
        ''' that DBNull.Value can be assigned to it; only the link and the audit columns are
        ''' written, and no summary step runs.
        ''' </summary>
        Public Function Update_PR_OrderToBuyH_ID(ByVal RowID_ As Long, ByVal PR_OrderToBuyH_ID_ As Object) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Update As New SqlClient.SqlCommand
            Try
                'Initialize Values
                If PR_OrderToBuyH_ID_ = -1 Then
                    PR_OrderToBuyH_ID_ = DBNull.Value
                End If
                'Initialize
                Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Six fields paired by position with the six values below.
                Dim xFields() As Object = {PR_OrderToBuyH_ID _
                , UpdatedBy _
                , FDateUpdate _
                , FTimeUpdate _
                , UpdateServerDateTime _
                , RowUpdateVersion}

                Dim xValues() As Object = {PR_OrderToBuyH_ID_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                ' Same keyed WHERE text as the other updates, with @RowID bound afterwards.
                Cmd_Update = SQL_Builder.Build_Update_Command(TableName_, xFields, xValues, "(" & RowID & " = @" & RowID & ")")
                Cmd_Update.Connection = Connection_
                Cmd_Update.Transaction = Transaction_
                Cmd_Update.CommandTimeout = 300
                Cmd_Update.Parameters.AddWithValue("@" & RowID, RowID_)
                'End: Setting Value for Parameters

                Cmd_Update.ExecuteNonQuery()
                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_PR_OrderToBuyH_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_PR_OrderToBuyH_ID"

            Finally
                Cmd_Update.Dispose()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Same pattern as Update_PR_OrderToBuyH_ID, applied to the receive/pay header link.
        ''' </summary>
        Public Function Update_TR_RecPayH_ID(ByVal RowID_ As Long, ByVal TR_RecPayH_ID_ As Object) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Update As New SqlClient.SqlCommand
            Try
                'Initialize Values
                If TR_RecPayH_ID_ = -1 Then
                    TR_RecPayH_ID_ = DBNull.Value
                End If
                'Initialize
                Dim UpdatedBy_ As Int32 = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                ' Only the link column and the audit columns appear, so amounts and other links
                ' keep their values.
                Dim xFields() As Object = {TR_RecPayH_ID _
                , UpdatedBy _
                , FDateUpdate _
                , FTimeUpdate _
                , UpdateServerDateTime _
                , RowUpdateVersion}

                Dim xValues() As Object = {TR_RecPayH_ID_ _
                    , UpdatedBy_ _
                    , FDateUpdate_ _
                    , FTimeUpdate_ _
                    , UpdateServerDateTime_ _
                    , RowUpdateVersion_}

                Cmd_Update = SQL_Builder.Build_Update_Command(TableName_, xFields, xValues, "(" & RowID & " = @" & RowID & ")")
                Cmd_Update.Connection = Connection_
                Cmd_Update.Transaction = Transaction_
                Cmd_Update.CommandTimeout = 300
                Cmd_Update.Parameters.AddWithValue("@" & RowID, RowID_)
                'End: Setting Value for Parameters

                Cmd_Update.ExecuteNonQuery()
                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_TR_RecPayH_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_TR_RecPayH_ID"

            Finally
                Cmd_Update.Dispose()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Removes a header together with its dependents, all on Transaction_. First go appendix
        ''' rows of type PR_InvoiceH for this id, then all PR_InvoiceD rows through Delete_4, then
        ''' the header row itself. Warehouse and accounting documents are not checked here; those
        ''' checks are in CanDelete.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Ret As Boolean = False
            Dim Cmd_Delete As New SqlClient.SqlCommand
            Try

                'Delete all GN_Appendix
                Dim GNA As New General.GN_Appendix(Transaction_, Connection_)
                ' The dependents go first. A False from either call stops the method before the
                ' header row is deleted, and Exit Function returns False.
                If Not GNA.Delete_(Enums.GN_Fix_AppendixType.PR_InvoiceH, RowID_) Then Exit Function
                'Delete all InvoiceD
                Dim PRID As New PR_InvoiceD(Transaction_, Connection_)
                If Not PRID.Delete_4(RowID_) Then Exit Function

                ' The delete condition is given as field and value arrays, here just the RowID
                ' column and RowID_.
                Dim xWHFields() As Object = {RowID}
                Dim xWHValues() As Object = {RowID_}

                Cmd_Delete = SQL_Builder.Build_Delete_Command(TableName_, xWHFields, xWHValues)
                Cmd_Delete.Connection = Connection_
                Cmd_Delete.Transaction = Transaction_
                Cmd_Delete.CommandTimeout = 300
                ' As with the insert, the deleted row count is not read, so deleting an id that
                ' does not exist still returns True.
                Cmd_Delete.ExecuteNonQuery()

                Ret = True
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                Cmd_Delete.Dispose()
            End Try
            Return Ret
        End Function
        ''' <summary>
        ''' Returns every column of the headers whose RowID equals RowID_. It uses a separate
        ''' connection from PublicVariables.CnString, so it is not part of Transaction_. Unlike the
        ''' write methods, it rethrows after recording the error.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Where_ As String = ""
            Try
                ' Where text that refers to the @RowID parameter. The value is bound below, after
                ' the builder has produced the command.
                Where_ = RowID & " = @" & RowID

                Cn.Open()
                Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
                Cmd.Connection = Cn
                ' Reads allow 2000 seconds, against 300 seconds for the write commands.
                Cmd.CommandTimeout = 2000
                'Start: Setting Value for Parameters
                Cmd.Parameters.AddWithValue("@" & RowID, RowID_)
                'End: Setting Value for Parameters
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Throw rethrows the caught exception after Err_ is filled. Callers such as
                ' CanEdit and CanDelete, which do not catch, see the failure as an exception.
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                ' Closes only when Open succeeded. A failed Open leaves the state Closed with
                ' nothing to close.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            ' Every failure path rethrows, so reaching this return means Fill ran and the DataSet
            ' has its first table, possibly with no rows.
            Return Ds.Tables(0)
        End Function
        ''' <summary>
        ''' Lists headers of the current company. Each row carries the vendor and supplier codes and
        ''' names, the receive/pay document number, the accounting document from the invoice
        ''' auto-doc and its financial year name, and the inserting and updating user names. Filters
        ''' are: vendor and supplier when not -1, a date or number range chosen by SearchDocs_, and
        ''' the free Where_ text applied to the outer query.
        ''' </summary>
        Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As Enums.SearchDocs, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Try
                Sql = ""
                Sql &= "SELECT A.*" & vbCrLf
                Sql &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
                Sql &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
                Sql &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
                Sql &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
                Sql &= ",RPH.DocNo AS RPH_DocNo" & vbCrLf
                Sql &= "" & vbCrLf
                Sql &= ",DD.AC_DocH_ID " & vbCrLf
                Sql &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
                Sql &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
                Sql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql &= "FROM PR_InvoiceH A " & vbCrLf
                ' All joins are LEFT. Headers without a vendor, supplier, payment link or
                ' accounting document still appear, with NULL in those columns.
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' An accounting detail row matches an invoice only when its AutoDocID equals the
                ' invoice RowID, its AC_Fix_AutoDoc_ID equals PR_InvoiceAutoDoc and its
                ' AutoDoc_Recognition is 1. The enum is written into the text as an integer. If
                ' several such rows match one invoice, that invoice appears once per matching row.
                Sql &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.PR_InvoiceAutoDoc) & " AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Sql &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
                Sql &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
                ' The company condition is always present and uses the current company id bound
                ' below.
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' -1 means no vendor filter: the condition is left out, but the parameter is still
                ' bound. For example, vendor 12 with supplier -1 adds only the vendor condition.
                If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                    Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
                End If
                If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                    Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf
                End If

                ' SearchByDate applies BETWEEN to the FDate strings, and SearchByNumber applies it
                ' to DocNo; both ends are included. SearchAll and any other value add nothing, so
                ' the range arguments are then ignored.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchByDate
                        Sql &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchByNumber
                        Sql &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchAll
                End Select

                Sql &= "" & vbCrLf


                ' Wraps the query as derived table Q so that Where_ can filter on computed aliases
                ' such as GN_Person_ID_Vendor_N. WHERE (1=1) lets Where_ be empty or start with
                ' AND.
                Dim sql_Select As String = ""
                ' READ UNCOMMITTED for this batch lets the read go past rows locked by open
                ' transactions, at the cost of possibly returning data that is later rolled back.
                sql_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_Select &= "SELECT * FROM " & vbCrLf
                sql_Select &= "(" & Sql & ")Q" & vbCrLf
                sql_Select &= "WHERE (1=1) " & vbCrLf
                sql_Select &= "" & Where_ & "" & vbCrLf
                sql_Select &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sql_Select
                With Cmd

                    ' All seven parameters are bound every time, even those whose conditions were
                    ' left out. SQL Server accepts parameters that the text does not reference.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                End With
                Da.SelectCommand = Cmd
                ' Fill opens no extra connection; it uses Cn, which was opened above and is closed
                ' in Finally.
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ds.Tables(0)
        End Function
        ''' <summary>
        ''' True when no other header of the current company has DocNo_. Excluding RowID_ stops a
        ''' record being edited from clashing with itself; for a new record, pass a RowID_ that
        ''' matches no row. For example, with DocNo 15 stored on row 7, (15, 7) counts 0 and returns
        ''' True, while (15, 9) counts 1 and returns False. Any error leaves the result False.
        ''' </summary>
        Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean
            Dim Ret As Boolean = False
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                ' Same READ UNCOMMITTED prefix as the list queries, so rows still uncommitted in
                ' other transactions are counted too.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT COUNT(*) " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "AND (A.DocNo = @DocNo)" & vbCrLf
                Sql &= "AND (A.RowID <> @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                With Cmd

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DocNo", DocNo_)
                    .Parameters.AddWithValue("@RowID", RowID_)


                End With

                ' The COUNT scalar is passed through GetNumericValue with 0 as its second
                ' argument, converted to Int64 and compared with zero.
                If CType(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0), Int64) = 0 Then
                    Ret = True
                Else
                    Ret = False
                End If

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_DocNo"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Proposes the next document number for the current company as the highest DocNo plus one.
        ''' With no rows, ISNULL turns MAX's NULL into 0, so the first number is 1; stored numbers
        ''' 3, 8 and 41 give 42. On error, Ret keeps its starting value of -1.
        ''' </summary>
        Public Function Get_New_DocNo() As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' The scalar passes through GetNumericValue with 1 as its second argument and is
                ' converted with CLng.
                Ret = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 1))
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_DocNo"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Reads the stored SumItemTot of one header by RowID alone, with no company condition. Ret
        ''' starts at 0 and stays 0 if the query fails.
        ''' </summary>
        Public Function Get_SumItemTot(ByVal RowID_ As Long) As Decimal
            Dim Ret As Decimal = 0
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT SumItemTot " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' The decimal comes from GetNumericValue with 0 as its second argument; no
                ' recalculation from detail rows happens here.
                Ret = WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), 0)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SumItemTot"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SumItemTot"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function
        ''' <summary>
        ''' Returns the stored vendor link of one header, filtered by RowID only. Ret stays -1 on
        ''' error, and -1 is also the second argument to GetNumericValue. This is the same number
        ''' that Select_All and Select_For_WH_InputDocH treat as no vendor filter.
        ''' </summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID_Vendor(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT GN_Person_GN_Fix_PersonType_ID_Vendor " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Ret = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Supplier counterpart of the vendor getter. It has the same RowID-only filter and the
        ''' same -1 starting value and second argument.
        ''' </summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID_Supplier(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT GN_Person_GN_Fix_PersonType_ID_Supplier " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Ret = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function
        ''' <summary>
        ''' Returns the order-to-buy link of one header, with -1 as the starting value and as
        ''' GetNumericValue's second argument. That is the number Update_PR_OrderToBuyH_ID turns
        ''' into NULL.
        ''' </summary>
        Public Function Get_PR_OrderToBuyH_ID(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT PR_OrderToBuyH_ID " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Ret = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_PR_OrderToBuyH_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_PR_OrderToBuyH_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function
        ''' <summary>
        ''' Receive/pay link getter, built like the order-to-buy getter, with -1 as the starting
        ''' value and the GetNumericValue second argument.
        ''' </summary>
        Public Function Get_TR_RecPayH_ID(ByVal RowID_ As Long) As Long
            Dim Ret As Long = -1
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT TR_RecPayH_ID " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Ret = CLng(WelmeviaValidation.Validating.GetNumericValue(Cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_TR_RecPayH_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_TR_RecPayH_ID"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function
        ''' <summary>
        ''' Returns the stored FDate string of one header. Ret is empty if the query fails, and
        ''' GetStringValue gets 0 as its second argument.
        ''' </summary>
        Public Function Get_FDate(ByVal RowID_ As Long) As String
            Dim Ret As String = ""
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql &= "SELECT FDate " & vbCrLf
                Sql &= "FROM PR_InvoiceH A" & vbCrLf
                Sql &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = Sql
                Cmd.Parameters.AddWithValue("@RowID", RowID_)

                Ret = WelmeviaValidation.Validating.GetStringValue(Cmd.ExecuteScalar(), 0)
            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDate"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_FDate"

            Finally
                Cmd = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ret
        End Function

        ''' <summary>
        ''' Lists invoices of one vendor and supplier that no PR_InvoiceReturnH row points at, with
        ''' the same range and Where_ handling as Select_All. Both person conditions are always in
        ''' the text, so passing -1 does not widen the search the way it does in Select_All.
        ''' </summary>
        Public Function Select_For_PR_InvoiceReturnH(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As Enums.SearchDocs, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Try
                Sql = ""
                Sql &= "SELECT A.*" & vbCrLf
                Sql &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
                Sql &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
                Sql &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
                Sql &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
                Sql &= ",RPH.DocNo AS RPH_DocNo" & vbCrLf
                Sql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql &= "FROM PR_InvoiceH A " & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
                ' Joins return headers by their PR_InvoiceH_ID. Together with the IRH.RowID IS
                ' NULL test below, any invoice that already has at least one return header is left
                ' out.
                Sql &= "LEFT JOIN PR_InvoiceReturnH IRH ON A.RowID = IRH.PR_InvoiceH_ID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "AND (IRH.RowID IS NULL)" & vbCrLf
                Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
                Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf

                ' Same SearchDocs_ branches as Select_All: a date range, a number range, or
                ' nothing for SearchAll.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchByDate
                        Sql &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchByNumber
                        Sql &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchAll
                End Select

                Sql &= "" & vbCrLf


                ' Same outer wrapper as Select_All. Where_ filters the derived table Q and must be
                ' empty or start with a connective such as AND.
                Dim sql_Select As String = ""
                sql_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_Select &= "SELECT * FROM " & vbCrLf
                sql_Select &= "(" & Sql & ")Q" & vbCrLf
                sql_Select &= "WHERE (1=1) " & vbCrLf
                sql_Select &= "" & Where_ & "" & vbCrLf
                sql_Select &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sql_Select
                With Cmd

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_PR_InvoiceReturnH"
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_PR_InvoiceReturnH"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists invoices of the current company that no warehouse input document of type
        ''' PR_InvoiceH refers to through its AutoDocID. Vendor and supplier filters are optional
        ''' via -1, as in Select_All, and the range and Where_ handling is the same.
        ''' </summary>
        Public Function Select_For_WH_InputDocH(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal DocNo_1_ As Long, ByVal DocNo_2_ As Long, ByVal SearchDocs_ As Enums.SearchDocs, ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Try
                Sql = ""
                Sql &= "SELECT A.*" & vbCrLf
                Sql &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
                Sql &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
                Sql &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
                Sql &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
                Sql &= ",RPH.DocNo AS RPH_DocNo" & vbCrLf
                Sql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql &= "FROM PR_InvoiceH A " & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
                ' The type condition is inside the ON clause. Input documents of other types never
                ' match, so only a PR_InvoiceH-type input document excludes the invoice through
                ' the IS NULL test below.
                Sql &= "LEFT JOIN WH_InputDocH WIDH ON A.RowID = WIDH.AutoDocID AND WIDH.WH_Fix_InputDocHType_ID = " & CInt(Enums.WH_Fix_InputDocHType.PR_InvoiceH) & "" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "AND (WIDH.RowID IS NULL)" & vbCrLf
                ' -1 leaves out the vendor condition, and likewise the supplier condition below;
                ' the parameters are bound either way.
                If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                    Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbCrLf
                End If
                If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                    Sql &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbCrLf
                End If


                Select Case SearchDocs_
                    Case Enums.SearchDocs.SearchByDate
                        Sql &= "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchByNumber
                        Sql &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case Enums.SearchDocs.SearchAll
                End Select

                Sql &= "" & vbCrLf

                Dim sql_Select As String = ""
                sql_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_Select &= "SELECT * FROM " & vbCrLf
                sql_Select &= "(" & Sql & ")Q" & vbCrLf
                sql_Select &= "WHERE (1=1) " & vbCrLf
                sql_Select &= "" & Where_ & "" & vbCrLf
                sql_Select &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandTimeout = 2000
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sql_Select
                With Cmd

                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)

                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)

                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)

                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_WH_InputDocH"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Lists invoices of the current company that have no auto-doc accounting detail. That
        ''' means no AC_DocD row of kind PR_InvoiceAutoDoc with AutoDoc_Recognition 1 and AutoDocID
        ''' equal to the invoice RowID. Only Where_ narrows the list further; there is no vendor,
        ''' supplier or range filter.
        ''' </summary>
        Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable
            Dim Ds As New DataSet
            Dim Da As New SqlClient.SqlDataAdapter
            Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlClient.SqlCommand
            Dim Sql As String
            Try
                Sql = ""
                Sql &= "SELECT A.*" & vbCrLf
                Sql &= ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbCrLf
                Sql &= ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbCrLf
                Sql &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbCrLf
                Sql &= ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbCrLf
                Sql &= ",RPH.DocNo AS RPH_DocNo" & vbCrLf
                Sql &= "" & vbCrLf
                Sql &= ",DD.AC_DocH_ID " & vbCrLf
                Sql &= ",DH.DocNo AS DocH_DocNo" & vbCrLf
                Sql &= ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
                Sql &= ",DH.AC_FinancialYear_ID" & vbCrLf
                Sql &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Sql &= "FROM PR_InvoiceH A " & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
                Sql &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Same auto-doc join conditions as in Select_All. Here they serve to detect
                ' whether such a detail row exists.
                Sql &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = " & CInt(Enums.AC_Fix_AutoDoc.PR_InvoiceAutoDoc) & " AND DD.AutoDoc_Recognition = 1" & vbCrLf
                Sql &= "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbCrLf
                Sql &= "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbCrLf
                ' Testing DD.RowID after the LEFT JOIN keeps only invoices for which no matching
                ' accounting detail row was found.
                Sql &= "WHERE (DD.RowID IS NULL)" & vbCrLf
                Sql &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql &= "" & vbCrLf


                Dim sql_Select As String = ""
                sql_Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                sql_Select &= "SELECT * FROM " & vbCrLf
                sql_Select &= "(" & Sql & ")Q" & vbCrLf
                sql_Select &= "WHERE (1=1) " & vbCrLf
                sql_Select &= "" & Where_ & "" & vbCrLf
                sql_Select &= "" & vbCrLf

                Cn.Open()
                Cmd.Connection = Cn
                Cmd.CommandType = CommandType.Text
                Cmd.CommandText = sql_Select
                With Cmd

                    ' Only the company parameter is bound, because the text has no other
                    ' placeholders apart from anything written into Where_.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                End With
                Da.SelectCommand = Cmd
                Da.Fill(Ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                Throw

            Finally
                Cmd.Dispose()
                Da.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try
            Return Ds.Tables(0)
        End Function
        ''' <summary>
        ''' Decides whether header RowID_ may be edited. It must exist, and if an accounting
        ''' document was generated for it, that document must not be locked and must belong to the
        ''' current financial year. Err_ is cleared first, and the first failing check sets ErrDesc.
        ''' Err_.MsgErr shows it only when IsShowErrMsg_ is True. Exceptions from Select_By_RowID
        ''' and the other lookups are not caught here.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret As Boolean = False
            'Initialize
            PublicVariables.Err_.ClearErr()
            'End Of: Initialize

            'Check Exists
            Dim dt As DataTable = Me.Select_By_RowID(RowID_)
            ' Zero rows means the record no longer exists. Ret stays False and control jumps to
            ' Line_0 with the not-found message set.
            If dt.Rows.Count <= 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo Line_0
            End If

            Dim AC_DocD_ As New Accounting.AC_DocD
            Dim AC_DocH_ As New Accounting.AC_DocH
            ' Looks up the accounting header generated for this invoice. -1 is taken to mean there
            ' is none, and then only the existence check applies.
            Dim AC_DocH_ID_ As Long = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PR_InvoiceAutoDoc, RowID_)

            If AC_DocH_ID_ <> -1 Then
                Dim dt_H As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
                ' The year starts at -1. If the accounting header row is not found, it stays -1,
                ' and the year comparison below refuses the edit unless the current year id is
                ' also -1.
                Dim AC_FinancialYear_ID_ As Long = -1
                If dt_H.Rows.Count > 0 Then
                    AC_FinancialYear_ID_ = CLng(WelmeviaValidation.Validating.GetNumericValue(dt_H.Rows(0)("AC_FinancialYear_ID"), -1))
                End If
                'Check IsLocked
                If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Line_0
                ElseIf AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo Line_0
                End If
            End If

            'End Of: Check Exists

            Ret = True
' Single exit point. Every failed check jumps here with Ret False, and success falls through after
' Ret is set True, so a message can appear only for a failure.
Line_0:
            'Show Error Msg
            If Ret = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Ret
        End Function
        ''' <summary>
        ''' Makes the same checks as CanEdit, plus one placed before the accounting checks: an
        ''' invoice that already has a warehouse input document of type PR_InvoiceH cannot be
        ''' deleted. The messages name deletion instead of editing.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret As Boolean = False
            'Initialize
            PublicVariables.Err_.ClearErr()
            'End Of: Initialize

            'Check Exists
            Dim dt As DataTable = Me.Select_By_RowID(RowID_)
            If dt.Rows.Count <= 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                GoTo Line_0
            End If

            Dim WH_InputDocH_ As New Warehouse.WH_InputDocH
            ' Any result other than -1 from Get_RowID means such a warehouse document exists. This
            ' check runs before the accounting lookup, so its message wins when both conditions
            ' hold.
            If WH_InputDocH_.Get_RowID(Enums.WH_Fix_InputDocHType.PR_InvoiceH, RowID_, False) <> -1 Then
                PublicVariables.Err_.ErrDesc = "برای این فاکتور رسید انبار ثبت شده است، امکان حذف وجود ندارد"
                GoTo Line_0
            End If

            Dim AC_DocD_ As New Accounting.AC_DocD
            Dim AC_DocH_ As New Accounting.AC_DocH
            ' Same accounting lookup as in CanEdit. When no generated document exists, deletion is
            ' allowed once the existence and warehouse checks have passed.
            Dim AC_DocH_ID_ As Long = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PR_InvoiceAutoDoc, RowID_)

            If AC_DocH_ID_ <> -1 Then
                Dim dt_H As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
                Dim AC_FinancialYear_ID_ As Long = -1
                If dt_H.Rows.Count > 0 Then
                    AC_FinancialYear_ID_ = CLng(WelmeviaValidation.Validating.GetNumericValue(dt_H.Rows(0)("AC_FinancialYear_ID"), -1))
                End If
                'Check IsLocked
                If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                    PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                    GoTo Line_0
                ElseIf AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo Line_0
                End If
            End If
            'End Of: Check Exists

            Ret = True
' Same single exit point as in CanEdit; a message is shown only when Ret is False and
' IsShowErrMsg_ is True.
Line_0:
            'Show Error Msg
            If Ret = False And IsShowErrMsg_ = True Then
                PublicVariables.Err_.MsgErr()
            End If
            Return Ret
        End Function
    End Class
End Namespace
