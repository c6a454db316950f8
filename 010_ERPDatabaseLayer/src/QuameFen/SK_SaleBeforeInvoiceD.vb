Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation

Namespace QuameFen
    ''' <summary>
    ''' Data access for the SK_SaleBeforeInvoiceD detail table, where every row hangs under one
    ''' SK_SaleBeforeInvoiceH header row. Insert_, Update_ and Delete_ run on the Connection and
    ''' Transaction the caller supplies, and Update_SummurizeInHeader then writes the detail totals
    ''' back onto the header. The select, count and Can* methods open their own connection from
    ''' PublicVariables.CnString instead.
    ''' </summary>
    Public Class SK_SaleBeforeInvoiceD
        ''' <summary>
        ''' Prefix for ErrRutine in every catch block, so the routine name recorded in Err_ reads as
        ''' namespace, class and method.
        ''' </summary>
        Private Const ClassFullName_ As String = _
            "ERP_DatabaseLayer.QuameFen.SK_SaleBeforeInvoiceD."

#Region "Classwide Decleration"
        ''' <summary>
        ''' Table name that the Build_*_Command helpers receive; the hand-written SQL below spells
        ''' the table out literally, so a rename has to touch both.
        ''' </summary>
        Public Const TableName_ As String = "SK_SaleBeforeInvoiceD"

        ''' <summary>
        ''' Column-name constants; the insert, update and delete field lists use them, so each must
        ''' match the real column exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const SK_SaleBeforeInvoiceH_ID As String = "SK_SaleBeforeInvoiceH_ID"
        Public Const CM_MeasureUnit_ID As String = "CM_MeasureUnit_ID"
        Public Const ItemDescription As String = "ItemDescription"
        Public Const Quantity As String = "Quantity"
        Public Const UnitPrice As String = "UnitPrice"
        Public Const TotalPrice As String = "TotalPrice"
        Public Const DiscountPrice As String = "DiscountPrice"
        Public Const TotalMinusDiscount As String = "TotalMinusDiscount"
        Public Const TaxPrice As String = "TaxPrice"
        Public Const TotalMinusDiscountPlusTax As String = "TotalMinusDiscountPlusTax"
        Public Const DiscountPercent As String = "DiscountPercent"
        Public Const TaxPercent As String = "TaxPercent"
        Public Const SL_Fix_PercentOrPrice_ID_Discount As String = "SL_Fix_PercentOrPrice_ID_Discount"
        Public Const SL_Fix_PercentOrPrice_ID_Tax As String = "SL_Fix_PercentOrPrice_ID_Tax"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Instance Constructor"
        ''' <summary>
        ''' Set by the constructor or the properties; only Insert_, Update_,
        ''' Update_SummurizeInHeader and Delete_ use them, while the read methods ignore them.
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
        ''' Lets several data-access objects share one connection and transaction, so the detail
        ''' writes and the header summary can commit or roll back together.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, _
        ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing; the read methods still work, but the write
        ''' methods fail inside their Try and return False until both are assigned.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Inserts one detail row and derives the three totals from the quantity, unit price,
        ''' discount and tax it is given; DiscountPercent_ and TaxPercent_ are stored as passed and
        ''' never used in the arithmetic. Returns True only when a row was written, and on any
        ''' exception returns False with details left in Err_.
        ''' </summary>
        Public Function Insert_(ByVal SK_SaleBeforeInvoiceH_ID_ As Long, _
        ByVal CM_MeasureUnit_ID_ As Object, _
        ByVal ItemDescription_ As String, _
        ByVal Quantity_ As Decimal, _
        ByVal UnitPrice_ As Decimal, _
        ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer, _
        ByVal DiscountPercent_ As Decimal, _
        ByVal DiscountPrice_ As Decimal, _
        ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer, _
        ByVal TaxPercent_ As Decimal, _
        ByVal TaxPrice_ As Decimal, _
        ByVal RowDesc_ As String, _
        ByVal UniqueIdentifierValue_ As String _
        ) As Boolean

            ' Stays False unless ExecuteNonQuery reports at least one affected row.
            Dim Ret_ As Boolean = False
            Dim cmd As New SqlCommand
            Try
                ' -1 is the caller's way of saying no measure unit, and it is stored as SQL NULL;
                ' any other value is written as passed.
                If CM_MeasureUnit_ID_ = -1 Then CM_MeasureUnit_ID_ = DBNull.Value
                ' Worked example: UnitPrice_ 2500 and Quantity_ 4 give TotalPrice_ 10000.
                Dim TotalPrice_ As Decimal = UnitPrice_ * Quantity_
                ' Held as a String: with DiscountPrice_ 1000 the Decimal difference 9000 becomes
                ' the text "9000", and that text is what goes into the value list.
                Dim TotalMinusDiscount_ As String = TotalPrice_ - DiscountPrice_
                ' The text from the previous step is parsed back with CDbl and the tax added:
                ' "9000" plus TaxPrice_ 810 gives 9810, which is stored as a String again.
                Dim TotalMinusDiscountPlusTax_ As String = _
                CDbl(TotalMinusDiscount_) + CDbl(TaxPrice_)

                ' The company and the inserting user come from PublicVariables, never from the
                ' caller, so every row is stamped with the session's current company and user.
                Dim GN_Company_ID_ As Integer = _
                CType(PublicVariables.CurrentCompanyInfo_.RowID, Integer)
                Dim InsertedBy_ As Integer = _
                 CType(PublicVariables.CurrentUserInfo_.RowID, Integer)


                ' Insert date and time strings come from WelmeviaLibrary helpers and are stored as
                ' text, separate from any server-side date-time column.
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Column names, matched position by position with Value_List_Ins below; both lists
                ' hold 20 entries and must keep the same order. IsActive, RowUpdateVersion and the
                ' server date-time columns are not written here.
                Dim Field_List_Ins As Object() = { _
                                                                    GN_Company_ID, _
                                                                    SK_SaleBeforeInvoiceH_ID, _
                                                                    ItemDescription, _
                                                                    Quantity, _
                                                                    UnitPrice, _
                                                                    DiscountPrice, _
                                                                    TaxPrice, _
                                                                    TotalPrice, _
                                                                    TotalMinusDiscount, _
                                                                    TotalMinusDiscountPlusTax, _
                                                                    DiscountPercent, _
                                                                    TaxPercent, _
                                                                    SL_Fix_PercentOrPrice_ID_Discount, _
                                                                    SL_Fix_PercentOrPrice_ID_Tax, _
                                                                    CM_MeasureUnit_ID, _
                                                                    RowDesc, _
                                                                    InsertedBy, _
                                                                    FDateInsert, _
                                                                    FTimeInsert, _
                                                                   UniqueIdentifierValue _
                                                           }

                ' Values in the same order as Field_List_Ins; inserting or moving an entry in one
                ' list without the other puts values into the wrong columns.
                Dim Value_List_Ins As Object() = { _
                                                                    GN_Company_ID_, _
                                                                    SK_SaleBeforeInvoiceH_ID_, _
                                                                    ItemDescription_, _
                                                                    Quantity_, _
                                                                    UnitPrice_, _
                                                                    DiscountPrice_, _
                                                                    TaxPrice_, _
                                                                    TotalPrice_, _
                                                                    TotalMinusDiscount_, _
                                                                    TotalMinusDiscountPlusTax_, _
                                                                    DiscountPercent_, _
                                                                    TaxPercent_, _
                                                                    SL_Fix_PercentOrPrice_ID_Discount_, _
                                                                    SL_Fix_PercentOrPrice_ID_Tax_, _
                                                                    CM_MeasureUnit_ID_, _
                                                                    RowDesc_, _
                                                                    InsertedBy_, _
                                                                    FDateInsert_, _
                                                                    FTimeInsert_, _
                                                                    UniqueIdentifierValue_ _
                                                            }

                ' cmd is replaced by the command the builder returns, so the connection and
                ' transaction have to be set on this new object, after the call.
                cmd = Build_Insert_Command(TableName_, _
                    Field_List_Ins, _
                    Value_List_Ins)
                ' The insert joins the caller's transaction; nothing is committed here.
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                If cmd.ExecuteNonQuery > 0 Then Ret_ = True

            Catch ex As SqlException
                ' The SqlException is swallowed: Err_ records the message, the routine name and a
                ' number built as Err.Number, a slash and ex.ErrorCode, and the method returns
                ' False.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Catch ex As Exception
                ' Any other failure, including a missing connection, is likewise swallowed and
                ' reported only through Err_ and the False result.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With

            Finally
                ' Runs on every path; the command is disposed but the shared connection stays open
                ' for the caller.
                cmd.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Rewrites the editable columns of the row with RowID_ and recomputes the totals the same
        ''' way as Insert_. The company, the header link and the insert stamps are left unchanged.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                ByVal CM_MeasureUnit_ID_ As Object, _
                                ByVal ItemDescription_ As String, _
                                ByVal Quantity_ As Decimal, _
                                ByVal UnitPrice_ As Decimal, _
                                ByVal SL_Fix_PercentOrPrice_ID_Discount_ As Integer, _
                                 ByVal DiscountPercent_ As Decimal, _
                                 ByVal DiscountPrice_ As Decimal, _
                                 ByVal SL_Fix_PercentOrPrice_ID_Tax_ As Integer, _
                                 ByVal TaxPercent_ As Decimal, _
                                 ByVal TaxPrice_ As Decimal, _
                                ByVal RowDesc_ As String _
                                ) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd As New SqlCommand

            Try

                ' Same -1 convention as Insert_: the measure unit is cleared to NULL.
                If CM_MeasureUnit_ID_ = -1 Then CM_MeasureUnit_ID_ = DBNull.Value
                ' Same arithmetic as Insert_, for example 3 × 1200 = 3600, minus a 600 discount
                ' gives "3000", plus 270 tax gives 3270.
                Dim TotalPrice_ As Decimal = UnitPrice_ * Quantity_
                Dim TotalMinusDiscount_ As String = TotalPrice_ - DiscountPrice_
                Dim TotalMinusDiscountPlusTax_ As String = _
                CDbl(TotalMinusDiscount_) + CDbl(TaxPrice_)

                ' Only the updating user is taken from the session; the company is not re-stamped
                ' on update.
                Dim UpdatedBy_ As Integer = _
                 CType(PublicVariables.CurrentUserInfo_.RowID, Integer)

                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' These two values are SQL text carrying a "<<Sql_Keyword>>" prefix rather than
                ' plain data: one is the server's GETDATE() and the other increments the stored
                ' RowUpdateVersion by 1 on each successful update.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' 19 column names matched position by position with Value_List_Upd; the last two
                ' pair with the SQL-keyword values above.
                Dim Field_List_Upd As Object() = {
                                                            ItemDescription, _
                                                            Quantity, _
                                                            UnitPrice, _
                                                            DiscountPrice, _
                                                            TaxPrice, _
                                                            TotalPrice, _
                                                            TotalMinusDiscount, _
                                                            TotalMinusDiscountPlusTax, _
                                                            DiscountPercent, _
                                                            TaxPercent, _
                                                            SL_Fix_PercentOrPrice_ID_Discount, _
                                                            SL_Fix_PercentOrPrice_ID_Tax, _
                                                            CM_MeasureUnit_ID, _
                                                            RowDesc, _
                                                            UpdatedBy, _
                                                            FDateUpdate, _
                                                            FTimeUpdate, _
                                                            UpdateServerDateTime, _
                                                            RowUpdateVersion _
                                                          }

                Dim Value_List_Upd As Object() = {
                                                            ItemDescription_, _
                                                            Quantity_, _
                                                            UnitPrice_, _
                                                            DiscountPrice_, _
                                                            TaxPrice_, _
                                                            TotalPrice_, _
                                                            TotalMinusDiscount_, _
                                                            TotalMinusDiscountPlusTax_, _
                                                            DiscountPercent_, _
                                                            TaxPercent_, _
                                                            SL_Fix_PercentOrPrice_ID_Discount_, _
                                                            SL_Fix_PercentOrPrice_ID_Tax_, _
                                                            CM_MeasureUnit_ID_, _
                                                            RowDesc_, _
                                                             UpdatedBy_, _
                                                            FDateUpdate_, _
                                                            FTimeUpdate_, _
                                                            UpdateServerDateTime_, _
                                                            RowUpdateVersion_ _
                                                          }

                ' The WHERE text names @RowID, but the builder is not given its value; the
                ' parameter is added to the returned command below.
                cmd = Build_Update_Command(TableName_, _
                    Field_List_Upd, _
                    Value_List_Upd, "(RowID = @RowID)")

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' Must come after the builder call, because cmd was replaced there and a parameter
                ' added earlier would be lost.
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' Zero affected rows, for example an RowID_ that no longer exists, gives False
                ' without filling Err_.
                If cmd.ExecuteNonQuery > 0 Then Ret_ = True

            Catch ex As SqlException
                ' Same error recording as Insert_: Err_ is filled, the exception is not rethrown
                ' and the result stays False.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With

            Finally
                cmd.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Recomputes the header's detail count and five money totals from all of its detail rows
        ''' in one batch on the caller's transaction, so uncommitted detail changes made through the
        ''' same transaction are included. Call it after any insert, update or delete of details,
        ''' since none of those methods touches the header.
        ''' </summary>
        Public Function Update_SummurizeInHeader(ByVal SK_SaleBeforeInvoiceH_ID_ As Long) As Boolean
            Dim Ret_ As Boolean = False
            Dim cmd As New SqlCommand
            Try
                Dim CmdText_ As String = ""

                ' Every variable starts at 0, so a header whose details are all gone is written
                ' back with zero count and zero totals.
                CmdText_ &= "DECLARE @CountDetail AS INT = 0" & vbCrLf
                ' DECIMAL(19,0) has no fractional digits, so a sum such as 10250.5 is rounded to a
                ' whole number when assigned.
                CmdText_ &= "DECLARE @SumTotal AS DECIMAL(19,0) = 0" & vbCrLf
                CmdText_ &= "DECLARE @SumDiscount AS DECIMAL(19,0) = 0" & vbCrLf
                CmdText_ &= "DECLARE @SumTotalMinusSumDiscount AS DECIMAL(19,0) = 0" & vbCrLf
                CmdText_ &= "DECLARE @SumTax AS DECIMAL(19,0) = 0" & vbCrLf
                CmdText_ &= "DECLARE @SumTotalMinusSumDiscountPlusSumTax AS DECIMAL(19,0) = 0" & vbCrLf

                CmdText_ &= "" & vbCrLf
                ' ISNULL turns the NULL that SUM returns over zero rows into 0, and the COUNT(*)
                ' beside it is 0 in that case.
                CmdText_ &= "SELECT @SumTotal = ISNULL(SUM(A.TotalPrice),0)" & vbCrLf
                CmdText_ &= ",@SumDiscount = ISNULL(SUM(A.DiscountPrice),0)" & vbCrLf
                CmdText_ &= ",@SumTotalMinusSumDiscount = ISNULL(SUM(A.TotalMinusDiscount),0)" & vbCrLf
                CmdText_ &= ",@SumTax = ISNULL(SUM(A.TaxPrice),0)" & vbCrLf
                CmdText_ &= ",@SumTotalMinusSumDiscountPlusSumTax = ISNULL(SUM(A.TotalMinusDiscountPlusTax),0)" & vbCrLf
                ' The count includes inactive rows: this query has no IsActive filter.
                CmdText_ &= ",@CountDetail = COUNT(*)" & vbCrLf
                CmdText_ &= "FROM dbo.SK_SaleBeforeInvoiceD A" & vbCrLf
                CmdText_ &= "WHERE (A.SK_SaleBeforeInvoiceH_ID = @SK_SaleBeforeInvoiceH_ID)" & vbCrLf
                CmdText_ &= "" & vbCrLf

                ' The header is updated in the same batch, after the variables are filled, so it
                ' always receives the values read just before.
                CmdText_ &= "UPDATE SK_SaleBeforeInvoiceH" & vbCrLf
                CmdText_ &= "SET CountDetail = @CountDetail" & vbCrLf
                CmdText_ &= ",SumTotal = @SumTotal" & vbCrLf
                CmdText_ &= ",SumDiscount = @SumDiscount" & vbCrLf
                CmdText_ &= ",SumTotalMinusSumDiscount = @SumTotalMinusSumDiscount" & vbCrLf
                CmdText_ &= ",SumTax = @SumTax" & vbCrLf
                CmdText_ &= ",SumTotalMinusSumDiscountPlusSumTax = @SumTotalMinusSumDiscountPlusSumTax" & vbCrLf
                ' The header is matched by its RowID, which is the same value the details carry in
                ' SK_SaleBeforeInvoiceH_ID.
                CmdText_ &= "WHERE (RowID = @SK_SaleBeforeInvoiceH_ID)" & vbCrLf
                CmdText_ &= "" & vbCrLf

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' 300-second timeout for the aggregate plus update batch.
                cmd.CommandTimeout = 300
                cmd.CommandText = CmdText_

                cmd.Parameters.AddWithValue("@SK_SaleBeforeInvoiceH_ID", SK_SaleBeforeInvoiceH_ID_)

                ' The affected-row count is ignored, so a header ID that matches nothing still
                ' returns True.
                cmd.ExecuteNonQuery()
                ' True means only that the batch ran without an exception.
                Ret_ = True

            Catch ex As SqlException
                ' As in the other write methods, failures end up in Err_ and the method returns
                ' False without rethrowing.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_SummurizeInHeader"
                End With

            Finally
                cmd.Dispose()
            End Try

            Return Ret_
        End Function

        ''' <summary>
        ''' Deletes the one detail row with RowID_ inside the caller's transaction. Header totals
        ''' are not refreshed here; Update_SummurizeInHeader has to follow.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Ret_ As Boolean = False
            Dim cmd As New SqlCommand
            Try

                ' Single-entry parallel lists; the builder pairs the RowID column with RowID_ by
                ' position.
                Dim Where_Field_List_ As Object() = { _
                                             RowID _
                                                          }

                Dim Where_Value_List_ As Object() = { _
                                             RowID_ _
                                                          }

                cmd = Build_Delete_Command(TableName_, Where_Field_List_, Where_Value_List_)

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' False when no row matched, and also on any exception, which is recorded in Err_.
                If cmd.ExecuteNonQuery > 0 Then Ret_ = True

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With

            Finally
                cmd.Dispose()
            End Try
            Return Ret_
        End Function

        ''' <summary>
        ''' Reads the full row for RowID_ over its own connection, outside the instance transaction.
        ''' It returns an empty table when nothing matches, and unlike the write methods it rethrows
        ''' errors after recording them in Err_.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim DS_ As New DataSet
            Dim Adapter_ As New SqlDataAdapter
            ' A fresh connection per call; the Finally block closes it whether or not the fill
            ' succeeded.
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand

            Try
                Cn_.Open()

                ' The filter is on RowID alone, with no company condition.
                Cmd = Build_SelectAll_Command(TableName_, _
                                             "RowID = @RowID")

                Cmd.Connection = Cn_
                ' Added after the builder returns, for the same reason as in Update_.
                Cmd.Parameters.AddWithValue("@RowID", RowID_)
                Adapter_.SelectCommand = Cmd
                Adapter_.Fill(DS_)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                ' Rethrown, so CanEdit and CanDelete also see the exception rather than a False
                ' result.
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw

            Finally
                Cmd.Dispose()
                Adapter_.Dispose()
                ' Only an opened connection is closed, so a failure inside Open does not cause a
                ' second error here.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try
            ' Fill always produces one table for a successful SELECT, even with zero rows; it is
            ' returned after the connection is closed.
            Return DS_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the detail rows of one header for the current company, plus the measure-unit
        ''' name and the inserting and updating user names. The rows are filtered by activity state
        ''' and then by the extra Where_ text.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                   ByVal SK_SaleBeforeInvoiceH_ID_ As Long, _
                                         ByVal Where_ As String) As DataTable
            Dim DS_ As New DataSet
            Dim Adapter_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try
                ' All adds no condition, while IsActive and IsNotActive add a condition on
                ' A.IsActive; any other enum value also leaves the string empty.
                Dim IsActive_Temp As String = ""
                Select Case CType(IsActive_, Enums.IsActive)
                    Case Enums.IsActive.All
                        IsActive_Temp = ""
                    Case Enums.IsActive.IsActive
                        IsActive_Temp = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsNotActive
                        IsActive_Temp = "and (A.IsActive=0)"
                End Select

                Dim Select_ As String = ""

                ' The inner query; its joined name columns get the aliases CM_MeasureUnit_ID_N,
                ' InsertedBy_N and UpdatedBy_N.
                Select_ &= "SELECT A.*" & vbCrLf
                Select_ &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Select_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Select_ &= "FROM SK_SaleBeforeInvoiceD A " & vbCrLf
                ' LEFT JOINs keep rows whose unit or user is NULL or missing, with NULL in the
                ' matching _N column; for example a row stored without a measure unit still
                ' appears.
                Select_ &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Company and header are always filtered, and the company ID comes from the
                ' session, not from the caller.
                Select_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Select_ &= "AND (A.SK_SaleBeforeInvoiceH_ID = @SK_SaleBeforeInvoiceH_ID)" & vbCrLf
                ' The activity fragment starts with "and", so it appends to the WHERE above, or
                ' adds nothing when it is empty.
                Select_ &= IsActive_Temp & vbCrLf


                Dim CmdText_ As String = ""

                ' READ UNCOMMITTED lets the query read rows that other transactions have not yet
                ' committed.
                CmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmdText_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as Q lets Where_ refer to the alias columns such as
                ' CM_MeasureUnit_ID_N by name.
                CmdText_ &= "(" & Select_ & ")Q" & vbCrLf
                CmdText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or start
                ' with AND or OR, for example "AND Quantity > 5".
                CmdText_ &= Where_ & vbCrLf
                CmdText_ &= "" & vbCrLf

                Cn_.Open()
                cmd.Connection = Cn_
                cmd.CommandType = CommandType.Text
                cmd.CommandText = CmdText_

                With cmd
                    ' Both parameters belong to the inner query; Where_ cannot add parameters of
                    ' its own through this method.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_SaleBeforeInvoiceH_ID", SK_SaleBeforeInvoiceH_ID_)
                End With
                Adapter_.SelectCommand = cmd
                Adapter_.Fill(DS_)

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                ' Recorded in Err_ and then rethrown, like Select_By_RowID.
                Throw

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw

            Finally
                cmd.Dispose()
                Adapter_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()

            End Try
            Return DS_.Tables(0)
        End Function

        ''' <summary>
        ''' Looks up the header ID that a detail row belongs to over its own connection.
        ''' </summary>
        Public Function Get_SK_SaleBeforeInvoiceH_ID(ByVal RowID_ As Long) As Long
            ' The return value is preset to -1, so any caught exception leaves the result at -1.
            Get_SK_SaleBeforeInvoiceH_ID = -1
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                ' Only the header-ID column is selected, so ExecuteScalar reads that single value.
                Const Fields_ As String = "A.SK_SaleBeforeInvoiceH_ID "
                Dim CmdText_ As String = ""

                CmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmdText_ &= "SELECT " & Fields_ & vbCrLf
                CmdText_ &= "FROM SK_SaleBeforeInvoiceD A" & vbCrLf
                CmdText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CmdText_ &= "" & vbCrLf

                Cn_.Open()
                cmd.Connection = Cn_
                ' 2000-second timeout for this lookup.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = CmdText_
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' The scalar, which is Nothing when no row matches RowID_, goes through
                ' Validating.GetNumericValue with -1 as its second argument before CLng.
                Get_SK_SaleBeforeInvoiceH_ID = CLng(Validating.GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_SK_SaleBeforeInvoiceH_ID"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_SK_SaleBeforeInvoiceH_ID"
                End With

            Finally
                ' Only the reference is cleared here; the connection is closed if it was opened.
                cmd = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function


        ''' <summary>
        ''' Counts every detail row of a header, active or not, over its own connection; the result
        ''' is -1 if an exception occurs.
        ''' </summary>
        Public Function Get_Count(ByVal SK_SaleBeforeInvoiceH_ID_ As Long) As Integer
            Get_Count = -1
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                ' COUNT(*) always returns one row, so a header with no details gives 0 rather than
                ' no result.
                Const Fields_ As String = "COUNT(*) "
                Dim CmdText_ As String = ""

                CmdText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CmdText_ &= "SELECT " & Fields_ & vbCrLf
                CmdText_ &= "FROM SK_SaleBeforeInvoiceD A" & vbCrLf
                CmdText_ &= "WHERE (A.SK_SaleBeforeInvoiceH_ID = @SK_SaleBeforeInvoiceH_ID)" & vbCrLf
                CmdText_ &= "" & vbCrLf

                Cn_.Open()
                cmd.Connection = Cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = CmdText_
                cmd.Parameters.AddWithValue("@SK_SaleBeforeInvoiceH_ID", SK_SaleBeforeInvoiceH_ID_)

                ' A successful query yields the count, for example 3 for three detail rows.
                Get_Count = CInt(Validating.GetNumericValue(cmd.ExecuteScalar, -1))

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_Count"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_Count"
                End With

            Finally
                cmd = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

#End Region

#Region "Validation And Checking Methods"
        ''' <summary>
        ''' Only checks that the row still exists. A missing row fills Err_ with a not-found message
        ''' and returns False, and the message box appears only when IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret_ As Boolean = False
            ' Clears earlier error text so that MsgErr below shows only this method's message.
            Err_.ClearErr()
            With Err_

                ' A database error in Select_By_RowID is rethrown and leaves this method before
                ' any message is set.
                If Select_By_RowID(RowID_).Rows.Count = 0 Then
                    .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                Else
                    Ret_ = True
                End If

            End With
            ' Both conditions are needed: a failed check with IsShowErrMsg_ False still fills Err_
            ' but shows nothing.
            If Not Ret_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Ret_

        End Function

        ''' <summary>
        ''' Same existence-only check as CanEdit, with the not-found message worded for deletion.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Ret_ As Boolean = False
            Err_.ClearErr()
            With Err_

                ' A row deleted by another session since it was loaded is caught here, as long as
                ' that delete has been committed.
                If Select_By_RowID(RowID_).Rows.Count = 0 Then
                    .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
                Else
                    Ret_ = True
                End If

            End With
            ' Shown only when the row was not found and the caller asked for the message.
            If Not Ret_ And IsShowErrMsg_ Then Err_.MsgErr()
            Return Ret_

        End Function

#End Region

    End Class

End Namespace
