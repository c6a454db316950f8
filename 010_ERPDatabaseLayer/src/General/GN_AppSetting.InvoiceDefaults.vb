' Reads and writes the purchase and sales invoice defaults kept in the current company's
' GN_AppSetting row, plus one stored connection string. Each Get_ method opens its own connection
' from PublicVariables.CnString and does a dirty read of one column, filtered by
' PublicVariables.CurrentCompanyInfo_.RowID. It returns -1, or an empty string, when nothing
' usable comes back or an error occurs. The two Update_ methods instead run on the class's
' Connection_ and Transaction_, so the caller owns opening, committing and rolling back. No method
' rethrows: errors are recorded in PublicVariables.Err_ and shown only by the return value, and
' Option Strict Off lets the Update_ methods compare Object arguments with -1 through late
' binding.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common

Namespace General
    Partial Public Class GN_AppSetting


        ''' <summary>
        ''' Returns the purchase-invoice default stock clerk. It gives -1 on error and as the
        ''' fallback for an unreadable value, the same -1 that the Update_ methods turn into NULL.
        ''' </summary>
        Public Function Get_PR_InvoiceH_Default_WH_StockClerk_ID() As Int64

            ' Starts at -1 so that an exception, caught below without assigning this variable,
            ' leaves -1 as the result.
            Dim I_Count_Row As Int64 = -1
            ' A private connection, separate from Connection_, so this read takes no part in any
            ' transaction the class has open.
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                ' READ UNCOMMITTED lets the read go ahead without waiting on locks. It can
                ' therefore return values written by an Update_ call whose Transaction_ is not yet
                ' committed and may still roll back.
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT PR_InvoiceH_Default_WH_StockClerk_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                ' CommandTimeout is in seconds, so this read may wait up to 2000 seconds before a
                ' timeout exception reaches the SqlException handler.
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                ' Scopes the read to the logged-in company. If several rows matched, ExecuteScalar
                ' would return only the first column of the first row, and with no row it returns
                ' Nothing.
                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                ' -1 is the fallback passed for a result that Validating.GetNumericValue cannot
                ' turn into a number.
                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                ' Records the provider message and joins the VB Err number with ex.ErrorCode as
                ' "Err.Number/ErrorCode". ErrRutine names this method so callers can tell which
                ' lookup failed.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_StockClerk_ID"
            Catch ex As Exception
                ' Err.Description and Err.Number are filled by the VB runtime from the caught
                ' exception.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_StockClerk_ID"
            Finally
                Local_Command = Nothing
                ' Closes only when Open succeeded; if Open threw, the state is still Closed and
                ' nothing is done.
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            ' The return value alone cannot show whether -1 is a failure or the fallback, so
            ' callers look at PublicVariables.Err_ to tell them apart.
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Same read pattern for the purchase-invoice default input document type, but the result
        ''' is Int32 rather than the Int64 used for the stock clerk.
        ''' </summary>
        Public Function Get_PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID() As Int32

            Dim I_Count_Row As Int32 = -1
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Overwrites all three purchase-invoice warehouse defaults in one UPDATE. A caller
        ''' changing only one must pass the current values of the other two, for example from the
        ''' Get_ methods, and any -1 clears its column to NULL. Returns True whenever
        ''' ExecuteNonQuery completes without exception, even if no row matched the company.
        ''' </summary>
        Public Function Update_PR_InvoiceH_Default_WH_Warehouse_ID(ByVal PR_InvoiceH_Default_WH_Warehouse_ID_ As Object _
                                                                   , ByVal PR_InvoiceH_Default_WH_StockClerk_ID_ As Object _
                                                                   , ByVal PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID_ As Object _
                                                                   ) As Boolean

            ' Stays False on any exception, since the catch blocks do not assign it.
            Dim Bln_Result As Boolean = False

            Dim Local_Command As New SqlCommand
            Try

                ' -1 is the "no value" marker that the Get_ methods return, and here it becomes
                ' DBNull so the column is written as NULL. For example, (5, -1, 3) writes 5, NULL,
                ' 3. Comparing an Object parameter with -1 depends on Option Strict Off.
                If PR_InvoiceH_Default_WH_Warehouse_ID_ = -1 Then PR_InvoiceH_Default_WH_Warehouse_ID_ = System.DBNull.Value
                If PR_InvoiceH_Default_WH_StockClerk_ID_ = -1 Then PR_InvoiceH_Default_WH_StockClerk_ID_ = System.DBNull.Value
                If PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID_ = -1 Then PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID_ = System.DBNull.Value

                ' Audit values are the current user's RowID, the Farsi calendar date from
                ' FarsiDate.strFarsiDate and the client-side time from MyFormatTime.
                Dim Int_UpdatedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim Str_FDateUpdate As String = FarsiDate.strFarsiDate
                Dim Str_FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' These two values are SQL expressions rather than data, marked by the
                ' <<Sql_Keyword>> prefix. They stamp the server clock and raise RowUpdateVersion
                ' by one from its stored value, for example from 7 to 8.
                Dim Str_UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim Str_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Keys and values are paired by position, so a new column must go into both arrays
                ' at the same index.
                Dim I_Keys() As Object = {PR_InvoiceH_Default_WH_Warehouse_ID, PR_InvoiceH_Default_WH_StockClerk_ID, PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim I_Values() As Object = {PR_InvoiceH_Default_WH_Warehouse_ID_, PR_InvoiceH_Default_WH_StockClerk_ID_, PR_InvoiceH_Default_WH_Fix_InputDocHType_2_ID_, Int_UpdatedBy, Str_FDateUpdate, Str_FTimeUpdate, Str_UpdateServerDateTime, Str_RowUpdateVersion}
                ' The WHERE text names @GN_Company_ID, so that parameter must be added to the
                ' returned command before it runs.
                Local_Command = SQL_Builder.Build_Update_Command(TableName_, I_Keys, I_Values, "(GN_Company_ID = @GN_Company_ID)")
                ' Uses the class-level Connection_ and Transaction_, which the caller must have
                ' open. Nothing here commits, so the change stays pending until the caller
                ' commits.
                Local_Command.Connection = Connection_
                Local_Command.Transaction = Transaction_
                ' The update timeout is 300 seconds, far shorter than the readers' 2000.
                Local_Command.CommandTimeout = 300

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                Local_Command.ExecuteNonQuery()

                ' Reached only after ExecuteNonQuery returns without exception.
                Bln_Result = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_PR_InvoiceH_Default_WH_Warehouse_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_PR_InvoiceH_Default_WH_Warehouse_ID"
            Finally
                ' Disposes only the command; the shared connection stays open for the caller's
                ' transaction.
                Local_Command.Dispose()
            End Try

            Return Bln_Result

        End Function

        ''' <summary>
        ''' Sales-invoice default warehouse, read with the same pattern and returning -1 on error or
        ''' for an unreadable value.
        ''' </summary>
        Public Function Get_SL_InvoiceH_Default_WH_Warehouse_ID() As Int64

            Dim I_Count_Row As Int64 = -1
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT SL_InvoiceH_Default_WH_Warehouse_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_Warehouse_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_Warehouse_ID"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Sales-invoice default stock clerk, read the same way as the warehouse.
        ''' </summary>
        Public Function Get_SL_InvoiceH_Default_WH_StockClerk_ID() As Int64

            Dim I_Count_Row As Int64 = -1
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT SL_InvoiceH_Default_WH_StockClerk_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_StockClerk_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_StockClerk_ID"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Sales-invoice default output document destination, returned as Int32.
        ''' </summary>
        Public Function Get_SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID() As Int32

            Dim I_Count_Row As Int32 = -1
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Sales-invoice default organization chart entry, returned as Int64.
        ''' </summary>
        Public Function Get_SL_InvoiceH_Default_HO_OrganizationChart_ID() As Int64

            Dim I_Count_Row As Int64 = -1
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT SL_InvoiceH_Default_HO_OrganizationChart_ID " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                I_Count_Row = Validating.GetNumericValue(Local_Command.ExecuteScalar(), -1)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_HO_OrganizationChart_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_InvoiceH_Default_HO_OrganizationChart_ID"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            Return I_Count_Row

        End Function

        ''' <summary>
        ''' Sales counterpart of the purchase update, rewriting all four sales defaults at once
        ''' inside the caller's Transaction_. Each -1 argument becomes NULL.
        ''' </summary>
        Public Function Update_SL_InvoiceH_Default_WH_Warehouse_ID(ByVal SL_InvoiceH_Default_WH_Warehouse_ID_ As Object _
                                                                   , ByVal SL_InvoiceH_Default_WH_StockClerk_ID_ As Object _
                                                                   , ByVal SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID_ As Object _
                                                                   , ByVal SL_InvoiceH_Default_HO_OrganizationChart_ID_ As Object _
                                                                   ) As Boolean

            Dim Bln_Result As Boolean = False

            Dim Local_Command As New SqlCommand
            Try

                ' For example, (12, -1, -1, 40) stores 12, NULL, NULL, 40.
                If SL_InvoiceH_Default_WH_Warehouse_ID_ = -1 Then SL_InvoiceH_Default_WH_Warehouse_ID_ = System.DBNull.Value
                If SL_InvoiceH_Default_WH_StockClerk_ID_ = -1 Then SL_InvoiceH_Default_WH_StockClerk_ID_ = System.DBNull.Value
                If SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID_ = -1 Then SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID_ = System.DBNull.Value
                If SL_InvoiceH_Default_HO_OrganizationChart_ID_ = -1 Then SL_InvoiceH_Default_HO_OrganizationChart_ID_ = System.DBNull.Value

                Dim Int_UpdatedBy As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim Str_FDateUpdate As String = FarsiDate.strFarsiDate
                Dim Str_FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                Dim Str_UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim Str_RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Four setting columns come first, then five audit columns, and their order must
                ' match I_Values below.
                Dim I_Keys() As Object = {SL_InvoiceH_Default_WH_Warehouse_ID, SL_InvoiceH_Default_WH_StockClerk_ID, SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID, SL_InvoiceH_Default_HO_OrganizationChart_ID _
                                          , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim I_Values() As Object = {SL_InvoiceH_Default_WH_Warehouse_ID_, SL_InvoiceH_Default_WH_StockClerk_ID_, SL_InvoiceH_Default_WH_Fix_OutputDocHDestination_ID_, SL_InvoiceH_Default_HO_OrganizationChart_ID_ _
                                            , Int_UpdatedBy, Str_FDateUpdate, Str_FTimeUpdate, Str_UpdateServerDateTime, Str_RowUpdateVersion}
                Local_Command = SQL_Builder.Build_Update_Command(TableName_, I_Keys, I_Values, "(GN_Company_ID = @GN_Company_ID)")
                Local_Command.Connection = Connection_
                Local_Command.Transaction = Transaction_
                Local_Command.CommandTimeout = 300

                ' Bound after the builder returns, as in the purchase update, because the WHERE
                ' clause refers to it.
                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                Local_Command.ExecuteNonQuery()

                Bln_Result = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SL_InvoiceH_Default_WH_Warehouse_ID"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_SL_InvoiceH_Default_WH_Warehouse_ID"
            Finally
                Local_Command.Dispose()
            End Try

            Return Bln_Result

        End Function

        ''' <summary>
        ''' Reads BN_Fendebex1ConnectionString as text, using the same per-company dirty-read
        ''' pattern as the numeric readers.
        ''' </summary>
        Public Function Get_BN_Fendebex1ConnectionString() As String

            Dim Str_Result As String = ""
            Dim Local_Connection As New SqlConnection(PublicVariables.CnString)
            Dim Local_Command As New SqlCommand
            Try

                Dim A_SQL_Text As String = ""
                A_SQL_Text &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                A_SQL_Text &= "SELECT BN_Fendebex1ConnectionString " & vbNewLine
                A_SQL_Text &= "FROM GN_AppSetting A" & vbNewLine
                A_SQL_Text &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                A_SQL_Text &= "" & vbNewLine

                Local_Connection.Open()
                Local_Command.Connection = Local_Connection
                Local_Command.CommandTimeout = 2000
                Local_Command.CommandType = CommandType.Text
                Local_Command.CommandText = A_SQL_Text

                Local_Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                ' ExecuteScalar is written without parentheses, which VB still invokes. "" is the
                ' fallback for a value Validating.GetStringValue cannot read.
                Str_Result = Validating.GetStringValue(Local_Command.ExecuteScalar, "")

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Fendebex1ConnectionString"
            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Fendebex1ConnectionString"
            Finally
                Local_Command = Nothing
                If Local_Connection.State = ConnectionState.Open Then Local_Connection.Close()
            End Try
            ' An empty string comes back both on error and as the fallback, so callers check
            ' PublicVariables.Err_ to tell them apart.
            Return Str_Result

        End Function


    End Class


End Namespace
