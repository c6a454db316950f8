' Reads single per-company settings from the GN_AppSetting table, one column per public function,
' each filtered by the row ID in CurrentCompanyInfo_. Every function takes the same path: it
' builds a READ UNCOMMITTED SELECT, opens a new SqlConnection from CnString, runs ExecuteScalar,
' converts the scalar through a Validating helper with a type-specific fallback, and closes the
' connection in Finally. No exception leaves these functions. A SqlException or any other
' exception is written to the shared Err_ object with the routine name, and the function then
' returns its initial value. The initial values are "" for strings, 0 for decimals, -1 for Integer
' and Long, and False for the Boolean, so a caller that must tell a failure from a stored value
' has to inspect Err_ after the call.
Option Explicit On

Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaFunctions
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Data


Namespace General
    Partial Public Class GN_AppSetting

#Region "Constants"
#End Region
        ''' <summary>
        ''' Returns the stored template file path for the current company. On an exception it
        ''' returns the initial "". The same "" is also the fallback given to GetStringValue, so an
        ''' empty result alone does not show whether the setting is blank or the read failed.
        ''' </summary>
        Public Function [Get_SK_CertificateH_WordFilePath_DefaultTemplatePishNevis]() As String
            Dim myRes As String = ""
            ' The connection is created before Try so that the Finally block can still test and
            ' close it when Open or the query throws.
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                ' READ UNCOMMITTED lets this SELECT run without waiting on locks held by other
                ' transactions. It may therefore return values those transactions have not yet
                ' committed.
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT SK_CertificateH_WordFilePath_DefaultTemplatePishNevis " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                ' The company filter is passed as a parameter, not concatenated. If no row
                ' matches, ExecuteScalar yields Nothing. If several rows match, it takes the first
                ' column of whichever row the server returns first.
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                ' CommandTimeout is measured in seconds, so the query may run up to 2000 seconds
                ' before SqlCommand raises a timeout. That timeout lands in the SqlException
                ' handler.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                ' AddWithValue infers the SQL type of the parameter from the runtime type of
                ' CurrentCompanyInfo_.RowID.
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' ExecuteScalar returns the one selected column, and GetStringValue receives it
                ' together with "" as the value to use in its place.
                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
            Catch sq As SqlException
                ' Err_ is shared error state, not a thrown exception. The fields written here
                ' overwrite any earlier error, and the caller is expected to read them after the
                ' call returns.
                With Err_
                    .ErrDesc = sq.Message
                    ' ErrNumber joins the VB Err.Number of the caught exception with
                    ' SqlException.ErrorCode, separated by a slash. For example, Err.Number 5 and
                    ' ErrorCode -100 give "5/-100".
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplatePishNevis"
                End With
            Catch ex As Exception
                With Err_
                    ' For non-SQL exceptions the text comes from the VB Err object, which the
                    ' Catch clause fills from the caught exception.
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplatePishNevis"
                End With
            Finally
                cmd = Nothing
                ' Close runs only when Open succeeded. If Open failed, the state stays Closed and
                ' nothing more is done. Closing hands the underlying connection back to the
                ' ADO.NET pool for the next call.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            ' Reached on every path, so the caller gets either the converted column or the initial
            ' value.
            Return myRes
        End Function
        ''' <summary>
        ''' Reads a Decimal setting the same way. New Decimal() is 0, and 0 is also the fallback
        ''' passed to GetNumericValue, so a failed read, a missing row and a stored zero all come
        ''' back as 0.
        ''' </summary>
        Public Function [Get_BN_Loan_n_Percent_Banned]() As [Decimal]
            Dim myRes As Decimal
            myRes = New [Decimal]()
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT BN_Loan_n_Percent_Banned " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' The helper's result is assigned directly to the Decimal. If that conversion
                ' fails, the general Catch records it and myRes keeps its initial 0.
                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Loan_n_Percent_Banned"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Loan_n_Percent_Banned"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Uses the same query and conversion as the previous function, against the
        ''' BN_LoanRequest_n_Percent_Banned column. Any change to the shared pattern has to be
        ''' repeated in each function separately.
        ''' </summary>
        Public Function [Get_BN_LoanRequest_n_Percent_Banned]() As [Decimal]
            Dim myRes As Decimal
            myRes = New [Decimal]()
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT BN_LoanRequest_n_Percent_Banned " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequest_n_Percent_Banned"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequest_n_Percent_Banned"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' -1 is both the initial value and the fallback. A failed query, a missing row or an
        ''' unconvertible value therefore all return -1, and callers can treat -1 as "no setting"
        ''' only if the column never stores -1 itself.
        ''' </summary>
        Public Function [Get_BN_MaxDaysCoefficient]() As Integer
            Dim myRes As Integer = -1
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT BN_MaxDaysCoefficient " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' CInt rounds a fractional result to the nearest whole number, with halves going
                ' to the even neighbour: 2.5 becomes 2 and 3.5 becomes 4. A value outside the
                ' Integer range raises OverflowException, which the general Catch records while
                ' myRes stays -1.
                myRes = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_MaxDaysCoefficient"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_MaxDaysCoefficient"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Reads an Integer count with the same -1 defaults as Get_BN_MaxDaysCoefficient. The
        ''' Boolean column with the related name is read separately by
        ''' Get_IsAlarm_SK_AlarmReceiptDNotDeliveredDays.
        ''' </summary>
        Public Function [Get_SK_AlarmReceiptDNotDeliveredDays]() As Integer
            Dim myRes As Integer = -1
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT SK_AlarmReceiptDNotDeliveredDays " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' The same rounding and overflow rules as in Get_BN_MaxDaysCoefficient apply to
                ' this CInt conversion.
                myRes = CInt(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_AlarmReceiptDNotDeliveredDays"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_AlarmReceiptDNotDeliveredDays"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Returns the column as Long. CLng accepts the full 64-bit range instead of the 32-bit
        ''' range of CInt, and -1 again marks a failure or a missing value.
        ''' </summary>
        Public Function [Get_SK_DefaultSC_UserInfo_ApprovedBy]() As Long
            Dim myRes As Long = -1
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT SK_DefaultSC_UserInfo_ApprovedBy " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' CLng uses the same round-half-to-even rule as CInt, so a fractional stored value
                ' is rounded rather than truncated: 7.5 becomes 8 and 6.5 becomes 6.
                myRes = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_DefaultSC_UserInfo_ApprovedBy"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_DefaultSC_UserInfo_ApprovedBy"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Reads a Decimal setting with 0 as both initial value and fallback, like the two
        ''' percentage readers above. A zero result does not separate a stored zero from a failed
        ''' read.
        ''' </summary>
        Public Function [Get_BN_MaxRemainedCoefficient]() As [Decimal]
            Dim myRes As Decimal
            myRes = New [Decimal]()
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT BN_MaxRemainedCoefficient " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' The numeric helper is given 0 here, unlike the -1 used by the Integer and Long
                ' readers, so callers must not test this result for -1.
                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 0)
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_MaxRemainedCoefficient"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_MaxRemainedCoefficient"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Reads a string path setting. It returns "" on failure, on a missing row, and whenever
        ''' GetStringValue falls back.
        ''' </summary>
        Public Function [Get_SK_OldDabirkhanePath]() As String
            Dim myRes As String = ""
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT SK_OldDabirkhanePath " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_OldDabirkhanePath"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_OldDabirkhanePath"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Reads a Boolean flag. False is both the initial value and the fallback to
        ''' GetBooleanValue, so a read failure looks the same as the flag being off unless Err_ is
        ''' checked.
        ''' </summary>
        Public Function [Get_IsAlarm_SK_AlarmReceiptDNotDeliveredDays]() As Boolean
            Dim myRes As Boolean = False
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT IsAlarm_SK_AlarmReceiptDNotDeliveredDays " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' GetBooleanValue receives the boxed scalar from ExecuteScalar and yields either a
                ' Boolean or the False fallback.
                myRes = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(cmd.ExecuteScalar, False)
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAlarm_SK_AlarmReceiptDNotDeliveredDays"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAlarm_SK_AlarmReceiptDNotDeliveredDays"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
        ''' <summary>
        ''' Reads a Long ID setting. It returns -1 when the query fails, when the company has no
        ''' row, or when the fallback is taken, so callers should check for -1 before using the
        ''' value as a key.
        ''' </summary>
        Public Function [Get_PR_InvoiceH_Default_WH_Warehouse_ID]() As Long
            Dim myRes As Long = -1
            Dim cn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strSql As String = ""
                strSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql &= "SELECT PR_InvoiceH_Default_WH_Warehouse_ID " & vbCrLf
                strSql &= "FROM GN_AppSetting A" & vbCrLf
                strSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql &= "" & vbCrLf

                cn.Open()
                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strSql
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)


                ' An ID too large for Long would raise OverflowException in CLng, which the
                ' general Catch records while the result stays -1.
                myRes = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1))
            Catch sq As SqlException
                With Err_
                    .ErrDesc = sq.Message
                    .ErrNumber = CStr(Err.Number) & "/" & sq.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_Warehouse_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PR_InvoiceH_Default_WH_Warehouse_ID"
                End With
            Finally
                ' Performs the same cleanup as every other function: the command reference is
                ' cleared and the connection is closed only if it reached the Open state.
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try
            Return myRes
        End Function
    End Class
End Namespace
