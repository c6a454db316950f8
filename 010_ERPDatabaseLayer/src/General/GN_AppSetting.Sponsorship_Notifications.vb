' Reads single per-company configuration values from the GN_AppSetting table, with one public
' function for each column. Every function follows the same path. It opens its own connection from
' PublicVariables.CnString and runs a READ UNCOMMITTED SELECT filtered by the current company's
' RowID. It then turns the scalar into the return type through a WelmeviaLibrary validation
' helper, passing a per-function default. The functions share no state with one another, but all
' of them depend on PublicVariables.CurrentCompanyInfo_ being set before the call. None of them
' throw: failures are written into PublicVariables.Err_ and the initial default is returned, so a
' failed read looks like a missing value.
Imports System.Data.SqlClient
Imports ERP_Common

Namespace General
Partial Public Class GN_AppSetting

#Region "Field Names"

#End Region


#Region "Methods"

    ''' <summary>
    ''' Returns the BN_Sponsorship_Maximum_Count column for the current company, or -1 when the read
    ''' fails. The helper is also handed -1 as its default, so callers comparing against -1 should
    ''' keep both values in step.
    ''' </summary>
    Public Function Get_BN_Sponsorship_Maximum_Count() As Integer
        ' Initialised to the fallback so that both catch blocks can fall through to the final
        ' Return without assigning anything.
        Dim result As Integer = -1
        ' Each call builds a fresh connection. Nothing is cached, so every setting read is a
        ' separate database round trip.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            ' Dirty reads are allowed here: the SELECT takes no shared locks and can return a
            ' value written by a transaction that has not yet committed.
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT BN_Sponsorship_Maximum_Count " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            ' Only the company filter narrows the rows. If GN_AppSetting held several rows for one
            ' company, ExecuteScalar would take the first column of whichever row came first,
            ' since there is no ORDER BY.
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            ' Opening happens inside the Try, so a bad connection string or an unreachable server
            ' is caught below and the method still returns -1.
            Cn.Open()
            With Cm
                .Connection = Cn
                ' CommandTimeout is in seconds, so a blocked query can wait up to 2000 seconds
                ' before a SqlException reaches the catch block.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                ' If CurrentCompanyInfo_ is Nothing, evaluating RowID throws here. The general
                ' Exception catch records it, and the default comes back. AddWithValue infers the
                ' parameter's SQL type from RowID's runtime type.
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' ExecuteScalar returns Nothing when no settings row exists for the company, and
            ' DBNull when the column is NULL. Both go to GetNumericValue together with -1 as its
            ' default argument.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, -1)

        Catch ex As SqlException

            ' Database errors keep the provider message, and the number is stored as Err.Number
            ' and SqlException.ErrorCode joined with a slash. The record is written into the
            ' shared Err_ object rather than rethrown.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Sponsorship_Maximum_Count"
            End With
        Catch ex As Exception
            ' Any other exception is recorded from the VB Err object. The routine name is a
            ' hard-coded string, so renaming the method leaves this text unchanged unless it is
            ' edited too.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Sponsorship_Maximum_Count"
            End With
        Finally
            ' Releasing the command reference does not end the connection. The close on the next
            ' line is what hands it back.
            Cm = Nothing
            ' The state check skips Close when Open itself failed, so the Finally block never
            ' raises a second exception over the one already recorded.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' Reached on success and after any caught exception alike.
        Return result
    End Function
    ''' <summary>
    ''' Reads PY_TaxModeIndex and returns it as the PY_TaxModeIndex enum. Failures and missing
    ''' values both produce the enum member whose underlying value is 0.
    ''' </summary>
    Public Function Get_PY_TaxModeIndex() As ERP_Common.Enums.PY_TaxModeIndex
        ' Held as an Integer rather than the enum, so the helper's numeric result can be stored
        ' first and converted only once at the end.
        Dim result As Integer = 0
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT PY_TaxModeIndex " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' The helper receives 0, matching the initial value. A company without a settings row
            ' therefore gets the same result as one that explicitly stores 0.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_TaxModeIndex"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_TaxModeIndex"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' CType to an enum performs no range check. A stored value such as 7 is returned even when
        ' the enum defines no member with that value, so callers should handle unknown values.
        Return CType(result, ERP_Common.Enums.PY_TaxModeIndex)
    End Function
    ''' <summary>
    ''' Reads PY_OvertimeHours for the current company. It uses -1 as the sentinel for both a failed
    ''' read and a missing value, the same convention as the sponsorship count.
    ''' </summary>
    Public Function Get_PY_OvertimeHours() As Integer
        ' -1 marks "not read". A stored 0 is returned as 0 and so stays distinguishable from a
        ' failure.
        Dim result As Integer = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT PY_OvertimeHours " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, -1)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_OvertimeHours"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_OvertimeHours"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads the SC_UseresLoginSMS_IsActive flag. Any error, missing row or NULL column leaves the
    ''' result False.
    ''' </summary>
    Public Function Get_SC_UseresLoginSMS_IsActive() As Boolean
        ' Boolean reads start from False, so the related feature is treated as off whenever the
        ' setting cannot be read.
        Dim result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT SC_UseresLoginSMS_IsActive " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' GetBooleanValue gets False as its default, consistent with the initial value.
            ' Whatever the column holds is converted by that helper, not by a cast here.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cm.ExecuteScalar, False)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SC_UseresLoginSMS_IsActive"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SC_UseresLoginSMS_IsActive"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads the BN_LoanRequestH_PreventDuplicateRecords flag. On failure it reports False, so the
    ''' duplicate check is reported as off when the database cannot be reached.
    ''' </summary>
    Public Function Get_BN_LoanRequestH_PreventDuplicateRecords() As Boolean
        Dim result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT BN_LoanRequestH_PreventDuplicateRecords " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' Same conversion as the other flag readers. Nothing (no row) and DBNull (NULL column)
            ' reach the helper unchanged, together with the False default.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cm.ExecuteScalar, False)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestH_PreventDuplicateRecords"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestH_PreventDuplicateRecords"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads the AC_IsSMSForCostAccountGroups flag for the current company, using the same False
    ''' fallback as the other Boolean readers.
    ''' </summary>
    Public Function Get_AC_IsSMSForCostAccountGroups() As Boolean
        Dim result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT AC_IsSMSForCostAccountGroups " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' The only company-specific input is the parameter set just above. Changing companies
            ' in PublicVariables between calls changes which row is read.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cm.ExecuteScalar, False)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_IsSMSForCostAccountGroups"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_IsSMSForCostAccountGroups"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads IsNotificationsActive for the current company. Since errors return False, a database
    ''' outage makes notifications appear disabled instead of raising an error.
    ''' </summary>
    Public Function Get_IsNotificationsActive() As Boolean
        Dim result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT IsNotificationsActive " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' The False default passed here must stay equal to the initial value so that a NULL
            ' column and a thrown exception give callers the same answer.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cm.ExecuteScalar, False)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsNotificationsActive"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsNotificationsActive"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads NotificationTimerInterval. Unlike the counters above, its fallback is 600 rather than
    ''' a sentinel, so callers always receive a usable positive number even when the read fails.
    ''' </summary>
    Public Function Get_NotificationTimerInterval() As Integer
        ' Example: with no GN_AppSetting row for the company, ExecuteScalar returns Nothing, 600
        ' is passed to the helper as its default, and on an exception this initial 600 is returned
        ' unchanged.
        Dim result As Integer = 600
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT NotificationTimerInterval " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' The literal 600 appears twice, here and in the initialisation. Changing the default
            ' means editing both so that failure and missing-row results stay the same.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 600)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_NotificationTimerInterval"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_NotificationTimerInterval"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads NotifyAgainAfterNMinute. Like the timer interval, it falls back to a working value,
    ''' 480, rather than a sentinel.
    ''' </summary>
    Public Function Get_NotifyAgainAfterNMinute() As Integer
        ' Example: a SqlException during Open leaves this 480 in place, and the method returns 480
        ' after recording the error in Err_.
        Dim result As Integer = 480
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT NotifyAgainAfterNMinute " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' 480 is repeated as the helper's default so that a missing row or NULL column yields
            ' the same 480 as an exception does.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 480)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_NotifyAgainAfterNMinute"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_NotifyAgainAfterNMinute"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads BN_LoanSponsor_MinimumBalance as a Decimal. A failed read returns 0, the same as a
    ''' stored zero minimum.
    ''' </summary>
    Public Function Get_BN_LoanSponsor_MinimumBalance() As Decimal
        ' Decimal is used for the balance, while the other numeric settings use Integer. The value
        ' still goes through GetNumericValue, shared with the Integer readers.
        Dim result As Decimal = 0
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT BN_LoanSponsor_MinimumBalance " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' The helper's result is assigned to a Decimal, and 0 is passed as its default. A
            ' missing row therefore reports a zero minimum balance.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(Cm.ExecuteScalar, 0)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanSponsor_MinimumBalance"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanSponsor_MinimumBalance"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Reads the BN_Account_SMS_Duration_IsActive flag for the current company. It follows the same
    ''' pattern and False fallback as the other Boolean readers in this class.
    ''' </summary>
    Public Function Get_BN_Account_SMS_Duration_IsActive() As Boolean
        Dim result As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlCommand

        Try
            Dim Str_Sql As String = ""
            Str_Sql += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Sql += "SELECT BN_Account_SMS_Duration_IsActive " & vbCrLf
            Str_Sql += "FROM GN_AppSetting A" & vbCrLf
            Str_Sql += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Sql += "" & vbCrLf

            Cn.Open()
            With Cm
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Sql
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            End With
            ' As in every reader here, the connection is closed in Finally whether this conversion
            ' succeeds or throws.
            result = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(Cm.ExecuteScalar, False)

        Catch ex As SqlException

            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_IsActive"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_SMS_Duration_IsActive"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        Return result
    End Function
#End Region

End Class
End Namespace
