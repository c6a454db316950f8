Imports WelmeviaLibrary
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_DatabaseLayer.Accounting
Imports ERP_DatabaseLayer.Warehouse

Namespace Purchase
''' <summary>
''' Data-access class for the PR_InvoiceReturnH header table. Writes go through commands from
''' WelmeviaSQL.SQL_Builder on a connection and transaction supplied by the caller. Reads open fresh
''' connections built from PublicVariables.CnString. CanEdit and CanDelete decide whether a header
''' may be edited or deleted. The methods with Try blocks catch their own exceptions, record them in
''' PublicVariables.Err_ and signal failure through their return value (False, -1, 0.0, an empty
''' string or an empty table) instead of throwing.
''' </summary>
Public Class PR_InvoiceReturnH

#Region "Constructors"

    'Transaction
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)

        ' Binds the instance to an open connection and its transaction so that Insert_, the
        ' Update_ methods and Delete_ run inside the caller's unit of work. None of those methods
        ' opens, commits or rolls back anything, so committing or rolling back is left to the
        ' caller.
        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    'No Transaction
    Public Sub New()


    End Sub

#End Region

#Region "Table Attributes"

    ''' <summary>
    ''' Prefix for ErrRutine, so a logged error names the namespace, the class and then the method,
    ''' e.g. the prefix followed by Insert_.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnH."

    ''' <summary>
    ''' Table name handed to the SQL builder. The hand-written queries below spell the same name
    ''' literally, so renaming the table means changing both.
    ''' </summary>
    Public Const TableName_ As String = "PR_InvoiceReturnH"

    ''' <summary>
    ''' Column-name constants used by the command builders here and by callers reading columns out
    ''' of the returned DataTables. Each value is spelled exactly like its constant name.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const GN_Person_GN_Fix_PersonType_ID_Vendor As String = "GN_Person_GN_Fix_PersonType_ID_Vendor"
    Public Const GN_Person_GN_Fix_PersonType_ID_Supplier As String = "GN_Person_GN_Fix_PersonType_ID_Supplier"
    Public Const PR_Fix_PercentOrPrice_ID_Discount As String = "PR_Fix_PercentOrPrice_ID_Discount"
    Public Const PR_Fix_PercentOrPrice_ID_Tax As String = "PR_Fix_PercentOrPrice_ID_Tax"
    ''' <summary>
    ''' The invoice link and the receipt/payment link are written neither by Insert_ nor by Update_.
    ''' They change only through Update_PR_InvoiceH_ID and Update_TR_RecPayH_ID.
    ''' </summary>
    Public Const PR_InvoiceH_ID As String = "PR_InvoiceH_ID"
    Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"
    Public Const PR_AccDocPatternType_InvoiceReturnH_ID As String = "PR_AccDocPatternType_InvoiceReturnH_ID"
    Public Const DocNo As String = "DocNo"
    Public Const FDate As String = "FDate"
    Public Const Conditions As String = "Conditions"
    ''' <summary>
    ''' Insert_ writes these discount, tax and summary columns as zero. Afterwards Update_Discount
    ''' and Update_Tax set only their own percent and total pairs. No method in this class writes
    ''' CountDetail, the Sum columns or PayableTot after the insert.
    ''' </summary>
    Public Const DiscountPercent As String = "DiscountPercent"
    Public Const DiscountTot As String = "DiscountTot"
    Public Const TaxPercent As String = "TaxPercent"
    Public Const TaxTot As String = "TaxTot"
    Public Const CountDetail As String = "CountDetail"
    Public Const SumItemTot As String = "SumItemTot"
    Public Const SumDiscountItemTot As String = "SumDiscountItemTot"
    Public Const SumTaxItemTot As String = "SumTaxItemTot"
    Public Const SumInvoiceIncreaseTot As String = "SumInvoiceIncreaseTot"
    Public Const SumInvoiceDecreaseTot As String = "SumInvoiceDecreaseTot"
    Public Const PayableTot As String = "PayableTot"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' InsertedBy, FDateInsert and FTimeInsert are written only by Insert_. The Updated columns are
    ''' written by each of the five update methods. The user comes from
    ''' PublicVariables.CurrentUserInfo_, and the date and time are computed in the application, not
    ''' on the server.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"

    ''' <summary>
    ''' The update methods set UpdateServerDateTime from GETDATE() and add one to RowUpdateVersion.
    ''' Insert_ lists none of InsertServerDateTime, UpdateServerDateTime or RowUpdateVersion, so
    ''' their values after an insert are decided by the database.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Variables"

    ''' <summary>
    ''' The caller's transaction. Every write command is enlisted in it, so it has to belong to
    ''' Connection_. The parameterless constructor leaves it Nothing.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
        Get
            Return (Transaction_)
        End Get
    End Property

    ''' <summary>
    ''' Used only by the write methods. Each select and lookup method declares a local Connection_
    ''' that shadows this field and opens it from PublicVariables.CnString.
    ''' </summary>
    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
        Get
            Return (Connection_)
        End Get
    End Property

#End Region

#Region " Insert - Update - Delete - One Record "

    ' ---------------------------------------------------------------------------------------------------------------
    ' Insert 
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal PR_AccDocPatternType_InvoiceReturnH_ID_ As Long, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, _
                            ByVal DocNo_ As Long, _
                            ByVal FDate_ As String, _
                            ByVal Conditions_ As String, _
                             ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Inserts a new header for the current company with every money total at zero and no
        ' discount or tax type. Returns True only after ExecuteNonQuery completes and gives back
        ' no key for the new row. DocNo_ is stored exactly as passed; nothing here checks it
        ' against existing numbers.
        Insert_ = False
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            'Insert command Build
            '---------------------
            Dim GN_Company_ID_Value_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            ' Company and inserting user come from global session state, not from parameters, so
            ' the row belongs to whichever company is current at call time. Select_All,
            ' IsUnique_DocNo and Get_New_DocNo filter on that same company.
            Dim InsertedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim RowUpdateVersion_Value_ As Integer = 0

            ' Every total starts at zero. Update_Discount and Update_Tax later overwrite their own
            ' percent/total pairs.
            Dim DiscountPercent_Value_ As Decimal = 0.0
            Dim DiscountTot_Value_ As Decimal = 0.0

            Dim TaxPercent_Value_ As Decimal = 0.0
            Dim TaxTot_Value_ As Decimal = 0.0

            Dim CountDetail_Value_ As Integer = 0
            Dim SumItemTot_Value_ As Decimal = 0.0
            Dim SumDiscountItemTot_Value_ As Decimal = 0.0
            Dim SumTaxItemTot_Value_ As Decimal = 0.0
            Dim SumInvoiceIncreaseTot_Value_ As Decimal = 0.0
            Dim SumInvoiceDecreaseTot_Value_ As Decimal = 0.0

            Dim PayableTot_Value_ As Decimal = 0.0

            ' These are DBNull rather than zero, so both percent-or-price type links stay empty
            ' until Update_Discount or Update_Tax chooses Percent or Price.
            Dim PR_Fix_PercentOrPrice_ID_Discount_Value_ As Object = DBNull.Value
            Dim PR_Fix_PercentOrPrice_ID_Tax_Value_ As Object = DBNull.Value

            ' ItemsColumn_ and ItemsValue_ are matched by position. A column added to one array
            ' must go into the other at the same index, or every later value shifts into the wrong
            ' column.
            Dim ItemsColumn_ As Object() = {GN_Company_ID, _
                                            GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, PR_AccDocPatternType_InvoiceReturnH_ID, _
                                            PR_Fix_PercentOrPrice_ID_Discount, PR_Fix_PercentOrPrice_ID_Tax, _
                                            DocNo, FDate, Conditions, _
                                            DiscountPercent, DiscountTot, TaxPercent, TaxTot, _
                                            CountDetail, SumItemTot, SumDiscountItemTot, SumTaxItemTot, SumInvoiceIncreaseTot, SumInvoiceDecreaseTot, PayableTot, RowDesc, _
                                            InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

            ' UniqueIdentifierValue_ is written as supplied by the caller, and no update method in
            ' this class changes it afterwards.
            Dim ItemsValue_ As Object() = {GN_Company_ID_Value_, _
                                           GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, PR_AccDocPatternType_InvoiceReturnH_ID_, _
                                            PR_Fix_PercentOrPrice_ID_Discount_Value_, PR_Fix_PercentOrPrice_ID_Tax_Value_, _
                                            DocNo_, FDate_, Conditions_, _
                                            DiscountPercent_Value_, DiscountTot_Value_, TaxPercent_Value_, TaxTot_Value_, _
                                            CountDetail_Value_, SumItemTot_Value_, SumDiscountItemTot_Value_, SumTaxItemTot_Value_, SumInvoiceIncreaseTot_Value_, SumInvoiceDecreaseTot_Value_, PayableTot_Value_, RowDesc_, _
                                            InsertedBy_Value_, FDateInsert_Value_, FTimeInsert_Value_, UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created at the top. If the
            ' instance came from the parameterless constructor, Connection_ is Nothing,
            ' ExecuteNonQuery throws, and the method returns False with the error in Err_.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ItemsColumn_, ItemsValue_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            ' Write commands are allowed 300 seconds; the read methods below allow 2000.
            Cmd_.CommandTimeout = 300
            'Executing sql command
            '----------------------            
            Cmd_.ExecuteNonQuery()

            'Returned value
            Insert_ = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                ' ErrNumber joins the VB error number and the SqlException ErrorCode with a slash,
                ' so both codes survive in one string.
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                ' Any non-SQL exception is described through the VB Err object. Insert_ keeps the
                ' False assigned at the top.
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Finally
            ' Runs on success and on failure and disposes whichever command Cmd_ refers to at that
            ' moment.
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Update  
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal PR_AccDocPatternType_InvoiceReturnH_ID_ As Long, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, _
                            ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, _
                            ByVal DocNo_ As Long, _
                            ByVal FDate_ As String, _
                            ByVal Conditions_ As String, _
                            ByVal RowDesc_ As String) As Boolean

        ' Overwrites the editable fields of row RowID_: people, pattern type, number, date,
        ' conditions and description. Company, totals, discount, tax and both link columns stay as
        ' they are. Returns True once the command has run, whether or not any row matched RowID_.
        Update_ = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            'Update sql command Build
            '-------------------------
            Dim UpdatedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Update audit values come from the same sources as in Insert_: the current user, the
            ' client date and the client time.
            Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Values starting with <<Sql_Keyword>> carry SQL expressions rather than data.
            ' GETDATE() stamps the server clock, and (RowUpdateVersion + 1) raises the stored
            ' counter in the same statement, e.g. 3 becomes 4. Each update method here uses this
            ' same pair.
            Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The two arrays must stay index-aligned. Index 0 is the vendor, index 6 is RowDesc
            ' and index 11 is the version counter.
            Dim ItemsColumn_ As Object() = {GN_Person_GN_Fix_PersonType_ID_Vendor, GN_Person_GN_Fix_PersonType_ID_Supplier, PR_AccDocPatternType_InvoiceReturnH_ID, _
                                            DocNo, FDate, Conditions, RowDesc, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, _
                                            UpdateServerDateTime, RowUpdateVersion}

            Dim ItemsValue_ As Object() = {GN_Person_GN_Fix_PersonType_ID_Vendor_, GN_Person_GN_Fix_PersonType_ID_Supplier_, PR_AccDocPatternType_InvoiceReturnH_ID_, _
                                           DocNo_, FDate_, Conditions_, RowDesc_, _
                                           UpdatedBy_Value_, FDateUpdate_Value_, FTimeUpdate_Value_, _
                                           UpdateServerDateTime_Value_, RowUpdateVersion_Value_}

            ' The WHERE text names @RowID, which is added to the returned command only afterwards.
            ' Without that parameter the statement would fail when executed.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ItemsColumn_, ItemsValue_, "(" + RowID + " = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Condititon Part
            '----------------
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()


            'Returned value
            '--------------
            Update_ = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Update  
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Update_Discount(ByVal RowID_ As Long, _
                                    ByVal DiscountPercent_ As Decimal, _
                                    ByVal DiscountTot_ As Decimal) As Boolean

        ' Writes the header's discount percent and discount total and picks the discount type from
        ' them. Then asks PR_InvoiceReturnD.Update_SummurizeInHeader to process the same row on
        ' the same transaction. Returns True only if both steps succeed.
        Update_Discount = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            'Update sql command Build
            '-------------------------
            Dim PR_Fix_PercentOrPrice_ID_Discount_Value_ As Object = DBNull.Value

            ' A positive percent gives Percent. A zero percent with a positive total gives Price.
            ' Anything else leaves the type DBNull. For example, (10, 500) gives Percent, (0, 500)
            ' gives Price, and both (0, 0) and (-5, 500) give DBNull.
            If DiscountPercent_ > 0.0 Then
                PR_Fix_PercentOrPrice_ID_Discount_Value_ = PR_Fix_PercentOrPrice.Percent
            ElseIf DiscountPercent_ = 0.0 And DiscountTot_ > 0.0 Then
                PR_Fix_PercentOrPrice_ID_Discount_Value_ = PR_Fix_PercentOrPrice.Price
            End If

            Dim UpdatedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ItemsColumn_ As Object() = {DiscountPercent, DiscountTot, PR_Fix_PercentOrPrice_ID_Discount, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, _
                                            UpdateServerDateTime, RowUpdateVersion}

            Dim ItemsValue_ As Object() = {DiscountPercent_, DiscountTot_, PR_Fix_PercentOrPrice_ID_Discount_Value_, _
                                           UpdatedBy_Value_, FDateUpdate_Value_, FTimeUpdate_Value_, _
                                           UpdateServerDateTime_Value_, RowUpdateVersion_Value_}


            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ItemsColumn_, ItemsValue_, "(" + RowID + " = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Condititon Part
            '----------------
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()

            Dim PR_InvoiceReturnD_ As New PR_InvoiceReturnD(Transaction_, Connection_)
            ' Runs after the header update with the same transaction and connection. If it returns
            ' False the method exits with False, and the discount change already executed stays in
            ' the caller's transaction for the caller to commit or roll back.
            If PR_InvoiceReturnD_.Update_SummurizeInHeader(RowID_) = False Then Exit Function

            'Returned value
            '--------------
            Update_Discount = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Update  
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Update_Tax(ByVal RowID_ As Long, _
                                ByVal TaxPercent_ As Decimal, _
                                ByVal TaxTot_ As Decimal) As Boolean

        ' Tax counterpart of Update_Discount: the same type rule, the same audit stamping and the
        ' same follow-up call to PR_InvoiceReturnD.Update_SummurizeInHeader.
        Update_Tax = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            'Update sql command Build
            '-------------------------
            Dim PR_Fix_PercentOrPrice_ID_Tax_Value_ As Object = DBNull.Value

            ' For example, TaxPercent_ 9 with TaxTot_ 900 stores Percent, 0 with 900 stores Price,
            ' and 0 with 0 clears the type to DBNull.
            If TaxPercent_ > 0.0 Then
                PR_Fix_PercentOrPrice_ID_Tax_Value_ = PR_Fix_PercentOrPrice.Percent
            ElseIf TaxPercent_ = 0.0 And TaxTot_ > 0.0 Then
                PR_Fix_PercentOrPrice_ID_Tax_Value_ = PR_Fix_PercentOrPrice.Price
            End If

            Dim UpdatedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ItemsColumn_ As Object() = {TaxPercent, TaxTot, PR_Fix_PercentOrPrice_ID_Tax, _
                                            UpdatedBy, FDateUpdate, FTimeUpdate, _
                                            UpdateServerDateTime, RowUpdateVersion}

            Dim ItemsValue_ As Object() = {TaxPercent_, TaxTot_, PR_Fix_PercentOrPrice_ID_Tax_Value_, _
                                           UpdatedBy_Value_, FDateUpdate_Value_, FTimeUpdate_Value_, _
                                           UpdateServerDateTime_Value_, RowUpdateVersion_Value_}

            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ItemsColumn_, ItemsValue_, "(" + RowID + " = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Condititon Part
            '----------------
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()

            Dim PR_InvoiceReturnD_ As New PR_InvoiceReturnD(Transaction_, Connection_)
            ' As in Update_Discount, a False from the summary step makes this method return False
            ' after the tax columns have already been written inside the transaction.
            If PR_InvoiceReturnD_.Update_SummurizeInHeader(RowID_) = False Then Exit Function

            'Returned value
            '--------------
            Update_Tax = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Update  
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Update_PR_InvoiceH_ID(ByVal RowID_ As Long, _
                                            ByVal PR_InvoiceH_ID_ As Object) As Boolean

        ' Sets or clears the link from this return header to a PR_InvoiceH row. The parameter is
        ' typed Object so callers can pass either an ID or -1.
        Update_PR_InvoiceH_ID = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            ' -1 is the "no invoice" value and is turned into DBNull, so the column is emptied
            ' rather than pointing at row -1. Any other value is written as passed.
            If PR_InvoiceH_ID_ = -1 Then
                PR_InvoiceH_ID_ = DBNull.Value
            End If

            'Update sql command Build
            '-------------------------
            Dim UpdatedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ItemsColumn_ As Object() = {PR_InvoiceH_ID, UpdatedBy, FDateUpdate, _
                                                      FTimeUpdate, _
                                                      UpdateServerDateTime, RowUpdateVersion}

            Dim ItemsValue_ As Object() = {PR_InvoiceH_ID_, UpdatedBy_Value_, FDateUpdate_Value_, _
                                                      FTimeUpdate_Value_, _
                                                      UpdateServerDateTime_Value_, RowUpdateVersion_Value_}


            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ItemsColumn_, ItemsValue_, "(" + RowID + " = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Condititon Part
            '----------------
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()

            'Returned value
            '--------------
            Update_PR_InvoiceH_ID = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_PR_InvoiceH_ID"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_PR_InvoiceH_ID"
            End With

        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Update  
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Update_TR_RecPayH_ID(ByVal RowID_ As Long, _
                                          ByVal TR_RecPayH_ID_ As Object) As Boolean

        ' Same pattern as Update_PR_InvoiceH_ID, applied to the TR_RecPayH link: -1 empties the
        ' column to DBNull, and any other value is stored as given.
        Update_TR_RecPayH_ID = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            If TR_RecPayH_ID_ = -1 Then
                TR_RecPayH_ID_ = DBNull.Value
            End If

            'Update sql command Build
            '-------------------------
            Dim UpdatedBy_Value_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_Value_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_Value_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            Dim UpdateServerDateTime_Value_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_Value_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ItemsColumn_ As Object() = {TR_RecPayH_ID, UpdatedBy, FDateUpdate, _
                                                      FTimeUpdate, _
                                                      UpdateServerDateTime, RowUpdateVersion}

            Dim ItemsValue_ As Object() = {TR_RecPayH_ID_, UpdatedBy_Value_, FDateUpdate_Value_, _
                                                      FTimeUpdate_Value_, _
                                                      UpdateServerDateTime_Value_, RowUpdateVersion_Value_}


            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ItemsColumn_, ItemsValue_, "(" + RowID + " = @RowID)")

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Condititon Part
            '----------------
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()

            'Returned value
            '--------------
            Update_TR_RecPayH_ID = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Update_TR_RecPayH_ID"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Update_TR_RecPayH_ID"
            End With

        Finally
            Cmd_.Dispose()
        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Delete 
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        ' Deletes a header and its dependents in this order: appendix rows of type
        ' PR_InvoiceReturnH, then detail rows through PR_InvoiceReturnD.Delete_4, then the header
        ' row. This method does not call CanDelete.
        Delete_ = False

        Dim Cmd_ As New SqlClient.SqlCommand

        Try

            'Delete sql command Build
            '-------------------------
            Dim GN_Appendix_ As New ERP_DatabaseLayer.General.GN_Appendix(Transaction_, Connection_)
            ' Each dependent delete that returns False ends the method with False. Deletes already
            ' done are not undone here, so only the caller's transaction can restore them.
            ' Dependents are removed first so the header row is the last thing deleted.
            If GN_Appendix_.Delete_(GN_Fix_AppendixType.PR_InvoiceReturnH, RowID_) = False Then Exit Function

            Dim PR_InvoiceReturnD_ As New PR_InvoiceReturnD(Transaction_, Connection_)
            If PR_InvoiceReturnD_.Delete_4(RowID_) = False Then Exit Function

            Dim ItemsColumn_ As Object() = {RowID}
            Dim ItemsValue_ As Object() = {RowID_}

            ' The delete matches on RowID alone, with no company condition.
            Cmd_ = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ItemsColumn_, ItemsValue_)

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            'Executing sql command
            '----------------------
            Cmd_.ExecuteNonQuery()

            'Returned value
            '---------------
            Delete_ = True

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Delete_"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Delete_"
            End With

        Finally
            Cmd_.Dispose()

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Select
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        ' Reads every column of one header into a DataTable. It works the same on instances built
        ' with or without a transaction, because it never uses the Transaction or Connection
        ' properties.
        Dim DataSet_ As New DataSet

        'Creating Data Adapter 
        '----------------------
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter

        ' This local Connection_ shadows the class field of the same name. Only this local
        ' connection is opened here, and the Finally block closes it.
        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            Connection_.Open()

            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID + " = @RowID")
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            'Condititon Part
            '----------------
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter_.SelectCommand = Command_
            'Filling table 
            '--------------
            DataAdapter_.Fill(DataSet_)


        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With

        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

        ' If Fill never ran or failed, the DataSet holds no tables, so an empty one is added and
        ' callers get a DataTable rather than Nothing. CanEdit and CanDelete test Rows.Count on
        ' this result to detect a missing row.
        If DataSet_.Tables.Count = 0 Then DataSet_.Tables.Add()
        Select_By_RowID = DataSet_.Tables(0)

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Select
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, _
                               ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, _
                               ByVal FDate_1_ As String, _
                               ByVal FDate_2_ As String, _
                               ByVal DocNo_1_ As Long, _
                               ByVal DocNo_2_ As Long, _
                               ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                               ByVal Where_ As String) As DataTable

        ' Lists the current company's return headers with display columns taken from the person,
        ' receipt/payment, accounting and user tables. Optional filters apply by vendor, by
        ' supplier and by a date or document-number range, and the caller's Where_ fragment is
        ' applied last.
        Dim DataSet_ As New DataSet

        'Creating Data Adapter 
        '----------------------
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            'Selecting All Data 
            '------------------
            Dim _SQL_Select As String = ""

            ' The _C and _N suffixes mark codes and names pulled from joined tables. Where_ can
            ' filter on these aliases because the whole select is wrapped as subquery Q below.
            _SQL_Select += "SELECT A.*" & vbNewLine
            _SQL_Select += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            _SQL_Select += ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbNewLine
            _SQL_Select += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            _SQL_Select += ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbNewLine
            _SQL_Select += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            _SQL_Select += ",DD.AC_DocH_ID " & vbNewLine
            _SQL_Select += ",DH.DocNo AS DocH_DocNo" & vbNewLine
            _SQL_Select += ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine

            _SQL_Select += ",U1.RowName AS InsertedBy_N" & vbNewLine
            _SQL_Select += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            _SQL_Select += "FROM PR_InvoiceReturnH A " & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            ' Left joins keep headers that have no accounting document; for those, the DD, DH and
            ' FY columns come back NULL. Only AC_DocD rows whose AutoDocID equals this header's
            ' RowID and whose two fixed columns hold the literals shown are joined. A header with
            ' several such rows appears once per row.
            _SQL_Select += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 31 AND DD.AutoDoc_Recognition = 1" & vbNewLine
            _SQL_Select += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine

            _SQL_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            ' -1 means no vendor filter, and the supplier check below works the same way. The
            ' matching parameters are still added further down even when the SQL does not
            ' reference them.
            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                _SQL_Select += "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                _SQL_Select += "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If

            ' SearchByFDate and SearchByDocNo each add an inclusive BETWEEN range.
            ' SearchByFDateANDDocNo, or any other value, adds no range condition. FDate is
            ' compared as text, so the bounds must use the same format as the stored FDate values.
            Select Case SearchDocs_
                Case SearchDocs.SearchByFDate
                    _SQL_Select += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.SearchByDocNo
                    _SQL_Select += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.SearchByFDateANDDocNo
            End Select

            _SQL_Select += vbNewLine

            Dim _SQL_ As String = ""
            ' READ UNCOMMITTED lets the listing read rows that other transactions have not
            ' committed yet, without waiting on their locks. Because the outer query starts with
            ' WHERE (1=1), Where_ is expected to be empty or to begin with AND.
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT * FROM " & vbNewLine
            _SQL_ += "(" & _SQL_Select & ")Q" & vbNewLine
            _SQL_ += "WHERE (1=1) " & vbNewLine
            ' Where_ is concatenated into the SQL text as is, not passed as a parameter, so it has
            ' to be valid SQL over the columns of Q. An empty string leaves only (1=1).
            _SQL_ += Where_ & vbNewLine
            _SQL_ += vbNewLine

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = _SQL_
            With Command_
                ' The company always comes from the session; this method has no parameter that
                ' could select another company.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DataAdapter_.SelectCommand = Command_
            'Filling table 
            '--------------
            DataAdapter_.Fill(DataSet_)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        If DataSet_.Tables.Count = 0 Then DataSet_.Tables.Add()
        Select_All = DataSet_.Tables(0)

    End Function

#End Region

#Region "Other Functions"

    ' ---------------------------------------------------------------------------------------------------------------
    ' IsUnique_DocNo
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean

        ' Returns True when no other header of the current company uses DocNo_. A duplicate and a
        ' failed query both return False; Err_ shows which of the two happened.
        IsUnique_DocNo = False

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT COUNT(*) " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            _SQL_ += "AND (A.DocNo = @DocNo)" & vbNewLine
            ' Excluding RowID_ lets an edited header keep its own number. For example, row 5
            ' re-saving DocNo 12 counts only other rows that hold 12. For a new header, pass a
            ' RowID_ that matches no existing row.
            _SQL_ += "AND (A.RowID <> @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                With Command_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DocNo", DocNo_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
            End With

            ' COUNT(*) returns one row even when nothing matches. The 0 is the fallback passed to
            ' GetNumericValue, and any count of 1 or more means the number is taken.
            RecordCount_ = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0)

            If RecordCount_ = 0 Then
                IsUnique_DocNo = True
            Else
                IsUnique_DocNo = False
            End If


        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "IsUnique_DocNo"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "IsUnique_DocNo"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_New_DocNo
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_New_DocNo() As Long

        ' Proposes the next document number for the current company as one above its highest
        ' DocNo. The result stays -1 if the query throws.
        Get_New_DocNo = -1

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            ' For example, a highest existing DocNo of 57 gives 58, and a company with no return
            ' headers gets ISNULL(NULL,0)+1 = 1. The number is not reserved, so another header may
            ' take it before Insert_ runs; IsUnique_DocNo checks that.
            _SQL_ += "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            ' 1 is the fallback passed to GetNumericValue; it equals the number a company with no
            ' headers would get.
            Get_New_DocNo = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 1)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_New_DocNo"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_New_DocNo"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_SumItemTot
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_SumItemTot(ByVal RowID_ As Long) As Decimal

        ' Returns the SumItemTot stored on the header row, not a fresh sum over the detail rows.
        ' Returns 0.0 if the query throws.
        Get_SumItemTot = 0.0

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim SumItemTot_ As Decimal = 0.0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT SumItemTot " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' ExecuteScalar yields Nothing when RowID_ matches no header; 0.0 is the fallback
            ' passed to GetNumericValue.
            SumItemTot_ = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, 0.0)

            Get_SumItemTot = SumItemTot_

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_SumItemTot"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_SumItemTot"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_GN_Person_GN_Fix_PersonType_ID_Vendor
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Vendor(ByVal RowID_ As Long) As Long

        ' Reads the vendor link of one header by RowID, with no company filter. -1 is both the
        ' initial result and the fallback passed to GetNumericValue, so callers treat -1 as not
        ' found.
        Get_GN_Person_GN_Fix_PersonType_ID_Vendor = -1

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT GN_Person_GN_Fix_PersonType_ID_Vendor " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_GN_Person_GN_Fix_PersonType_ID_Vendor = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, -1)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Vendor"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_GN_Person_GN_Fix_PersonType_ID_Supplier
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_GN_Person_GN_Fix_PersonType_ID_Supplier(ByVal RowID_ As Long) As Long

        ' Supplier twin of the vendor lookup above, using the same -1 convention.
        Get_GN_Person_GN_Fix_PersonType_ID_Supplier = -1

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT GN_Person_GN_Fix_PersonType_ID_Supplier " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_GN_Person_GN_Fix_PersonType_ID_Supplier = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, -1)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_GN_Person_GN_Fix_PersonType_ID_Supplier"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_PR_InvoiceH_ID
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_PR_InvoiceH_ID(ByVal RowID_ As Long) As Long

        ' Returns the PR_InvoiceH row this header is linked to. -1 is the initial result and the
        ' fallback, the same value Update_PR_InvoiceH_ID accepts to clear the link.
        Get_PR_InvoiceH_ID = -1

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT PR_InvoiceH_ID " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_PR_InvoiceH_ID = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, -1)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_PR_InvoiceH_ID"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_PR_InvoiceH_ID"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_TR_RecPayH_ID
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_TR_RecPayH_ID(ByVal RowID_ As Long) As Long

        ' The same kind of lookup for the TR_RecPayH link, with -1 used as in
        ' Update_TR_RecPayH_ID.
        Get_TR_RecPayH_ID = -1

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Creating Parameters 
            '-------------------
            Dim RecordCount_ As Long = 0

            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT TR_RecPayH_ID " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_TR_RecPayH_ID = WelmeviaValidation.Validating.GetNumericValue(Command_.ExecuteScalar, -1)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_TR_RecPayH_ID"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_TR_RecPayH_ID"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Get_FDate
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Get_FDate(ByVal RowID_ As Long) As String

        ' Returns the header's FDate text as stored. The result stays an empty string if the query
        ' throws.
        Get_FDate = ""

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Selecting value  
            '-------------- 
            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT FDate " & vbNewLine
            _SQL_ += "FROM PR_InvoiceReturnH A" & vbNewLine
            _SQL_ += "WHERE (A.RowID = @RowID)" & vbNewLine
            _SQL_ += vbNewLine

            'Opening Connection 
            '-------------------
            Connection_.Open()

            'Selecting value  
            '------------------------------------------
            With Command_
                .Connection = Connection_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _SQL_
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Get_FDate = WelmeviaValidation.Validating.GetStringValue(Command_.ExecuteScalar, 0)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Get_FDate"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            '---------------

            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Get_FDate"
            End With

        Finally
            'Dispose and/or Close objects                     
            '----------------------------
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If

        End Try

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Select_For_AutoDoc
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Select_For_AutoDoc(ByVal Where_ As String) As DataTable

        ' Lists current-company headers that have no matching accounting detail row. It uses the
        ' same columns and joins as Select_All but has no vendor, supplier or range filters, so
        ' Where_ is the only extra filter.
        Dim DataSet_ As New DataSet

        'Creating Data Adapter 
        '----------------------
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try
            'Selecting All Data 
            '------------------
            Dim _SQL_Select As String = ""

            _SQL_Select += "SELECT A.*" & vbNewLine
            _SQL_Select += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            _SQL_Select += ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbNewLine
            _SQL_Select += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            _SQL_Select += ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbNewLine
            _SQL_Select += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            _SQL_Select += ",DD.AC_DocH_ID " & vbNewLine
            _SQL_Select += ",DH.DocNo AS DocH_DocNo" & vbNewLine
            _SQL_Select += ",FY.RowName AS AC_FinancialYear_ID_N" & vbNewLine

            _SQL_Select += ",U1.RowName AS InsertedBy_N" & vbNewLine
            _SQL_Select += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            _SQL_Select += "FROM PR_InvoiceReturnH A " & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 31 AND DD.AutoDoc_Recognition = 1" & vbNewLine
            _SQL_Select += "LEFT JOIN AC_DocH DH ON DD.AC_DocH_ID = DH.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN AC_FinancialYear FY ON DH.AC_FinancialYear_ID = FY.RowID" & vbNewLine

            ' After the left join, DD.RowID IS NULL keeps only headers for which no AC_DocD row
            ' passed the join condition. For those rows the DD, DH and FY columns are all NULL.
            _SQL_Select += "WHERE (DD.RowID IS NULL)" & vbNewLine
            _SQL_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine

            _SQL_Select += vbNewLine

            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT * FROM " & vbNewLine
            _SQL_ += "(" & _SQL_Select & ")Q" & vbNewLine
            _SQL_ += "WHERE (1=1) " & vbNewLine
            _SQL_ += Where_ & vbNewLine
            _SQL_ += vbNewLine

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = _SQL_
            ' Only @GN_Company_ID is referenced, so it is the only parameter added. A Where_
            ' fragment that names any other parameter would fail.
            Command_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            DataAdapter_.SelectCommand = Command_
            'Filling table 
            '--------------
            DataAdapter_.Fill(DataSet_)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_For_AutoDoc"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_For_AutoDoc"
            End With

        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        If DataSet_.Tables.Count = 0 Then DataSet_.Tables.Add()
        Select_For_AutoDoc = DataSet_.Tables(0)

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' CanEdit
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        'There is no problem for editing
        '--------------------------------
        CanEdit = False

        'Cleaning errors
        '----------------
        PublicVariables.Err_.ClearErr()

        'Check exists record
        '-------------------
        Dim DT_ As DataTable = Select_By_RowID(RowID_)
        ' Flow: clear Err_, require the row to exist, then look for an accounting document tied to
        ' this header. With no document the header is editable. Otherwise the document must be
        ' unlocked and must belong to the current financial year. Each failed check sets
        ' Err_.ErrDesc and jumps to Line_End, skipping CanEdit = True. A failed Select_By_RowID
        ' also returns zero rows, so it is reported here as not found.
        If DT_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo Line_End
        End If

        '1- chack exist voucher or not   
        '1-a search in database 
        '1-b if exist, check finYear is current or not (2-b)
        '2 if not exist search in system volatile (suppose locked documents are temporary saved)
        '2-a check if is in the EDIT PROCESS 
        '2-b if not in EDIT PROCESS or not in system volatile, check finYear is current or not
        Dim AC_DocH_ = New ERP_DatabaseLayer.Accounting.AC_DocH
        Dim AC_DocD_ = New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim AC_DocH_ID_ As Long

        'check if exists AC_DocD row for current voucher type
        AC_DocH_ID_ = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PR_InvoiceReturnH, RowID_)

        ' -1 from Get_AC_DocH_ID means no accounting document exists, so no further checks are
        ' needed.
        If AC_DocH_ID_ <> -1 Then 'is Exists AC_DocD row

            Dim myDataTable_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
            'get FinYearID from AC_DocH returned row
            Dim FinYearID_ As Int64 = -1
            ' If the document header cannot be read, FinYearID_ stays -1. Unless the current
            ' year's RowID is itself -1, the year check below then refuses the edit.
            If myDataTable_.Rows.Count > 0 Then
                FinYearID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(
                             myDataTable_.Rows(0).Item("AC_FinancialYear_ID"), -1)
            End If
            'Check Voucher is locked-this check compelled 1-a.
            If ERP_DatabaseLayer.General.Functions.IsLocked(GN_Fix_LockedRecordsType.AC_DocH,
                                                            AC_DocH_ID_, False) Then
                ' The lock check comes first, so a locked document is refused even when it belongs
                ' to the current financial year.
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo Line_End
            Else
                'check finYear is current or not (2-b)
                '--------------------------------------
                If FinYearID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    ' For example, a document in year RowID 7 while CurrentFinancialYearInfo_
                    ' holds 8 is refused.
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                    GoTo Line_End
                End If
            End If
        End If


        'Returns True 
        CanEdit = True

' Both the normal path and every GoTo arrive here. Err_.MsgErr() is called only for a refusal and
' only when IsShowErrMsg_ is True, so callers can check silently and read Err_ themselves.
Line_End:
        'Decide GoTo End Of Function and show the message
        '-------------------------------------------------
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' CanDelete
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean


        'There is no problem for deleting
        '---------------------------------
        CanDelete = False

        'Clears errors
        '--------------
        PublicVariables.Err_.ClearErr()

        'Check exists record
        '-------------------
        Dim DT_ As DataTable = Select_By_RowID(RowID_)

        ' Same shape as CanEdit plus one extra rule: a header that already has a warehouse output
        ' document cannot be deleted. The checks run in this order: existence, warehouse document,
        ' accounting lock, financial year. The first failure decides the message.
        If DT_.Rows.Count <= 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo Line_End
        End If

        'Check exists WH_OutputDocH row relating to PR_InvoiceReturnH
        '-------------------------------------------------------------
        Dim WH_OutputDocH_ As New WH_OutputDocH
        ' -1 from WH_OutputDocH.Get_RowID means this header has no output document of the
        ' PR_InvoiceReturnH output type.
        Dim WH_OutputDocH_ID_ As Long = WH_OutputDocH_.Get_RowID(Enums.WH_Fix_OutputDocHType.PR_InvoiceReturnH, RowID_, False)
        If WH_OutputDocH_ID_ <> -1 Then
            PublicVariables.Err_.ErrDesc = "برای این فاکتور حواله انبار ثبت شده است، امکان حذف وجود ندارد"
            GoTo Line_End
        End If

        '1- chack exist voucher or not   
        '1-a search in database 
        '1-b if exist, check finYear is current or not (2-b)
        '2 if not exist search in system volatile (suppose locked documents are temporary saved)
        '2-a check if is in the EDIT PROCESS 
        '2-b if not in EDIT PROCESS or not in system volatile, check finYear is current or not
        Dim AC_DocH_ = New ERP_DatabaseLayer.Accounting.AC_DocH
        Dim AC_DocD_ = New ERP_DatabaseLayer.Accounting.AC_DocD
        Dim AC_DocH_ID_ As Long

        'check if exists AC_DocD row for current voucher type
        AC_DocH_ID_ = AC_DocD_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.PR_InvoiceReturnH, RowID_)

        ' The accounting checks mirror CanEdit. No document means no objection; a locked document,
        ' or one outside the current financial year, blocks the delete.
        If AC_DocH_ID_ <> -1 Then 'is Exists AC_DocD row

            Dim myDataTable_ As DataTable = AC_DocH_.Select_By_RowID(AC_DocH_ID_)
            'get FinYearID from AC_DocH returned row
            Dim FinYearID_ As Int64 = -1
            If myDataTable_.Rows.Count > 0 Then
                FinYearID_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(
                             myDataTable_.Rows(0).Item("AC_FinancialYear_ID"), -1)
            End If
            'Check Voucher is locked-this check compelled 1-a.
            If ERP_DatabaseLayer.General.Functions.IsLocked(GN_Fix_LockedRecordsType.AC_DocH,
                                                            AC_DocH_ID_, False) Then
                PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                GoTo Line_End
            Else
                'check finYear is current or not (2-b)
                '--------------------------------------
                If FinYearID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                    PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان حذف وجود ندارد"
                    GoTo Line_End
                End If
            End If
        End If

        'Returns True 
        CanDelete = True

' As in CanEdit, Err_.MsgErr runs only for a refusal, and only when IsShowErrMsg_ is True.
Line_End:
        'Decide GoTo End Of Function and show the message
        '-------------------------------------------------
        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If

    End Function

    ' ---------------------------------------------------------------------------------------------------------------
    ' Select_For_WH_OutputDocH
    ' ---------------------------------------------------------------------------------------------------------------
    Public Function Select_For_WH_OutputDocH(ByVal GN_Person_GN_Fix_PersonType_ID_Vendor_ As Long, _
                                             ByVal GN_Person_GN_Fix_PersonType_ID_Supplier_ As Long, _
                                             ByVal FDate_1_ As String, _
                                             ByVal FDate_2_ As String, _
                                             ByVal DocNo_1_ As Long, _
                                             ByVal DocNo_2_ As Long, _
                                             ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                                             ByVal Where_ As String) As DataTable

        ' Lists current-company headers that have no matching WH_OutputDocH row. It applies the
        ' same optional vendor, supplier and range filters as Select_All but returns no accounting
        ' columns.
        Dim DataSet_ As New DataSet

        'Creating Data Adapter 
        '----------------------
        Dim DataAdapter_ As New SqlClient.SqlDataAdapter

        Dim Connection_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlClient.SqlCommand

        Try

            'Selecting All Data 
            '------------------
            Dim _SQL_Select As String = ""

            _SQL_Select += "SELECT A.*" & vbNewLine
            _SQL_Select += ",PFPT_1.RowCode AS GN_Person_GN_Fix_PersonType_ID_Vendor_C" & vbNewLine
            _SQL_Select += ",P_1.RowName AS GN_Person_ID_Vendor_N" & vbNewLine
            _SQL_Select += ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Supplier_C" & vbNewLine
            _SQL_Select += ",P_2.RowName AS GN_Person_ID_Supplier_N" & vbNewLine
            _SQL_Select += ",RPH.DocNo AS RPH_DocNo" & vbNewLine

            _SQL_Select += ",U1.RowName AS InsertedBy_N" & vbNewLine
            _SQL_Select += ",U2.RowName AS UpdatedBy_N" & vbNewLine

            _SQL_Select += "FROM PR_InvoiceReturnH A " & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_1 ON A.GN_Person_GN_Fix_PersonType_ID_Vendor = PFPT_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_1 ON PFPT_1.GN_Person_ID = P_1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Supplier = PFPT_2.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbNewLine

            _SQL_Select += "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbNewLine

            ' Joins only output documents whose AutoDocID equals this header's RowID and whose
            ' type column holds the literal shown. Combined with the WODH.RowID IS NULL test
            ' below, this checks that no such document exists.
            _SQL_Select += "LEFT JOIN WH_OutputDocH WODH ON A.RowID = WODH.AutoDocID AND WODH.WH_Fix_OutputDocHType_ID = 2" & vbNewLine

            _SQL_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
            _SQL_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

            _SQL_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
            ' Because this tests WODH after a left join, a header with an output document of that
            ' type is dropped. A header whose output documents are all of other types stays in the
            ' result.
            _SQL_Select += "AND (WODH.RowID IS NULL)" & vbNewLine

            If GN_Person_GN_Fix_PersonType_ID_Vendor_ <> -1 Then
                _SQL_Select += "AND (A.GN_Person_GN_Fix_PersonType_ID_Vendor = @GN_Person_GN_Fix_PersonType_ID_Vendor)" & vbNewLine
            End If
            If GN_Person_GN_Fix_PersonType_ID_Supplier_ <> -1 Then
                _SQL_Select += "AND (A.GN_Person_GN_Fix_PersonType_ID_Supplier = @GN_Person_GN_Fix_PersonType_ID_Supplier)" & vbNewLine
            End If

            ' Same range rule as Select_All: SearchByFDateANDDocNo adds no condition.
            Select Case SearchDocs_
                Case SearchDocs.SearchByFDate
                    _SQL_Select += "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                Case SearchDocs.SearchByDocNo
                    _SQL_Select += "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                Case SearchDocs.SearchByFDateANDDocNo
            End Select

            _SQL_Select += vbNewLine

            Dim _SQL_ As String = ""
            _SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _SQL_ += "SELECT * FROM " & vbNewLine
            _SQL_ += "(" & _SQL_Select & ")Q" & vbNewLine
            _SQL_ += "WHERE (1=1) " & vbNewLine
            _SQL_ += Where_ & vbNewLine
            _SQL_ += vbNewLine

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = _SQL_
            With Command_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Vendor", GN_Person_GN_Fix_PersonType_ID_Vendor_)
                .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Supplier", GN_Person_GN_Fix_PersonType_ID_Supplier_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With

            DataAdapter_.SelectCommand = Command_
            'Filling table 
            '--------------
            DataAdapter_.Fill(DataSet_)

        Catch Exp_ As SqlClient.SqlException
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Exp_.Message
                .ErrNumber = CStr(Err.Number) + "/" + CStr(Exp_.ErrorCode)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Catch Exp_ As Exception
            'Error Handling 
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Finally
            Command_.Dispose()
            DataAdapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try

        ' Same empty-table fallback as the other list methods, so a failed query returns zero rows
        ' rather than Nothing.
        If DataSet_.Tables.Count = 0 Then DataSet_.Tables.Add()
        Select_For_WH_OutputDocH = DataSet_.Tables(0)

    End Function

#End Region

End Class
End Namespace
