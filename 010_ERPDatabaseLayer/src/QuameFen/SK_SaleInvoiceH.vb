Option Strict On

Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports WelmeviaLibrary.FarsiDate

Namespace QuameFen
    ''' <summary>
    ''' Reads and writes rows of the SK_SaleInvoiceH table, a sale invoice header, for the company
    ''' held in PublicVariables.CurrentCompanyInfo_. Insert_, Update_ and Delete_ run on the
    ''' Connection and Transaction the caller supplies through the constructor or the properties, so
    ''' opening, committing and closing them is the caller's job. Every query method opens and
    ''' closes its own connection from PublicVariables.CnString instead, so it works outside that
    ''' transaction. Methods with a Try block record failures in the shared PublicVariables.Err_
    ''' object. After a failure, the writers return False and the scalar getters return False or -1,
    ''' while Select_By_RowID and Select_All rethrow. Get_NEW_DocNo and IsUnique_DocNo both scope
    ''' document numbers by company and invoice type, the same pair Insert_ writes.
    ''' </summary>
    Public Class SK_SaleInvoiceH

#Region "Members"
        ''' <summary>
        ''' Each ErrRutine entry gets this prefix plus the method name, such as ClassFullName_ &amp;
        ''' "Update_", so the recorded error names the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_SaleInvoiceH."

        ''' <summary>
        ''' This table name is passed to the SQL_Builder helpers. Select_All and the scalar getters
        ''' spell SK_SaleInvoiceH inside their own SQL text, so a rename has to touch both places.
        ''' </summary>
        Public Const TableName_ As String = "SK_SaleInvoiceH"

        'Primary Key
        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' These constants are column names. Insert_ and Update_ pair them by index with a values
        ''' array, and the same spellings appear inside the hand-written SQL of Select_All and the
        ''' getters.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        ''' <summary>
        ''' Holds the RowID of a GN_Person_GN_Fix_PersonType row. Select_All joins through it to
        ''' GN_Person to add that row's code and the person's name.
        ''' </summary>
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
        ''' <summary>
        ''' IsUnique_DocNo checks this document number within company and invoice type, and
        ''' Get_NEW_DocNo derives the next one from its maximum in that same scope.
        ''' </summary>
        Public Const DocNo As String = "DocNo"
        Public Const ReferenceNo As String = "ReferenceNo"
        ''' <summary>
        ''' InvoiceFDate holds the date string as the caller passed it, and InvoiceDate holds the
        ''' value MiladiDate_YYYY_MM_DD derives from it. Insert_ and Update_ always write both
        ''' together.
        ''' </summary>
        Public Const InvoiceFDate As String = "InvoiceFDate"
        Public Const InvoiceDate As String = "InvoiceDate"
        Public Const IsCash As String = "IsCash"
        Public Const IsNonCash As String = "IsNonCash"
        ''' <summary>
        ''' Insert_ writes CountDetail and the five Sum columns as zero, and Update_ never writes
        ''' them, so nothing in this class changes them after the row is created.
        ''' </summary>
        Public Const CountDetail As String = "CountDetail"
        Public Const SumTotal As String = "SumTotal"
        Public Const SumDiscount As String = "SumDiscount"
        Public Const SumTotalMinusSumDiscount As String = "SumTotalMinusSumDiscount"
        Public Const SumTax As String = "SumTax"
        Public Const SumTotalMinusSumDiscountPlusSumTax As String = "SumTotalMinusSumDiscountPlusSumTax"
        ''' <summary>
        ''' IsDelivered governs the three delivery columns. When it is False, Insert_ and Update_
        ''' store NULL in DeliveredFDate, DeliveredDate and DeliveredTo, whatever the caller passed.
        ''' </summary>
        Public Const IsDelivered As String = "IsDelivered"
        ''' <summary>
        ''' DeliveredFDate is stored as passed and DeliveredDate as its converted form, mirroring
        ''' the InvoiceFDate and InvoiceDate pair.
        ''' </summary>
        Public Const DeliveredFDate As String = "DeliveredFDate"
        Public Const DeliveredDate As String = "DeliveredDate"
        Public Const DeliveredTo As String = "DeliveredTo"
        Public Const CanDeliver As String = "CanDeliver"
        ''' <summary>
        ''' Each of the four InPrint flags has its own getter that reads that one column for a
        ''' single row by RowID.
        ''' </summary>
        Public Const CompanyNameInPrint As String = "CompanyNameInPrint"
        Public Const EconomicNumberInPrint As String = "EconomicNumberInPrint"
        Public Const CompanyAdrsInPrint As String = "CompanyAdrsInPrint"
        Public Const TelephoneInPrint As String = "TelephoneInPrint"
        ''' <summary>
        ''' Select_All compares IsVoid directly without ISNULL, so a NULL value matches neither the
        ''' voided nor the not-voided filter.
        ''' </summary>
        Public Const IsVoid As String = "IsVoid"
        ''' <summary>
        ''' Insert_ and Update_ write VoidFDate exactly as passed, with no Test_Date check or
        ''' conversion, unlike the delivered date.
        ''' </summary>
        Public Const VoidFDate As String = "VoidFDate"
        ''' <summary>
        ''' This invoice type id is part of the DocNo scope in IsUnique_DocNo and Get_NEW_DocNo, so
        ''' the same number can occur once per type within a company.
        ''' </summary>
        Public Const SK_Fix_SaleInvoiceHType_ID As String = "SK_Fix_SaleInvoiceHType_ID"
        ''' <summary>
        ''' Insert_ and Update_ do not write IsActive. Only Select_All reads it, through its
        ''' IsActive_ argument.
        ''' </summary>
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        ''' <summary>
        ''' Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_ fills UpdatedBy,
        ''' FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion. No method here
        ''' writes InsertServerDateTime.
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Update_ increments this version on the server but never compares it in its WHERE clause.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        'SELF ADDED CONSTANTS
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' This transaction is handed to the commands of Insert_, Update_ and Delete_. If the
        ''' connection has no open transaction, Nothing lets each command commit on its own.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        ''' <summary>
        ''' This connection is used only by the three write methods, and none of them opens it, so
        ''' it must already be open. The query methods build their own connections and ignore it.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "Enums"
        ''' <summary>
        ''' Three-way filter for Select_All on CanDeliver. Value 0 adds no condition, 1 keeps rows
        ''' with CanDeliver true, and 2 keeps rows with CanDeliver false.
        ''' </summary>
        Public Enum CanDeliver_Filter As Integer
            نمایش_همه = 0
            دارای_مجوز_تحویل = 1
            بدون_مجوز_تحویل = 2
        End Enum

        ''' <summary>
        ''' Three-way filter for Select_All on IsDelivered. Value 0 adds no condition, 1 keeps rows
        ''' whose IsDelivered is false or NULL, and 2 keeps rows whose IsDelivered is true.
        ''' </summary>
        Public Enum IsDelivered_State As Integer
            نمایش_همه = 0
            تحویل_نشده_ها = 1
            تحویل_شده_ها = 2
        End Enum

        ''' <summary>
        ''' Three-way filter for Select_All on IsVoid. Value 0 adds no condition, 1 keeps voided
        ''' rows, and 2 keeps rows with IsVoid false; NULL matches neither 1 nor 2.
        ''' </summary>
        Public Enum IsVoid_Filter As Integer
            نمایش_همه = 0
            باطل_شده = 1
            باطل_نشده = 2
        End Enum
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Stores both references as given. Pass the caller's open connection and its transaction
        ''' here when the write methods will be used.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. That is enough for the query methods, but
        ''' Insert_, Update_ and Delete_ fail and return False until Connection is set.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Functions"


        ''' <summary>
        ''' Inserts one header row for the current company and user, and returns True when the
        ''' database reports at least one affected row. Any exception is recorded in
        ''' PublicVariables.Err_ and yields False instead of propagating, so callers must check the
        ''' result. The new RowID is not returned.
        ''' </summary>
        Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                    , ByVal SK_Fix_SaleInvoiceHType_ID_ As Integer _
                                    , ByVal DocNo_ As Double _
                                    , ByVal ReferenceNo_ As String _
                                    , ByVal InvoiceFDate_ As String _
                                    , ByVal IsCash_ As Boolean _
                                    , ByVal IsNonCash_ As Boolean _
                                    , ByVal CanDeliver_ As Boolean _
                                    , ByVal IsDelivered_ As Boolean _
                                    , ByVal DeliveredFDate_ As Object _
                                    , ByVal DeliveredTo_ As Object _
                                    , ByVal CompanyNameInPrint_ As Boolean _
                                    , ByVal EconomicNumberInPrint_ As Boolean _
                                    , ByVal CompanyAdrsInPrint_ As Boolean _
                                    , ByVal TelephoneInPrint_ As Boolean _
                                    , ByVal IsVoid_ As Boolean _
                                    , ByVal VoidFDate_ As String _
                                    , ByVal RowDesc_ As String _
                                    , ByVal UniqueIdentifierValue_ As String _
                                    ) As Boolean

            ' This command exists so the Finally block has something to dispose even if the
            ' builder is never reached. The builder's own command replaces it at the insert step.
            Dim cmd As New SqlCommand
            ' The result stays False on every failure path, including an insert that affects zero
            ' rows.
            Dim Res_ As Boolean = False

            Try
                ' A single zero seeds all five sum columns of a new header.
                Const DefaultSumValue_Decimal_ As Decimal = 0

                'اعتبارسنجی خاص این کلاس
                Dim InvoiceDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(InvoiceFDate_)
                ' A new header starts with no detail rows counted. The total columns below start
                ' at zero for the same reason.
                Dim CountDetail_ As Integer = 0

                Dim SumTotal_ As Decimal = DefaultSumValue_Decimal_
                Dim SumDiscount_ As Decimal = DefaultSumValue_Decimal_
                Dim SumTotalMinusSumDiscount_ As Decimal = DefaultSumValue_Decimal_
                Dim SumTax_ As Decimal = DefaultSumValue_Decimal_
                Dim SumTotalMinusSumDiscountPlusSumTax_ As Decimal = DefaultSumValue_Decimal_

                ' This stays DBNull unless the delivered date passes validation. An invalid value
                ' leaves the column NULL instead of failing the insert.
                Dim DeliveredDate_ As Object = DBNull.Value
                ' The date is converted to the Miladi form for DeliveredDate only when Test_Date
                ' returns an empty string.
                If Test_Date(CStr(DeliveredFDate_)) = "" Then
                    DeliveredDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(CStr(DeliveredFDate_))
                End If

                ' This block must run after the conversion, so an undelivered invoice ends with
                ' all three delivery columns NULL even when a valid date was supplied. For
                ' example, IsDelivered_ False with DeliveredTo_ set to a name still stores NULL in
                ' DeliveredTo.
                If IsDelivered_ = False Then
                    DeliveredFDate_ = DBNull.Value
                    DeliveredDate_ = DBNull.Value
                    DeliveredTo_ = DBNull.Value
                End If

                'Inserting
                Dim CurrentCompanyInfo_RowID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                ' Company and user ids come from the session state in PublicVariables, not from
                ' parameters. GN_Company_ID and InsertedBy therefore always reflect the current
                ' context.
                Dim CurrentUserInfo_RowID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The insert date and time are strings taken on the client, unlike the server-side
                ' GETDATE used by Update_.
                Dim fDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim fTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' This column list is paired by position with sqlValues, so element i here must
                ' match element i there. The print flags run in the order name, address,
                ' telephone, economic number: that differs from the parameter order but matches
                ' sqlValues.
                Dim sqlFields() As Object = { _
                                                GN_Company_ID _
                                                , GN_Person_GN_Fix_PersonType_ID _
                                                , DocNo _
                                                , ReferenceNo _
                                                , InvoiceFDate _
                                                , InvoiceDate _
                                                , IsCash _
                                                , IsNonCash _
                                                , CountDetail _
                                                , SumTotal _
                                                , SumDiscount _
                                                , SumTotalMinusSumDiscount _
                                                , SumTax _
                                                , SumTotalMinusSumDiscountPlusSumTax _
                                                , CanDeliver _
                                                , IsDelivered _
                                                , DeliveredFDate _
                                                , DeliveredDate _
                                                , DeliveredTo _
                                                , SK_Fix_SaleInvoiceHType_ID _
                                                , CompanyNameInPrint _
                                                , CompanyAdrsInPrint _
                                                , TelephoneInPrint _
                                                , EconomicNumberInPrint _
                                                , IsVoid _
                                                , VoidFDate _
                                                , RowDesc _
                                                , InsertedBy _
                                                , FDateInsert _
                                                , FTimeInsert _
                                                , UniqueIdentifierValue _
                                                    }
                ' These values follow the same order as sqlFields. A new column must be inserted
                ' at the same index in both arrays, or values land in the wrong columns.
                Dim sqlValues() As Object = { _
                                                CurrentCompanyInfo_RowID_ _
                                                , GN_Person_GN_Fix_PersonType_ID_ _
                                                , DocNo_ _
                                                , ReferenceNo_ _
                                                , InvoiceFDate_ _
                                                , InvoiceDate_ _
                                                , IsCash_ _
                                                , IsNonCash_ _
                                                , CountDetail_ _
                                                , SumTotal_ _
                                                , SumDiscount_ _
                                                , SumTotalMinusSumDiscount_ _
                                                , SumTax_ _
                                                , SumTotalMinusSumDiscountPlusSumTax_ _
                                                , CanDeliver_ _
                                                , IsDelivered_ _
                                                , DeliveredFDate_ _
                                                , DeliveredDate_ _
                                                , DeliveredTo_ _
                                                , SK_Fix_SaleInvoiceHType_ID_ _
                                                , CompanyNameInPrint_ _
                                                , CompanyAdrsInPrint_ _
                                                , TelephoneInPrint_ _
                                                , EconomicNumberInPrint_ _
                                                , IsVoid_ _
                                                , VoidFDate_ _
                                                , RowDesc_ _
                                                , CurrentUserInfo_RowID_ _
                                                , fDateInsert_ _
                                                , fTimeInsert_ _
                                                , UniqueIdentifierValue_ _
                                                    }

                ' The builder returns a new command built from the table name and the paired
                ' arrays. Connection and transaction are attached to it afterwards.
                cmd = SQL_Builder.Build_Insert_Command(TableName_, sqlFields, sqlValues)
                cmd.Connection = Connection_
                ' This must be the transaction open on Connection_, if there is one. SqlCommand
                ' refuses to run on a connection with a pending transaction unless it is given
                ' that transaction.
                cmd.Transaction = Transaction_

                ' ExecuteNonQuery returns the affected row count, and any count above zero counts
                ' as success.
                If cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If


            Catch ex As SqlException
                ' For SQL errors, ErrNumber is the VB Err.Number and the exception's ErrorCode
                ' joined by a slash.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                ' Other exceptions are recorded through the VB Err object, which holds the number
                ' and description of the last raised error.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Disposes whichever command cmd refers to at this point: the builder's command if
                ' that step was reached, otherwise the initial one.
                cmd.Dispose()
            End Try

            Return Res_

        End Function

        ''' <summary>
        ''' Updates every caller-editable column of the header with RowID_ and stamps the update
        ''' audit columns. It leaves CountDetail, the sums, GN_Company_ID, InsertedBy and
        ''' UniqueIdentifierValue untouched. It returns False when no row has that RowID, or when an
        ''' exception occurs, which is recorded in PublicVariables.Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
                                        , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                        , ByVal SK_Fix_SaleInvoiceHType_ID_ As Integer _
                                        , ByVal DocNo_ As Double _
                                        , ByVal ReferenceNo_ As String _
                                        , ByVal InvoiceFDate_ As String _
                                        , ByVal IsCash_ As Boolean _
                                        , ByVal IsNonCash_ As Boolean _
                                        , ByVal CanDeliver_ As Boolean _
                                        , ByVal IsDelivered_ As Boolean _
                                        , ByVal DeliveredFDate_ As Object _
                                        , ByVal DeliveredTo_ As Object _
                                        , ByVal CompanyNameInPrint_ As Boolean _
                                        , ByVal EconomicNumberInPrint_ As Boolean _
                                        , ByVal CompanyAdrsInPrint_ As Boolean _
                                        , ByVal TelephoneInPrint_ As Boolean _
                                        , ByVal IsVoid_ As Boolean _
                                        , ByVal VoidFDate_ As String _
                                        , ByVal RowDesc_ As String _
                                        ) As Boolean

            Dim cmd As New SqlCommand
            Dim Res_ As Boolean = False

            Try
                'اعتبارسنجی خاص این کلاس
                Dim InvoiceDate_ As String = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(InvoiceFDate_)
                ' Same delivery rules as Insert_: the date is converted only when Test_Date
                ' returns an empty string, and cleared below when IsDelivered_ is False. Saving an
                ' edit with IsDelivered_ False therefore wipes previously stored delivery data.
                Dim DeliveredDate_ As Object = DBNull.Value
                If Test_Date(CStr(DeliveredFDate_)) = "" Then
                    DeliveredDate_ = ERP_Common.Common.Common.MiladiDate_YYYY_MM_DD(CStr(DeliveredFDate_))
                End If

                If IsDelivered_ = False Then
                    DeliveredFDate_ = DBNull.Value
                    DeliveredDate_ = DBNull.Value
                    DeliveredTo_ = DBNull.Value
                End If

                'Updating
                Dim CurrentUserInfo_RowID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' The update date and time strings come from the client, while
                ' UpdateServerDateTime below is taken from the database server.
                Dim fDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim fTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' This value is not a literal. The text after the marker is a SQL expression,
                ' handed to Build_Update_Command as the value for UpdateServerDateTime.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                ' This is also a marker-prefixed SQL expression, so the version increments from
                ' the stored value inside the same statement. For example, a row at version 3
                ' becomes 4 after one successful update.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Paired index by index with sqlValues, as in Insert_. The company column is
                ' absent, so an update cannot move a row to another company.
                Dim sqlFields() As Object = { _
                                               GN_Person_GN_Fix_PersonType_ID _
                                               , DocNo _
                                               , ReferenceNo _
                                               , InvoiceFDate _
                                               , InvoiceDate _
                                               , IsCash _
                                               , IsNonCash _
                                               , CanDeliver _
                                               , IsDelivered _
                                               , DeliveredFDate _
                                               , DeliveredDate _
                                               , DeliveredTo _
                                               , CompanyNameInPrint _
                                               , CompanyAdrsInPrint _
                                               , TelephoneInPrint _
                                               , EconomicNumberInPrint _
                                               , IsVoid _
                                               , VoidFDate _
                                               , SK_Fix_SaleInvoiceHType_ID _
                                               , RowDesc _
                                               , UpdatedBy _
                                               , FDateUpdate _
                                               , FTimeUpdate _
                                               , UpdateServerDateTime _
                                               , RowUpdateVersion _
                                                   }
                Dim sqlValues() As Object = { _
                                               GN_Person_GN_Fix_PersonType_ID_ _
                                               , DocNo_ _
                                               , ReferenceNo_ _
                                               , InvoiceFDate_ _
                                               , InvoiceDate_ _
                                               , IsCash_ _
                                               , IsNonCash_ _
                                               , CanDeliver_ _
                                               , IsDelivered_ _
                                               , DeliveredFDate_ _
                                               , DeliveredDate_ _
                                               , DeliveredTo_ _
                                               , CompanyNameInPrint_ _
                                               , CompanyAdrsInPrint_ _
                                               , TelephoneInPrint_ _
                                               , EconomicNumberInPrint_ _
                                               , IsVoid_ _
                                               , VoidFDate_ _
                                               , SK_Fix_SaleInvoiceHType_ID_ _
                                               , RowDesc_ _
                                               , CurrentUserInfo_RowID _
                                               , fDateUpdate_ _
                                               , fTimeUpdate_ _
                                               , UpdateServerDateTime_ _
                                               , RowUpdateVersion_ _
                                                   }

                ' The filter refers to @RowID, which this method adds as a parameter right after
                ' the builder returns. The row version is not part of the filter.
                cmd = SQL_Builder.Build_Update_Command(TableName_, sqlFields, sqlValues, "(RowID = @RowID)")
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' Zero affected rows, such as a RowID that no longer exists, returns False without
                ' setting any error in Err_.
                If cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return Res_
        End Function

        ''' <summary>
        ''' Deletes the header whose RowID equals RowID_, using the caller's connection and
        ''' transaction. This method does nothing to related detail rows. It returns False if
        ''' nothing was deleted or an exception was recorded.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim cmd As New SqlCommand
            Dim Res_ As Boolean = False

            Try
                ' These single-element arrays and the table name are the only input the builder
                ' receives for the delete.
                Dim sqlFields() As Object = {RowID}
                Dim sqlValues() As Object = {RowID_}

                cmd = SQL_Builder.Build_Delete_Command(TableName_, sqlFields, sqlValues)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                If cmd.ExecuteNonQuery() > 0 Then
                    Res_ = True
                End If
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return Res_
        End Function

        ''' <summary>
        ''' Returns all columns of the header with the given RowID, as a table of zero or one row,
        ''' read on a fresh connection. Unlike the other readers it does not set READ UNCOMMITTED,
        ''' so it reads at the connection's default isolation level. Errors are recorded and then
        ''' rethrown, so they propagate through CanEdit and CanDelete to their callers.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim DataAdapter As New SqlDataAdapter

            ' This connection is local and independent of the Connection property, so the read
            ' takes no part in the caller's transaction.
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Connection.Open()

                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = Connection
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                DataAdapter.SelectCommand = cmd
                ' The connection was opened above, so Fill leaves it open, and the Finally block
                ' closes it.
                DataAdapter.Fill(Ds)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' The error is rethrown after logging, unlike in the write methods, so a read
                ' failure cannot be mistaken for an empty result.
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                DataAdapter.Dispose()
                ' Closes only if Open succeeded. A failed Open leaves the state Closed and nothing
                ' to close.
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try

            ' Reached only on success, because every failure has already rethrown, so Fill has
            ' produced the first table.
            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the current company's headers with display columns joined in, filtered by the
        ''' arguments and by a caller-supplied Where_ fragment, newest InvoiceFDate first. The SQL
        ''' is built as text: an inner query with joins and conditions, wrapped as subquery Q.
        ''' Because of that wrapping, Where_ can refer to joined aliases such as InsertedBy_N as
        ''' well as to table columns.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                                       , ByVal GN_Person_GN_Fix_PersonType_ID_ As Long _
                                       , ByVal FDate_1_ As String _
                                       , ByVal FDate_2_ As String _
                                       , ByVal DocNo_1_ As Long _
                                       , ByVal DocNo_2_ As Long _
                                       , ByVal SearchDocs_ As Enums.SearchDocs _
                                       , ByVal CanDeliver_Filter_ As CanDeliver_Filter _
                                       , ByVal IsDelivered_ As IsDelivered_State _
                                       , ByVal IsVoid_ As IsVoid_Filter _
                                       , ByVal Where_ As String _
                                       ) As DataTable


            Dim Ds As New DataSet
            Dim DataAdapter As New SqlDataAdapter

            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                ' An IsActive_ of None, or any value not listed, leaves this empty, so no activity
                ' condition is added.
                Dim SqlActiveCondition_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.None
                        SqlActiveCondition_ = ""
                    Case Enums.IsActive.IsActive_True
                        SqlActiveCondition_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsActive_False
                        SqlActiveCondition_ = "and (A.IsActive=0)"
                End Select


                Dim SqlFilters_ As String = ""

                SqlFilters_ = ""
                ' Selects A.* plus five display columns: the person-type row code, the person
                ' name, the invoice type caption, and the names of the inserting and updating
                ' users.
                SqlFilters_ &= "SELECT A.*" & vbNewLine
                SqlFilters_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbNewLine
                SqlFilters_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbNewLine
                SqlFilters_ &= ",FSIHT.Caption AS SK_Fix_SaleInvoiceHType_ID_N" & vbNewLine
                SqlFilters_ &= ",U1.RowName AS InsertedBy_N" & vbNewLine
                SqlFilters_ &= ",U2.RowName AS UpdatedBy_N" & vbNewLine
                SqlFilters_ &= "FROM SK_SaleInvoiceH A " & vbNewLine
                ' Every join is a LEFT join, so a header whose person, type or user row is missing
                ' still appears, with NULL in the matching display column.
                SqlFilters_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbNewLine
                SqlFilters_ &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbNewLine
                SqlFilters_ &= "LEFT JOIN SK_Fix_SaleInvoiceHType FSIHT ON A.SK_Fix_SaleInvoiceHType_ID = FSIHT.RowID" & vbNewLine
                SqlFilters_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine
                SqlFilters_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine

                ' The (1=1) condition lets each optional condition below start with AND, whichever
                ' of them are present.
                SqlFilters_ &= "WHERE (1=1)" & vbNewLine
                ' This condition is always present, so the query always restricts to the current
                ' company taken from PublicVariables.CurrentCompanyInfo_.
                SqlFilters_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SqlFilters_ &= SqlActiveCondition_ & vbNewLine

                ' The value -1 means no person filter. Any other value restricts the result to
                ' that GN_Person_GN_Fix_PersonType row.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    SqlFilters_ &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbNewLine
                End If


                'باید شرطی شود و کوئری مناسب ساخته شود.
                Select Case SearchDocs_
                    ' Both ends of the range are inclusive, and both bounds are bound as strings
                    ' from FDate_1_ and FDate_2_.
                    Case Enums.SearchDocs.SearchInvoiceFDate
                        SqlFilters_ &= "AND (A.InvoiceFDate BETWEEN @FDate_1 AND @FDate_2 )" & vbNewLine
                    ' Only one range applies at a time: a date search ignores the DocNo bounds, a
                    ' DocNo search ignores the dates, and None applies neither.
                    Case Enums.SearchDocs.SearchDocNo
                        SqlFilters_ &= "AND (A.DocNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbNewLine
                    Case Enums.SearchDocs.None
                        'نیازی به شرط زیاد نیست
                End Select

                Select Case IsDelivered_
                    Case IsDelivered_State.تحویل_نشده_ها
                        ' ISNULL maps a NULL IsDelivered to False, so the undelivered filter
                        ' includes rows never marked either way. For example, IsDelivered_ with
                        ' value 1 returns rows whose IsDelivered is 0 or NULL.
                        SqlFilters_ &= "AND (ISNULL(A.IsDelivered,'False') = 'False')" & vbNewLine
                    Case IsDelivered_State.تحویل_شده_ها
                        SqlFilters_ &= "AND (ISNULL(A.IsDelivered,'False') = 'True')" & vbNewLine
                    Case IsDelivered_State.نمایش_همه
                        'نیازی به شرط زیاد نیست
                End Select

                Select Case CanDeliver_Filter_
                    Case CanDeliver_Filter.دارای_مجوز_تحویل
                        ' There is no ISNULL here, so rows with NULL CanDeliver match neither
                        ' value 1 nor value 2 of the filter.
                        SqlFilters_ &= "AND (A.CanDeliver = 'True')" & vbNewLine
                    Case CanDeliver_Filter.بدون_مجوز_تحویل
                        SqlFilters_ &= "AND (A.CanDeliver = 'False')" & vbNewLine
                    Case CanDeliver_Filter.نمایش_همه
                        'نیازی به شرط زیاد نیست
                End Select

                Select Case IsVoid_
                    Case IsVoid_Filter.باطل_شده
                        SqlFilters_ &= "AND (A.IsVoid = 'True')" & vbNewLine
                    Case IsVoid_Filter.باطل_نشده
                        SqlFilters_ &= "AND (A.IsVoid = 'False')" & vbNewLine
                    Case IsVoid_Filter.نمایش_همه
                        'نیازی به شرط زیاد نیست
                End Select

                SqlFilters_ &= "" & vbNewLine

                ' The final batch sets READ UNCOMMITTED, then selects from subquery Q, then
                ' appends Where_ verbatim after WHERE (1=1). A non-empty Where_ must therefore
                ' begin with AND or OR to stay valid, while an empty Where_ adds nothing.
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT * FROM " & vbNewLine _
                            & "(" & SqlFilters_ & ")Q" & vbNewLine _
                            & "WHERE (1=1) " & vbNewLine & Where_ & vbNewLine _
                            & "ORDER BY InvoiceFDate DESC" & vbNewLine _
                            & "" & vbNewLine _
                            & ""


                Connection.Open()

                cmd.Connection = Connection
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                ' Every parameter is added even when its condition was not emitted. AddWithValue
                ' infers each SQL type from the .NET value, so the DocNo bounds are sent as bigint
                ' and the dates as strings.
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                End With


                DataAdapter.SelectCommand = cmd
                ' Fill runs the whole batch. The SET statement returns no rows, so the query's
                ' rows land in the first table.
                DataAdapter.Fill(Ds)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                DataAdapter.Dispose()
                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If
            End Try

            Return Ds.Tables(0)
        End Function


        ''' <summary>
        ''' Returns True when no other header of the current company and the same invoice type
        ''' carries DocNo_. The row with RowID_ is left out, so an edited invoice that keeps its own
        ''' number still counts as unique. For example, with rows 40 and 41 of one type holding
        ''' DocNo 15 and 16, DocNo 15 with RowID_ 40 counts 0 and gives True, while with RowID_ 41
        ''' it counts 1 and gives False.
        ''' </summary>
        Public Function IsUnique_DocNo(ByVal DocNo_ As Double _
                                                   , ByVal SK_Fix_SaleInvoiceHType_ID_ As Integer _
                                                   , ByVal RowID_ As Long _
                                                   ) As Boolean
            Dim Res_ As Boolean = False
            ' This local variable shadows the Connection_ field, so the method always uses its own
            ' connection built from PublicVariables.CnString.
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                ' READ UNCOMMITTED lets the count include rows that other sessions have inserted
                ' but not yet committed, and the read does not wait on their locks.
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT COUNT(*) " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine _
                            & "AND (A.DocNo = @DocNo )" & vbNewLine _
                            & "AND (A.SK_Fix_SaleInvoiceHType_ID = @SK_Fix_SaleInvoiceHType_ID )" & vbNewLine _
                            & "AND (A.RowID <> @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""
                Connection_.Open()
                cmd.Connection = Connection_
                ' This timeout is in seconds, and every scalar reader in the class uses the same
                ' value.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DocNo", DocNo_)
                    .Parameters.AddWithValue("@SK_Fix_SaleInvoiceHType_ID", SK_Fix_SaleInvoiceHType_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With


                ' GetNumericValue is given 0 as its fallback, and only a count of exactly zero
                ' yields True. Any error leaves Res_ False, which reads as not unique.
                If CLng(GetNumericValue(cmd.ExecuteScalar, 0)) = 0 Then
                    Res_ = True
                Else
                    Res_ = False
                End If

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "IsUnique_DocNo"
                End With
            Finally
                ' Only the reference is cleared here. The connection is closed on the next line if
                ' Open succeeded.
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Res_
        End Function


        ''' <summary>
        ''' Returns the DocNo of the header with RowID_. The result -1 stands for a missing row, a
        ''' NULL value or a recorded error alike.
        ''' </summary>
        Public Function Get_DocNo(ByVal RowID_ As Long) As Double
            Dim Result As Double = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.DocNo " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' With no matching row ExecuteScalar returns Nothing, and -1 is the fallback
                ' supplied for that case. For example, a row with DocNo 1024 returns 1024.0.
                Result = CDbl(GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_DocNo"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_DocNo"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Finds the header DocNo of a detail row by its ItemNo, starting from SK_SaleInvoiceD and
        ''' joining to the header. If several detail rows share the ItemNo, ExecuteScalar keeps the
        ''' first returned row, and no ORDER BY fixes which one that is. There is no company filter,
        ''' unlike in IsUnique_DocNo and Get_NEW_DocNo.
        ''' </summary>
        Public Function Get_DocNo_By_ItemNo(ByVal ItemNo_ As String) As Double
            Dim Result As Double = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT SIH.DocNo " & vbNewLine _
                            & "FROM SK_SaleInvoiceD A" & vbNewLine _
                            & "LEFT JOIN SK_SaleInvoiceH SIH ON A.SK_SaleInvoiceH_ID = SIH.RowID" & vbNewLine _
                            & "WHERE (A.ItemNo = @ItemNo)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                ' ItemNo is a string, so AddWithValue sends it as nvarchar. A detail row whose
                ' header is missing yields NULL through the LEFT JOIN and falls to the -1
                ' fallback.
                cmd.Parameters.AddWithValue("@ItemNo", ItemNo_)

                Result = CDbl(GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_DocNo_By_ItemNo"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_DocNo_By_ItemNo"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function


        ''' <summary>
        ''' Returns the person-type link of one header, or -1 when the row is missing, the value is
        ''' NULL, or an error was recorded.
        ''' </summary>
        Public Function Get_GN_Person_GN_Fix_PersonType_ID(ByVal RowID_ As Long) As Long
            Dim Result As Long = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.GN_Person_GN_Fix_PersonType_ID " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Result = CLng(GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_GN_Person_GN_Fix_PersonType_ID"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Reads the CanDeliver flag of one header. A missing row, a NULL value and a recorded
        ''' error all yield False, so False alone does not prove the stored flag is false.
        ''' </summary>
        Public Function Get_CanDeliver(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.CanDeliver " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' False is the fallback handed to GetBooleanValue for the scalar result.
                Result = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_CanDeliver"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_CanDeliver"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Follows the same pattern as Get_CanDeliver for the CompanyAdrsInPrint flag: one row by
        ''' RowID, with False for a missing row, a NULL value or an error.
        ''' </summary>
        Public Function Get_CompanyAdrsInPrint(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.CompanyAdrsInPrint " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Result = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_CompanyAdrsInPrint"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_CompanyAdrsInPrint"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Follows the same pattern as Get_CanDeliver for the CompanyNameInPrint flag, so False
        ''' also covers a missing row, a NULL value and an error.
        ''' </summary>
        Public Function Get_CompanyNameInPrint(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.CompanyNameInPrint " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Result = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_CompanyNameInPrint"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_CompanyNameInPrint"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Follows the same pattern as Get_CanDeliver for the TelephoneInPrint flag, so False also
        ''' covers a missing row, a NULL value and an error.
        ''' </summary>
        Public Function Get_TelephoneInPrint(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.TelephoneInPrint " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Result = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_TelephoneInPrint"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_TelephoneInPrint"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Follows the same pattern as Get_CanDeliver for the EconomicNumberInPrint flag, so False
        ''' also covers a missing row, a NULL value and an error.
        ''' </summary>
        Public Function Get_EconomicNumberInPrint(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT A.EconomicNumberInPrint " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.RowID = @RowID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Result = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_EconomicNumberInPrint"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_EconomicNumberInPrint"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Proposes the next document number as one more than the highest DocNo for the current
        ''' company and the given invoice type. For example, existing numbers 3, 4 and 9 give 10,
        ''' and no rows give ISNULL(NULL,0)+1 = 1. The number is computed, not reserved, and READ
        ''' UNCOMMITTED also counts uncommitted inserts. It returns -1 on error.
        ''' </summary>
        Public Function Get_NEW_DocNo(ByVal SK_Fix_SaleInvoiceHType_ID_ As Integer) As Long
            Dim Result As Long = -1
            Dim Connection_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                Dim SelectString_ As String = "" _
                            & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                            & "SELECT ISNULL(MAX(A.DocNo),0) + 1 " & vbNewLine _
                            & "FROM SK_SaleInvoiceH A" & vbNewLine _
                            & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine _
                            & "AND (A.SK_Fix_SaleInvoiceHType_ID = @SK_Fix_SaleInvoiceHType_ID)" & vbNewLine _
                            & "" & vbNewLine _
                            & ""

                Connection_.Open()
                cmd.Connection = Connection_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = SelectString_

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_Fix_SaleInvoiceHType_ID", SK_Fix_SaleInvoiceHType_ID_)
                End With

                ' CLng rounds rather than truncates. A stored maximum of 9.5 would give 10.5,
                ' which rounds to even and becomes 10.
                Result = CLng(GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                    .ErrRutine = ClassFullName_ & "Get_NEW_DocNo"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number.ToString
                    .ErrRutine = ClassFullName_ & "Get_NEW_DocNo"
                End With
            Finally
                cmd = Nothing
                If Connection_.State = ConnectionState.Open Then Connection_.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Allows editing only if Select_By_RowID finds the row. For a missing row it stores a
        ''' message in Err_.ErrDesc and, when IsShowErrMsg_ is True, shows it through MsgErr.
        ''' Exceptions from Select_By_RowID are not caught here and reach the caller.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Res_ As Boolean = False

            ' Clearing first keeps a stale error from an earlier call from being shown by MsgErr
            ' below.
            PublicVariables.Err_.ClearErr()

            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            If DT_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Res_ = True
            End If

            ' Both operands are Boolean, so this is a logical test: the message shows only when
            ' the check failed and the caller asked for it.
            If Not Res_ And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Res_
        End Function

        ''' <summary>
        ''' Runs the same existence check as CanEdit, with a delete-specific message. It checks
        ''' nothing besides existence, so detail rows, IsVoid and IsActive do not affect the result.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Res_ As Boolean = False

            PublicVariables.Err_.ClearErr()

            Dim DT_ As DataTable = Select_By_RowID(RowID_)
            If DT_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Res_ = True
            End If

            If Not Res_ And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Res_
        End Function

#End Region

    End Class
End Namespace
