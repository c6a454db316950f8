Option Strict On
Option Explicit On
Option Infer Off

Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace PRIVABEX
    Public Class AT_Order

        ''' <summary>
        ''' Prefix for the ErrRutine value that every catch block writes, so a logged error names
        ''' this class followed by the method that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_Order."

#Region " Fields "

        ''' <summary>
        ''' The constants below are the table's column names. They serve as field names for the SQL
        ''' builder calls and, with "@" in front, as parameter names, as Update_ does with RowID.
        ''' </summary>
        Public Const TableName_ As String = "AT_Order"

        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const GN_Person_GN_Fix_PersonType_ID As String = "GN_Person_GN_Fix_PersonType_ID"
        Public Const AT_Device_ID As String = "AT_Device_ID"

        Public Const OrderNumber As String = "OrderNumber"
        Public Const OrderFDate As String = "OrderFDate"
        Public Const OrderMDate As String = "OrderMDate"
        Public Const CustomerRequest As String = "CustomerRequest"
        Public Const ArchivePath As String = "ArchivePath"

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

#Region " Properties & Constractor "

        ''' <summary>
        ''' The command methods (Insert_, Update_, Update_ArchivePath, Delete_) run on this
        ''' transaction and connection as given. So the two-argument constructor or the properties
        ''' must supply them before those calls. The select, uniqueness and Get_ methods ignore both
        ''' and open their own connection from PublicVariables.CnString.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' این متد برای اجرای اعمال در بستر تراکنش و بر روی همان کانکشن قبلی که تراکنش را آغاز نموده است میباشد
        ''' </summary>
        ''' <param name="_Transaction"></param>
        ''' <param name="_Connection"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            ' Keeps the caller's transaction and the connection that started it, so several writes
            ' from this class and others can commit or roll back together.
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' این متد برای اجرای اعمال در خارج از تراکنش و با ایجاد کانکشن جدید میباشد
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

        End Sub

#End Region

#Region " Execute Command Methods "

        ''' <summary>
        ''' Adds one order row. GN_Company_ID and InsertedBy come from the current session, not from
        ''' arguments. FieldList_ and ValueList_ are matched by position, so both arrays must change
        ''' together. Returns True once ExecuteNonQuery returns without an exception. Any failure,
        ''' including a bad date, is recorded in PublicVariables.Err_ and yields False instead of
        ''' being thrown.
        ''' </summary>
        Public Function Insert_(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal AT_Device_ID_ As Long, ByVal OrderNumber_ As String, ByVal OrderFDate_ As String, ByVal CustomerRequest_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result As Boolean = False

            Dim cmd As New SqlClient.SqlCommand

            Try

                ' OrderMDate is derived from the Farsi date text through FarsiDate.En_Date and
                ' CDate. If the text cannot be converted, CDate throws, the general catch records
                ' it, and nothing is inserted.
                Dim OrderMDate_ As Date = CDate(FarsiDate.En_Date(OrderFDate_))
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' FDateInsert and FTimeInsert are the client's current Farsi date and formatted
                ' time at the moment of the call.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' ArchivePath, IsActive, RowID and the server-side date and version columns are
                ' not part of this insert. ArchivePath is written afterwards by
                ' Update_ArchivePath.
                Dim FieldList_() As Object = {GN_Company_ID, GN_Person_GN_Fix_PersonType_ID, AT_Device_ID, OrderNumber, OrderFDate, OrderMDate, CustomerRequest, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim ValueList_() As Object = {GN_Company_ID_, GN_Person_GN_Fix_PersonType_ID_, AT_Device_ID_, OrderNumber_, OrderFDate_, OrderMDate_, CustomerRequest_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, FieldList_, ValueList_)

                cmd.Connection = Connection_
                cmd.Transaction = Transaction_
                ' The row count is not checked here, unlike the update and delete methods. Success
                ' means only that no exception was raised.
                cmd.ExecuteNonQuery()

                Result = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' For SQL errors the number is built as "Err.Number/ErrorCode", so both the VB
                    ' error number and the exception's ErrorCode are kept in one string.
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Insert_"
                End With
            Finally
                ' Disposes whichever command object the builder returned and cmd now refers to.
                cmd.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Rewrites the editable columns of the row whose RowID equals RowID_. GN_Company_ID and
        ''' InsertedBy are not in the field list and keep their inserted values. Returns True only
        ''' when at least one row was affected. If no row matches, it returns False without writing
        ''' anything to PublicVariables.Err_.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal AT_Device_ID_ As Long, ByVal OrderNumber_ As String, ByVal OrderFDate_ As String, ByVal CustomerRequest_ As String, ByVal RowDesc_ As String) As Boolean
            Dim Result As Boolean = False

            Dim cmd As New SqlClient.SqlCommand

            Try

                Dim OrderMDate_ As Date = CDate(FarsiDate.En_Date(OrderFDate_))
                Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' These two values are SQL expression text tagged with the "<<Sql_Keyword>>"
                ' prefix, not data values. They refer to the server clock and to the row's current
                ' RowUpdateVersion plus one.
                Dim tmpUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim tmpRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldList_() As Object = {GN_Person_GN_Fix_PersonType_ID, AT_Device_ID, OrderNumber, OrderFDate, OrderMDate, CustomerRequest, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim ValueList_() As Object = {GN_Person_GN_Fix_PersonType_ID_, AT_Device_ID_, OrderNumber_, OrderFDate_, OrderMDate_, CustomerRequest_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, tmpUpdateServerDateTime, tmpRowUpdateVersion}
                ' The WHERE clause names a parameter rather than the value. Because of that,
                ' @RowID has to be added to the command after the builder returns it.
                Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"

                cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldList_, ValueList_, Where_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                ' The parameter name is built from the same RowID constant as Where_, so the two
                ' cannot drift apart.
                cmd.Parameters.AddWithValue("@" & AT_Order.RowID, RowID_)

                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Update_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Sets only ArchivePath on one row, leaving the audit columns (UpdatedBy, dates,
        ''' RowUpdateVersion) untouched. Returns True when at least one row changed, and False when
        ''' no row matched or an error was recorded.
        ''' </summary>
        Public Function Update_ArchivePath(ByVal RowID_ As Long, ByVal ArchivePath_ As String) As Boolean
            Dim Result As Boolean = False

            Dim cmd As New SqlClient.SqlCommand

            Try
                Dim FieldList_() As Object = {ArchivePath}
                Dim ValueList_() As Object = {ArchivePath_}
                Dim Where_ As String = "(" & RowID & " = @" & RowID & ")"

                cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, FieldList_, ValueList_, Where_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                cmd.Parameters.AddWithValue("@" & AT_Order.RowID, RowID_)

                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Update_ArchivePath"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Update_ArchivePath"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Deletes by RowID. The condition is passed as parallel field and value arrays to
        ''' Build_Delete_Command, so no parameter is added here. Returns True only if a row was
        ''' removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False

            Dim cmd As New SqlClient.SqlCommand

            Try

                Dim WhereFields_() As Object = {RowID}
                Dim WhereValues_() As Object = {RowID_}

                cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, WhereFields_, WhereValues_)
                cmd.Connection = Connection_
                cmd.Transaction = Transaction_

                If cmd.ExecuteNonQuery() > 0 Then
                    Result = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Delete_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return Result
        End Function

#End Region

#Region " Select Data "

        ''' <summary>
        ''' Returns every column of the row with this RowID, as an empty table when none matches. It
        ''' opens a fresh connection from PublicVariables.CnString instead of using Connection_.
        ''' Errors are recorded in Err_ and then rethrown, so callers such as CanEdit and CanDelete
        ''' see the exception.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                cn.Open()
                cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@" & AT_Order.RowID, RowID_)
                da.SelectCommand = cmd
                da.Fill(Ds)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Select_By_RowID"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                ' The connection is closed only if Open succeeded, so a failed Open does not cause
                ' a second error here.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Builds a two-level query. The inner SELECT joins the order to its person, device and
        ''' user names and applies the typed filters. The outer SELECT adds TOP, the caller's
        ''' free-text Where_ and the sort. Because the outer query reads from the alias Q, Where_
        ''' and SortFileds_ can refer to joined names such as AT_Device_ID_N. Where_ follows "WHERE
        ''' (1=1)", so it must be empty or begin with AND.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal IsFilterTopN_ As Boolean, ByVal TopN_ As Integer, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal AT_Device_ID_ As Long, ByVal OrderNumber_ As String, ByVal IsFilter_OrderFDate_ As Boolean, ByVal OrderFDate_1_ As String, ByVal OrderFDate_2_ As String, ByVal CustomerRequest_ As String, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds As New DataSet
            Dim da As New SqlClient.SqlDataAdapter
            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try

                Dim tmpIsActive_ As String = ""
                ' HasNotValue adds no IsActive filter; Yes and No restrict to 1 and 0. The text is
                ' appended after the other inner filters.
                Select Case IsActive_
                    Case Enums.IsActive.HasNotValue
                        tmpIsActive_ = ""
                    Case Enums.IsActive.Yes
                        tmpIsActive_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        tmpIsActive_ = "and (A.IsActive=0)"
                End Select

                Dim SqlStr_Select_Inner As String = ""
                SqlStr_Select_Inner &= "SELECT A.*" & vbCrLf
                ' Suffix _C marks a code column and _N a name column. GN_Person_ID_C is the
                ' person's own code, reached through the person-type link.
                SqlStr_Select_Inner &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                SqlStr_Select_Inner &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SqlStr_Select_Inner &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
                SqlStr_Select_Inner &= ",D.RowCode AS AT_Device_ID_C" & vbCrLf
                SqlStr_Select_Inner &= ",D.RowName AS AT_Device_ID_N" & vbCrLf
                SqlStr_Select_Inner &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr_Select_Inner &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                SqlStr_Select_Inner &= "FROM AT_Order A " & vbCrLf
                ' LEFT JOINs keep an order even when its person, device or user row is missing.
                ' The joined columns are then NULL.
                SqlStr_Select_Inner &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                SqlStr_Select_Inner &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                SqlStr_Select_Inner &= "LEFT JOIN AT_Device D ON A.AT_Device_ID = D.RowID" & vbCrLf
                SqlStr_Select_Inner &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr_Select_Inner &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                SqlStr_Select_Inner &= "WHERE (1=1)" & vbCrLf

                ' Results are always limited to the current company from
                ' PublicVariables.CurrentCompanyInfo_.
                SqlStr_Select_Inner &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                ' A value of -1 means "no filter" for the person-type and device IDs. For example,
                ' AT_Device_ID_ = -1 returns orders for every device.
                If GN_Person_GN_Fix_PersonType_ID_ <> -1 Then
                    SqlStr_Select_Inner &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                End If

                If AT_Device_ID_ <> -1 Then
                    SqlStr_Select_Inner &= "AND (A.AT_Device_ID = @AT_Device_ID)" & vbCrLf
                End If

                ' A blank or whitespace-only OrderNumber_ turns the filter off. Otherwise it
                ' matches anywhere inside the number, e.g. "12" also finds "AT0120".
                If OrderNumber_.Trim.Length > 0 Then
                    SqlStr_Select_Inner &= "AND (A.OrderNumber LIKE N'%' + @OrderNumber + '%')" & vbCrLf
                End If

                If IsFilter_OrderFDate_ = True Then
                    ' BETWEEN includes both ends and compares the stored OrderFDate text with the
                    ' two strings. The range is therefore only meaningful when both bounds use the
                    ' same fixed-width date format as the column.
                    SqlStr_Select_Inner &= "AND (A.OrderFDate BETWEEN @OrderFDate_1 AND @OrderFDate_2 )" & vbCrLf
                End If

                If CustomerRequest_.Trim.Length > 0 Then
                    SqlStr_Select_Inner &= "AND (A.CustomerRequest LIKE N'%' + @CustomerRequest + '%')" & vbCrLf
                End If

                SqlStr_Select_Inner &= tmpIsActive_ & vbCrLf

                Dim SqlStr_Select_Outer As String = ""
                ' Read-uncommitted isolation applies to this batch on the new connection, so the
                ' query does not wait for other transactions' locks and can see their uncommitted
                ' rows.
                SqlStr_Select_Outer &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Select_Outer &= "SELECT  " & vbCrLf

                ' TOP is added only when IsFilterTopN_ is True. With TopN_ = 50 the text becomes
                ' "TOP(50)".
                If IsFilterTopN_ = True Then SqlStr_Select_Outer &= "TOP(" & TopN_.ToString & ")" & vbCrLf

                SqlStr_Select_Outer &= " * FROM " & vbCrLf
                SqlStr_Select_Outer &= "(" & SqlStr_Select_Inner & ")Q" & vbCrLf
                SqlStr_Select_Outer &= "WHERE (1=1) " & vbCrLf

                SqlStr_Select_Outer &= Where_ & vbCrLf

                If SortFileds_.Trim.Length > 0 Then
                    SqlStr_Select_Outer &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    ' With no sort fields supplied, newest rows come first by RowID descending.
                    SqlStr_Select_Outer &= "ORDER BY " & RowID & " DESC" & vbCrLf
                End If

                SqlStr_Select_Outer &= vbCrLf

                cn.Open()

                With cmd
                    .Connection = cn
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr_Select_Outer
                    With .Parameters
                        ' All seven parameters are added whatever filters were chosen. Ones not
                        ' referenced in the command text are simply unused.
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                        .AddWithValue("@AT_Device_ID", AT_Device_ID_)
                        .AddWithValue("@OrderNumber", OrderNumber_)
                        .AddWithValue("@OrderFDate_1", OrderFDate_1_)
                        .AddWithValue("@OrderFDate_2", OrderFDate_2_)
                        .AddWithValue("@CustomerRequest", CustomerRequest_)
                    End With
                End With

                da.SelectCommand = cmd
                da.Fill(Ds)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ + "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ + "Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' Fill produces one table for the single result set. It is returned even when it has
            ' no rows.
            Return Ds.Tables(0)
        End Function

#End Region

#Region " Check Dependencies "

        ''' <summary>
        ''' Returns True when no other order in the current company has this number in its given,
        ''' Farsi or Arabic form. The row RowID_ is excluded so that a record being edited does not
        ''' count against itself. For a new order, RowID_ must be a value that no row has. On any
        ''' error Result stays False, so a failed check reports the number as not unique.
        ''' </summary>
        Public Function IsUnique_OrderNumber(ByVal OrderNumber_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result As Boolean = False

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT COUNT(*) " & vbCrLf
                SqlStr &= "FROM AT_Order A" & vbCrLf
                SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr &= "AND ((A.OrderNumber = @OrderNumber)" & vbCrLf
                ' The Farsi and Arabic variants come from Validating.GetFarsi and GetArabic.
                ' Numbers that differ only by which character set was typed are therefore treated
                ' as the same.
                SqlStr &= "OR (A.OrderNumber = @OrderNumber_Farsi)" & vbCrLf
                SqlStr &= "OR (A.OrderNumber = @OrderNumber_Arabic))" & vbCrLf
                SqlStr &= "AND (A.RowID <> @RowID)" & vbCrLf
                SqlStr &= vbCrLf

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@OrderNumber", OrderNumber_)
                        .AddWithValue("@OrderNumber_Farsi", Validating.GetFarsi(OrderNumber_))
                        .AddWithValue("@OrderNumber_Arabic", Validating.GetArabic(OrderNumber_))
                        .AddWithValue("@RowID", RowID_)
                    End With
                    ' COUNT(*) arrives as an object. GetNumericValue is given 0 as its fallback
                    ' before the result is compared with zero.
                    If CLng(Validating.GetNumericValue(.ExecuteScalar, 0D)) = 0 Then
                        Result = True
                    Else
                        Result = False
                    End If
                End With

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "IsUnique_OrderNumber"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "IsUnique_OrderNumber"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return Result
        End Function

#End Region

#Region " Get Field value "

        ''' <summary>
        ''' Returns, as text, one more than the number of this company's orders for the given
        ''' person-type and device pair. For example, 2 existing orders give "3".
        ''' Get_New_OrderNumber uses this as its sequence counter. On error the result stays an
        ''' empty string.
        ''' </summary>
        Public Function Get_CountOrders_For_New_OrderNumber(ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal AT_Device_ID_ As Long) As String
            Dim Result As String = ""

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The +1 is done in SQL, so the first order for a pair gets "1" rather than "0".
                SqlStr &= "SELECT COUNT(*) + 1" & vbCrLf
                SqlStr &= "FROM AT_Order A" & vbCrLf
                SqlStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr &= "AND (A.GN_Person_GN_Fix_PersonType_ID = @GN_Person_GN_Fix_PersonType_ID)" & vbCrLf
                SqlStr &= "AND (A.AT_Device_ID = @AT_Device_ID)" & vbCrLf
                SqlStr &= vbCrLf

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@GN_Person_GN_Fix_PersonType_ID", GN_Person_GN_Fix_PersonType_ID_)
                        .AddWithValue("@AT_Device_ID", AT_Device_ID_)
                    End With
                    Result = CStr(Validating.GetNumericValue(.ExecuteScalar, -1D))
                End With

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_CountOrders_For_New_OrderNumber"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_CountOrders_For_New_OrderNumber"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Composes a new order number. It joins "AT", two characters of the current Farsi date,
        ''' the customer code padded to 4 digits, the device code padded to 4 digits, the counter
        ''' padded to 2 digits and "AB". For example, customer "17", device "5" and counter "3" give
        ''' AT + year + "0017" + "0005" + "03" + "AB". PadLeft never shortens, so longer codes make
        ''' a longer number.
        ''' </summary>
        Public Function Get_New_OrderNumber(ByVal CutomerRowCode_ As String, ByVal DeviceRowCode As String, ByVal GN_Person_GN_Fix_PersonType_ID_ As Long, ByVal AT_Device_ID_ As Long) As String
            Dim Result As String = ""

            Try
                Dim Prefix As String = "AT"
                ' Takes the characters at positions 2 and 3 of strFarsiDate as the year part.
                Dim CurrentYear As String = FarsiDate.strFarsiDate.Substring(2, 2)
                Dim CurrentCounter As String = Get_CountOrders_For_New_OrderNumber(GN_Person_GN_Fix_PersonType_ID_, AT_Device_ID_)
                ' An empty counter means the count query failed, so an empty order number is
                ' returned instead of a partial one.
                If CurrentCounter.Length = 0 Then Return Result
                Dim Sufix As String = "AB"

                Result = Prefix & CurrentYear & CutomerRowCode_.PadLeft(4, "0"c) & DeviceRowCode.PadLeft(4, "0"c) & CurrentCounter.PadLeft(2, "0"c) & Sufix

            Catch ex As Exception
                ' Unlike the other methods, errors here are shown to the user directly through
                ' Msg.Err rather than recorded in PublicVariables.Err_.
                Msg.Err(ex.Message, "خطا")
            End Try

            Return Result
        End Function

        ''' <summary>
        ''' Reads the stored archive path for one order. It returns an empty string when
        ''' GetStringValue falls back for a missing or NULL result, and also when the query fails.
        ''' </summary>
        Public Function Get_ArchivePath(ByVal RowID_ As Long) As String
            Dim Result As String = ""

            Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try

                Dim SqlStr As String = ""
                SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr &= "SELECT A.ArchivePath " & vbCrLf
                SqlStr &= "FROM AT_Order A" & vbCrLf
                SqlStr &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr &= vbCrLf

                cn.Open()
                With cmd
                    .Connection = cn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = SqlStr
                    .Parameters.AddWithValue("@RowID", RowID_)
                    Result = Validating.GetStringValue(.ExecuteScalar, "")
                End With

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_ArchivePath"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_ArchivePath"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return Result
        End Function

#End Region

#Region " Check Can Edit "

        ''' <summary>
        ''' Edit is allowed only when the row still exists, as checked through Select_By_RowID. Err_
        ''' is cleared first so that an earlier error is not shown or returned. Exceptions from
        ''' Select_By_RowID are rethrown and pass out of this method.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                Result = True
            End If

            ' The message box appears only when the check failed and the caller asked for it.
            ' Otherwise the reason stays in PublicVariables.Err_.ErrDesc for the caller to use.
            If Result = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Result
        End Function

#End Region

#Region " Check Can Delete "

        ''' <summary>
        ''' Applies the same existence rule as CanEdit, with a delete-specific message. No other
        ''' dependency is checked before a delete is allowed.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Result As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Result = True
            End If

            If Result = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()
            Return Result
        End Function

#End Region

    End Class
End Namespace
