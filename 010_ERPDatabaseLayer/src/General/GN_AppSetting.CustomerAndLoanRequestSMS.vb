' Reads single per-company settings from the GN_AppSetting table. The settings cover SMS switches
' and texts, item-code values and a sponsorship total. Every method follows the same path: it
' opens its own connection, runs a one-column SELECT at READ UNCOMMITTED that is filtered by the
' current company's RowID, and turns the scalar result into a typed value through a Validating
' helper. Failures are not thrown to the caller; they are written into the shared
' PublicVariables.Err_ object, and the method returns its initial value. The methods share no
' state of their own, so they can be called in any order, but PublicVariables.CnString and
' CurrentCompanyInfo_ must already be set.
Option Strict On
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common

Namespace General
    Partial Public Class GN_AppSetting

#Region "Class Members"


#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns the new-customer SMS text for the current company. The result comes from one
        ''' scalar query. If the query fails, the method still returns the empty string it started
        ''' with, so only PublicVariables.Err_ shows whether "" means an empty setting or an error.
        ''' </summary>
        Public Function Get_BN_NewCustomerSMS_Text() As String
            Dim ReturnValue As String = ""
            ' A new connection is built from the global connection string on every call, so a
            ' change to CnString takes effect on the next call.
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                ' READ UNCOMMITTED takes no shared locks for this read. The query does not wait on
                ' writers, but it can see a setting that another transaction has changed and not
                ' yet committed, or will later roll back.
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_NewCustomerSMS_Text " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                ' ExecuteScalar keeps only the first column of the first row. If a company has
                ' more than one settings row, the row used is whichever the server returns first,
                ' because the query has no ORDER BY.
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                ' Open is inside the Try, so a connection failure is recorded in Err_ like any
                ' other error. In that case the Finally check sees a closed state and skips Close.
                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    ' CommandTimeout is counted in seconds, so this read may run for up to 2000
                    ' seconds before it is abandoned.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    ' AddWithValue takes the SQL parameter type from the runtime type of RowID.
                    ' The company is read at call time, so switching CurrentCompanyInfo_ changes
                    ' what later calls return.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' ExecuteScalar gives Nothing when no row matches and DBNull when the column
                    ' is NULL. Both cases reach GetStringValue along with the "" passed as its
                    ' second argument.
                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                ' A SqlException is recorded rather than rethrown. ErrNumber joins the VB
                ' Err.Number and the exception's ErrorCode with a slash, so this branch stores two
                ' numbers where the general branch stores one.
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_NewCustomerSMS_Text"
                End With
            Catch ex As Exception
                ' Visual Basic fills the Err object when a Catch block is entered, which is why
                ' Err.Description and Err.Number hold this exception's details. A success never
                ' clears Err_, so the last failure recorded stays there until the next one
                ' overwrites it.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_NewCustomerSMS_Text"
                End With
            Finally
                ' Setting Cmd to Nothing only drops the local reference. Closing the connection on
                ' the next line is what releases the connection, and under default ADO.NET pooling
                ' Close returns it to the pool.
                Cmd = Nothing
                ' Close runs only when Open succeeded, so the Finally block does not act on a
                ' connection that never opened.
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the field-value-change-history switch for the current company. It returns False
        ''' when the query fails, as well as in any case where the helper falls back to its default.
        ''' </summary>
        Public Function Get_SC_FieldValueChangeHistory_IsActive() As Boolean
            Dim ReturnValue As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT SC_FieldValueChangeHistory_IsActive " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' Both an unmatched company, which gives Nothing, and a NULL column, which
                    ' gives DBNull, reach GetBooleanValue with False as the default argument.
                    ReturnValue = Validating.GetBooleanValue(.ExecuteScalar, False)
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' A caller that parses ErrNumber must expect the form "number/number" from
                    ' this branch and a single number from the general branch below.
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SC_FieldValueChangeHistory_IsActive"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SC_FieldValueChangeHistory_IsActive"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the loan-request SMS switch. The matching text is fetched separately by
        ''' Get_BN_LoanRequestSMS_Text on its own connection, so a caller that needs both pays for
        ''' two queries. Under READ UNCOMMITTED, the two reads can see different states if the
        ''' settings row changes between them.
        ''' </summary>
        Public Function Get_BN_IsSMSForLoanRequest() As Boolean
            Dim ReturnValue As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_IsSMSForLoanRequest " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' The flag comes back as False both when it is off and when the read failed;
                    ' only Err_ tells these apart.
                    ReturnValue = Validating.GetBooleanValue(.ExecuteScalar, False)
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForLoanRequest"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForLoanRequest"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the loan-request SMS text as stored. The method does not check it against the
        ''' loan-request switch, so a non-empty text can be returned while that switch is False.
        ''' </summary>
        Public Function Get_BN_LoanRequestSMS_Text() As String
            Dim ReturnValue As String = ""
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_LoanRequestSMS_Text " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' The stored text is passed through unchanged apart from the string
                    ' conversion. Any placeholders in it are left for the caller to fill.
                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestSMS_Text"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestSMS_Text"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the loan-request-revision SMS switch for the current company. It works the same
        ''' way as the other Boolean getters, with False as both its starting value and its default.
        ''' </summary>
        Public Function Get_BN_IsSMSForLoanRequestRevision() As Boolean
            Dim ReturnValue As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_IsSMSForLoanRequestRevision " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' If the column holds a non-Boolean value, the conversion is left entirely to
                    ' GetBooleanValue. The Option Strict setting only requires its result to be
                    ' assignable to Boolean.
                    ReturnValue = Validating.GetBooleanValue(.ExecuteScalar, False)
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForLoanRequestRevision"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForLoanRequestRevision"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the loan-request-revision SMS text. It is an independent query with its own
        ''' connection and error handling, separate from the revision switch above.
        ''' </summary>
        Public Function Get_BN_LoanRequestRevisionSMS_Text() As String
            Dim ReturnValue As String = ""
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_LoanRequestRevisionSMS_Text " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    ' The routine name recorded here is a fixed string. Renaming the method
                    ' without updating it would make Err_ point to the old name.
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestRevisionSMS_Text"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanRequestRevisionSMS_Text"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the birth-date SMS switch for the current company. It returns False when the query
        ''' fails or when no value comes back.
        ''' </summary>
        Public Function Get_BN_IsSMSForBirthDate() As Boolean
            Dim ReturnValue As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_IsSMSForBirthDate " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' This call receives the same False default as the other switch getters, so a
                    ' missing settings row reads as "switched off".
                    ReturnValue = Validating.GetBooleanValue(.ExecuteScalar, False)
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForBirthDate"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForBirthDate"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the birth-date SMS text. Like the other text getters, it starts at "" and returns
        ''' "" when an error is recorded.
        ''' </summary>
        Public Function Get_BN_BirthDateSMS_Text() As String
            Dim ReturnValue As String = ""
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_BirthDateSMS_Text " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' NULL and no-row results both reach GetStringValue with "" as the default
                    ' argument.
                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_BirthDateSMS_Text"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_BirthDateSMS_Text"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the stored last item code as a string. Nothing here locks or advances the value,
        ''' so two callers reading at the same moment receive the same string. Any update to it
        ''' happens outside this method.
        ''' </summary>
        Public Function Get_SK_Last_ItemCode() As String
            Dim ReturnValue As String = ""
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT SK_Last_ItemCode " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' The value is returned as text, and no numeric parsing is done here. A caller
                    ' that builds the next code from it must do that parsing itself.
                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_Last_ItemCode"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_Last_ItemCode"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the item-code prefix for the current company. It returns "" when the column is
        ''' NULL (subject to the helper's handling of its default), when no row matches, or when an
        ''' error is recorded.
        ''' </summary>
        Public Function Get_SK_ItemCodePrefix() As String
            Dim ReturnValue As String = ""
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT SK_ItemCodePrefix " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ReturnValue = Validating.GetStringValue(.ExecuteScalar, "")
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    ' This method records ClassFullName_ as the routine in both catch branches,
                    ' where the other methods record their own full method path.
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return ReturnValue
        End Function

        ''' <summary>
        ''' Reads the sponsorship maximum total as a Decimal. It starts at 0, so a failed query and
        ''' a stored zero look the same to the caller unless Err_ is checked.
        ''' </summary>
        Public Function Get_BN_Sponsorship_Maximum_Tot() As Decimal
            Dim ReturnValue As Decimal = 0
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmd As New SqlCommand
            Try
                Dim Sql As String = ""
                Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                Sql &= "SELECT BN_Sponsorship_Maximum_Tot " & vbNewLine
                Sql &= "FROM GN_AppSetting A" & vbNewLine
                Sql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                Sql &= "" & vbNewLine

                Cnn.Open()
                With Cmd
                    .Connection = Cnn
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = Sql
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                    ' GetNumericValue receives 0 as its default argument. Option Strict On
                    ' requires its result to be assignable to Decimal without a narrowing
                    ' conversion.
                    ReturnValue = Validating.GetNumericValue(.ExecuteScalar, 0)
                End With
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Sponsorship_Maximum_Tot"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Sponsorship_Maximum_Tot"
                End With
            Finally
                Cmd = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            ' On any recorded error this returns 0, the initial value, because the assignment from
            ' ExecuteScalar never ran.
            Return ReturnValue
        End Function
#End Region

    End Class
End Namespace
