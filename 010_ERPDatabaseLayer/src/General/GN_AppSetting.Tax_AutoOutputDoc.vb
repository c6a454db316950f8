' Reads single per-company settings from the GN_AppSetting table, one column per function, and
' returns each as a typed value. Every function follows the same path: it opens its own
' SqlConnection from CnString, runs a dirty-read SELECT filtered by company id, and passes the
' scalar result to a conversion helper along with a fallback value. Failures are never rethrown.
' Each function writes the error into the shared Err_ object and returns its initial default, so
' callers must check Err_ to tell a failure from a stored default. The functions share no state
' except CnString, CurrentCompanyInfo_ and Err_, so they can be called in any order.
' Get_EXE_Version differs from the rest because it always reads company 1's row.
Imports  WelmeviaLibrary.WelmeviaValidation.Validating

Imports ERP_Common.PublicVariables


Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient

Namespace General
    Partial Public Class GN_AppSetting

#Region " Table Columns "


#End Region

        ''' <summary>
        ''' Returns the decimal setting for the current company, or 0 when the read fails. This
        ''' function sets the pattern the other functions in this class repeat: open a connection,
        ''' run the query, convert the value, record any error and close the connection.
        ''' </summary>
        Public Function Get_BN_Account_SMS_Duration_DefaultPrice() As Decimal
            ' Result is set before the Try block, so any exception thrown later leaves 0 as the
            ' value returned.
            Dim Result As Decimal = 0
            ' Each call creates and opens its own connection, so nothing is held open between
            ' calls and each call is independent of the others.
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                ' The isolation level is set in the same command batch as the SELECT. The read
                ' therefore does not wait on locks held by a transaction writing GN_AppSetting,
                ' but it may return a value that has not been committed yet.
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT BN_Account_SMS_Duration_DefaultPrice " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                ' The company id is passed as a parameter rather than concatenated into the SQL.
                ' If several rows match, ExecuteScalar returns the first column of the first row;
                ' if none match, it returns Nothing.
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                ' Open is inside the Try, so a connection failure is handled by the catch blocks
                ' below instead of escaping to the caller.
                cn.Open()
                cmd.Connection = cn
                ' CommandTimeout is in seconds, so 2000 allows a single read to run for about 33
                ' minutes before failing.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                ' AddWithValue infers the SQL parameter type from the .NET type of
                ' CurrentCompanyInfo_.RowID.
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' ExecuteScalar yields Nothing when no row matches or DBNull when the column is
                ' null. Either value goes to GetNumericValue with 0 as the fallback argument.
                Result = GetNumericValue(cmd.ExecuteScalar(), 0D)
            Catch ex As SqlException
                ' SQL errors are recorded in Err_ rather than thrown. ErrNumber has the form
                ' "<Err.Number>/<ErrorCode>", so it carries both the VB error number and the
                ' SqlException HRESULT.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_DefaultPrice"
                End With
            Catch ex As Exception
                ' In a Catch block VB fills the Err object from the caught exception, so
                ' Err.Description and Err.Number here describe ex.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_DefaultPrice"
                End With
            Finally
                cmd = Nothing
                ' When Open itself throws, the state is not Open, so Close is skipped. Otherwise
                ' the connection is closed on every exit path.
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the integer setting for the current company, or 0 on failure, using the same
        ''' flow as the decimal read above.
        ''' </summary>
        Public Function Get_BN_Account_SMS_Duration_Days() As Integer
            Dim Result As Integer = 0
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT BN_Account_SMS_Duration_Days " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' CInt rounds half to even, so a stored 7.5 gives 8 and 6.5 gives 6. A value
                ' outside the Int32 range throws OverflowException, which the general Catch
                ' records, and the function returns 0.
                Result = CInt(GetNumericValue(cmd.ExecuteScalar(), 0D))
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_Days"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_Days"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the boolean setting for the current company. False covers a missing row, a null
        ''' column and any error alike.
        ''' </summary>
        Public Function Get_AC_IsDochSaveWithArticleSave() As Boolean
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT AC_IsDochSaveWithArticleSave " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' GetBooleanValue receives False as its fallback, so a caller cannot tell "not
                ' set" from "set to false" without checking Err_.
                Result = GetBooleanValue(cmd.ExecuteScalar(), False)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_IsDochSaveWithArticleSave"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_IsDochSaveWithArticleSave"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the negative-stock boolean for the current company. False is returned for a
        ''' missing row or on failure, so an error is indistinguishable from the setting being off.
        ''' </summary>
        Public Function Get_WH_IsPreventNegativeStock() As Boolean
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT WH_IsPreventNegativeStock " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The conversion and fallback are the same as in Get_AC_IsDochSaveWithArticleSave,
                ' with False as the default.
                Result = GetBooleanValue(cmd.ExecuteScalar(), False)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsPreventNegativeStock"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsPreventNegativeStock"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the purchase-side integer code for the current company. The meaning of each code
        ''' is not defined here, and 0 is returned on failure or when no row exists.
        ''' </summary>
        Public Function Get_PR_TaxCalculationBasedOn() As Integer
            Dim Result As Integer = 0
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT PR_TaxCalculationBasedOn " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The value is rounded through CInt in the same way as
                ' Get_BN_Account_SMS_Duration_Days, including the overflow case.
                Result = CInt(GetNumericValue(cmd.ExecuteScalar(), 0D))
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_TaxCalculationBasedOn"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_TaxCalculationBasedOn"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the sales-side counterpart of Get_PR_TaxCalculationBasedOn, read from its own
        ''' column with identical handling.
        ''' </summary>
        Public Function Get_SL_TaxCalculationBasedOn() As Integer
            Dim Result As Integer = 0
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT SL_TaxCalculationBasedOn " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' A null column or a missing company row collapses to 0 here, the same as a failed
                ' read.
                Result = CInt(GetNumericValue(cmd.ExecuteScalar(), 0D))
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_TaxCalculationBasedOn"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SL_TaxCalculationBasedOn"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the edit-permission boolean for automatically created output documents of the
        ''' current company. The default is False.
        ''' </summary>
        Public Function Get_WH_IsCanEdit_Auto_OutputDocH() As Boolean
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT WH_IsCanEdit_Auto_OutputDocH " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' False is returned for a missing row, a null column or any error, so code gating
                ' edits on this value refuses the edit in all of those cases.
                Result = GetBooleanValue(cmd.ExecuteScalar(), False)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanEdit_Auto_OutputDocH"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanEdit_Auto_OutputDocH"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the delete-permission boolean for automatically created output documents of the
        ''' current company, with the same False default as the edit flag.
        ''' </summary>
        Public Function Get_WH_IsCanDelete_Auto_OutputDocH() As Boolean
            Dim Result As Boolean = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT WH_IsCanDelete_Auto_OutputDocH " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' As with the edit flag, any failure to read yields False, so deletion is refused
                ' whenever the setting cannot be read.
                Result = GetBooleanValue(cmd.ExecuteScalar(), False)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanDelete_Auto_OutputDocH"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanDelete_Auto_OutputDocH"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the EXE_Version text, or an empty string on failure. Unlike the other functions,
        ''' the result does not depend on the current company.
        ''' </summary>
        Public Function Get_EXE_Version() As String
            Dim Result As String = ""
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT EXE_Version " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                ' The company id is fixed at 1, so the value comes from company 1's row whatever
                ' CurrentCompanyInfo_ holds. If that row is missing, the empty fallback is
                ' returned.
                cmd.Parameters.AddWithValue("@GN_Company_ID", 1)
                ' GetStringValue receives "" as its fallback, so a missing row, a null column and
                ' an error all look the same to the caller.
                Result = GetStringValue(cmd.ExecuteScalar(), "")
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    ' ErrRutine is taken from ClassFullName_ rather than a method-qualified name,
                    ' so Err_ does not show which of the last three functions failed.
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the integer AC_AutoDocCreateinMode code for the current company. The meaning of
        ''' the codes is decided elsewhere, and 0 is returned on failure or when no row exists.
        ''' </summary>
        Public Function Get_AC_AutoDocCreateinMode() As Integer
            Dim Result As Integer = 0
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT AC_AutoDocCreateinMode " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The value is converted through GetNumericValue with a 0 fallback and then CInt,
                ' so fractional values round half to even.
                Result = CInt(GetNumericValue(cmd.ExecuteScalar(), 0D))
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    ' Errors are recorded under ClassFullName_, as in Get_EXE_Version, not under a
                    ' per-method routine name.
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Returns the integer day count for the current company, or 0 on failure. Callers cannot
        ''' tell 0 days from a failed read without checking Err_.
        ''' </summary>
        Public Function Get_BN_BannedDepositWithPOSDays() As Integer
            Dim Result As Integer = 0
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSQL As String = ""
                strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSQL &= "SELECT BN_BannedDepositWithPOSDays " & vbCrLf
                strSQL &= "FROM GN_AppSetting A" & vbCrLf
                strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSQL &= vbCrLf
                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' A stored value such as 2.5 becomes 2 through CInt's half-to-even rounding, and
                ' an out-of-range value is caught and leaves Result at 0.
                Result = CInt(GetNumericValue(cmd.ExecuteScalar(), 0D))
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_
                End With
            Finally
                ' As in every function here, the command reference is cleared and the connection
                ' is closed only if it is open, so a failed Open does not cause a second
                ' exception.
                cmd = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return Result
        End Function

    End Class
End Namespace
