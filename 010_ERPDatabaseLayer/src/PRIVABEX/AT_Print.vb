Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace PRIVABEX
    ''' <summary>
    ''' Builds the DataTables used to print an order and its detail rows. Each function opens its
    ''' own connection, runs one text query limited to the current company, fills the table, closes
    ''' the connection, and then sets display captions on the columns.
    ''' </summary>
    Public Class AT_Print

#Region " Variables Constants "
        ''' <summary>
        ''' The function name is added to this prefix to form Err_.ErrRutine, so a failure in
        ''' AT_Order is recorded as "ERP_DatabaseLayer.PRIVABEX.AT_Print.AT_Order".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.PRIVABEX.AT_Print."
#End Region

#Region " Functions "

        ''' <summary>
        ''' RowID_ is passed as a bound parameter. Where_ is pasted as raw SQL after "WHERE (1=1)",
        ''' so it must be empty or start with AND/OR. It must also refer to the output column names
        ''' of the inner query, such as "AND AT_Device_ID_C = ...", and not to table prefixes such
        ''' as A. or D.
        ''' </summary>
        Public Function AT_Order(ByVal RowID_ As Long _
                                 , ByVal Where_ As String) As DataTable

            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand
            Try
                ' Every join is a LEFT JOIN, so the order row is still returned when its customer,
                ' device or user links are null. The columns from the missing rows then come back
                ' as DBNull.
                Dim Qs_ = ""
                Qs_ &= "SELECT A.RowID" & vbCrLf
                Qs_ &= ", A.OrderNumber" & vbCrLf
                Qs_ &= ", A.OrderFDate" & vbCrLf
                Qs_ &= ", A.OrderMDate" & vbCrLf
                Qs_ &= ", A.CustomerRequest" & vbCrLf
                Qs_ &= ", A.RowDesc" & vbCrLf

                Qs_ &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Qs_ &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                Qs_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
                Qs_ &= ",D.RowCode AS AT_Device_ID_C" & vbCrLf
                Qs_ &= ",D.RowName AS AT_Device_ID_N" & vbCrLf
                Qs_ &= ",D.StandardNumber" & vbCrLf

                Qs_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qs_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qs_ &= "FROM AT_Order A " & vbCrLf
                ' The order points to a person-type link row, and that row's GN_Person_ID leads to
                ' the person. The customer code therefore comes from the link row, while the
                ' person code and name come from GN_Person.
                Qs_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN AT_Device D ON A.AT_Device_ID = D.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' The company value comes from CurrentCompanyInfo_, so an order from another
                ' company is not returned even if its RowID matches.
                Qs_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qs_ &= "AND (A.RowID = @RowID)" & vbCrLf

                Qs_ &= "" & vbCrLf

                Dim Str_Qs_ = ""
                ' With READ UNCOMMITTED the read does not wait on writers' locks and can see data
                ' that is not yet committed. The setting applies to this session for the batch.
                Str_Qs_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Qs_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on aliases such as
                ' AT_Device_ID_N. Those aliases could not be used in the inner WHERE.
                Str_Qs_ &= "(" & Qs_ & ")Q" & vbCrLf
                Str_Qs_ &= "WHERE (1=1) " & vbCrLf
                Str_Qs_ &= "" & Where_ & vbCrLf
                Str_Qs_ &= "" & vbCrLf


                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_Qs_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)
            Catch sql_err As SqlException
                With Err_
                    .ErrDesc = sql_err.Message
                    ' ErrNumber joins the VB Err.Number and the provider's ErrorCode with a slash,
                    ' giving text of the form "<Err.Number>/<ErrorCode>".
                    .ErrNumber = Err.Number & "/" & sql_err.ErrorCode
                    .ErrRutine = ClassFullName_ & "AT_Order"
                End With
                Return Dt_
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "AT_Order"
                End With
                Return Dt_
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' Captions are set only after a successful fill. They are looked up by column name, so
            ' renaming an alias in the query without updating it here makes Item return Nothing,
            ' and setting .Caption then throws.
            With Dt_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("OrderNumber").Caption = "شماره سفارش"
                .Item("OrderFDate").Caption = "تاریخ سفارش"
                .Item("OrderMDate").Caption = "تاریخ سفارش میلادی"
                .Item("CustomerRequest").Caption = "درخواست مشتری"
                .Item("GN_Person_GN_Fix_PersonType_ID_C").Caption = "کد مشتری"
                .Item("GN_Person_ID_C").Caption = "کد شخص"
                .Item("GN_Person_GN_Fix_PersonType_ID_N").Caption = "نام مشتری"
                .Item("AT_Device_ID_C").Caption = "کد دستگاه"
                .Item("AT_Device_ID_N").Caption = "نام دستگاه"
                .Item("StandardNumber").Caption = "استاندارد دستگاه"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With

            Return Dt_
        End Function

        ''' <summary>
        ''' Follows the same steps and error handling as AT_Order. The filter compares
        ''' AT_OrderDetails.RowID itself with RowID_, so the value selects a detail row by its own
        ''' key. Where_ follows the same rules as in AT_Order.
        ''' </summary>
        Public Function AT_OrderDetails(ByVal RowID_ As Long _
                                 , ByVal Where_ As String) As DataTable

            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand
            Try
                Dim Qs_ = ""
                Qs_ &= "SELECT A.RowID" & vbCrLf
                Qs_ &= ", A.TypeName" & vbCrLf
                Qs_ &= ", A.RowNumber" & vbCrLf
                Qs_ &= ", A.OrderDetailFDate" & vbCrLf
                Qs_ &= ", A.OrderDetailMDate" & vbCrLf
                Qs_ &= ", A.RowDesc" & vbCrLf

                Qs_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qs_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                ' Only the user tables are joined here, so the result has just the detail row's
                ' own fields plus the names of the users who inserted and updated it.
                Qs_ &= "FROM AT_OrderDetails A " & vbCrLf
                Qs_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qs_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Qs_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qs_ &= "AND (A.RowID = @RowID)" & vbCrLf

                Qs_ &= "" & vbCrLf

                Dim Str_Qs_ = ""
                Str_Qs_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Str_Qs_ &= "SELECT * FROM " & vbCrLf
                Str_Qs_ &= "(" & Qs_ & ")Q" & vbCrLf
                Str_Qs_ &= "WHERE (1=1) " & vbCrLf
                Str_Qs_ &= "" & Where_ & vbCrLf
                Str_Qs_ &= "" & vbCrLf


                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = Str_Qs_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Da_.SelectCommand = Cm_
                Da_.Fill(Dt_)
            Catch sql_err As SqlException
                With Err_
                    .ErrDesc = sql_err.Message
                    .ErrNumber = Err.Number & "/" & sql_err.ErrorCode
                    .ErrRutine = ClassFullName_ & "AT_OrderDetails"
                End With
                Return Dt_
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "AT_OrderDetails"
                End With
                Return Dt_
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then
                    Cn_.Close()
                End If
            End Try

            ' Each caption key must match a column name produced by the query above. A column
            ' added to the query stays without a caption unless it is listed here.
            With Dt_.Columns
                .Item("RowID").Caption = "کد سیستمی"
                .Item("TypeName").Caption = "نوع عملیات"
                .Item("RowNumber").Caption = "شماره عملیات"
                .Item("OrderDetailFDate").Caption = "تاریخ عملیات"
                .Item("OrderDetailMDate").Caption = "تاریخ عملیات میلادی"
                .Item("RowDesc").Caption = "توضیحات"
                .Item("InsertedBy_N").Caption = "کاربر ثبت کننده"
                .Item("UpdatedBy_N").Caption = "کاربر ویرایش کننده"
            End With

            Return Dt_
        End Function

#End Region


    End Class
End Namespace
