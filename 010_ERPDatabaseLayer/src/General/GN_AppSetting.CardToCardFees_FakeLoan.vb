' Reads company-specific settings from the GN_AppSetting table, one column per method. Each getter
' runs the same steps. It opens its own SqlConnection from PublicVariables.CnString and runs a
' single-column SELECT, filtered by the current company's RowID, under READ UNCOMMITTED. It
' converts the scalar result through the Validating helpers and closes the connection in Finally.
' Errors are never rethrown: they are copied into the shared PublicVariables.Err_ object, and the
' method returns its initial default of zero or False. Callers must therefore inspect Err_ to tell
' a failed read from a stored zero, and these methods never reset Err_ after a successful read.
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace General
    Partial Public Class GN_AppSetting


        ''' <summary>
        ''' Returns the company's fee percentage for stamps and inquiries. The result is
        ''' Decimal.Zero if the query fails; the failure is recorded in PublicVariables.Err_ and not
        ''' thrown. Every later getter in this class follows the same steps, so a change to the
        ''' shared steps here should be repeated in each of them.
        ''' </summary>
        Public Function Get_BN_FeeStampsAndInquiriesPercent() As Decimal
            ' Stays at its default unless the scalar conversion below completes, so every caught
            ' error path returns this value.
            Dim v As Decimal = Decimal.Zero
            ' A new connection is made on every call, so reading several settings costs one open
            ' and one round trip per getter.
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                ' Dirty reads are allowed so this lookup does not wait on locks held by writers.
                ' The price is that an uncommitted, later rolled-back value can be returned. The
                ' SET statement applies to the session of this connection only.
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FeeStampsAndInquiriesPercent " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                ' The filter is the only thing tying the row to a company. If the table ever held
                ' more than one row for a company, ExecuteScalar would take the first column of
                ' whichever row came first. With no matching row it yields Nothing, which is then
                ' left to the Validating conversion.
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                ' Appends only a line break; it adds nothing to the query text.
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                ' The timeout is in seconds, so a blocked or slow server can hold the caller for a
                ' long time before the SqlException branch runs.
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                ' AddWithValue infers the parameter's SQL type from the .NET type of RowID. The
                ' value therefore reflects whichever company is current at the moment of the call.
                ' The scalar read next is passed to GetNumericValue with Decimal.Zero as the
                ' fallback argument.
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                ' SQL Server errors, including failures to open the connection and timeouts, land
                ' here and are stored on the shared error object instead of being raised.
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    ' Combines the VB Err number set from the caught exception with the
                    ' exception's HRESULT. This produces a text of the form "number/code".
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                ' Any other exception, such as a failed conversion of the scalar, is recorded
                ' here. Err.Description reflects that caught exception.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                ' Only drops the reference; the command is not disposed here.
                Cmm = Nothing
                ' The check skips Close when Open itself failed. It still releases the connection
                ' when the query or the conversion threw after opening.
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            ' Either the converted setting or the untouched default; the two cases look the same
            ' to a caller that ignores Err_.
            Return v
        End Function
        ''' <summary>
        ''' Returns the lower bound stored for the stamps-and-inquiries fee, or Decimal.Zero on any
        ''' error. The bound is only read here and never compared with the percent or maximum
        ''' values.
        ''' </summary>
        Public Function Get_BN_FeeStampsAndInquiriesMinimum() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The column name is the only part of the query that differs from the other
                ' getters.
                SQL &= "SELECT BN_FeeStampsAndInquiriesMinimum " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the upper bound stored for the stamps-and-inquiries fee. Like the other getters,
        ''' it gives Decimal.Zero when the query fails, so a zero maximum may mean either a stored
        ''' zero or an error in Err_.
        ''' </summary>
        Public Function Get_BN_FeeStampsAndInquiriesMaximum() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FeeStampsAndInquiriesMaximum " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function

        ''' <summary>
        ''' Returns the base price setting for card-to-card fees for the current company, read with
        ''' the same single-scalar pattern and the same zero-on-error result.
        ''' </summary>
        Public Function Get_BN_FeeCardToCardBasePrice() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' Only this column name separates this query from the price, minimum and maximum
                ' variants that follow.
                SQL &= "SELECT BN_FeeCardToCardBasePrice " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the card-to-card fee price setting. Nothing here relates it to the base price or
        ''' to the minimum and maximum getters; any such rule is up to the caller.
        ''' </summary>
        Public Function Get_BN_FeeCardToCardPrice() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FeeCardToCardPrice " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the minimum card-to-card fee price setting, or Decimal.Zero if the read fails
        ''' and the error is recorded in PublicVariables.Err_.
        ''' </summary>
        Public Function Get_BN_FeeCardToCardPriceMinimum() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FeeCardToCardPriceMinimum " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the maximum card-to-card fee price setting. A failed read gives zero, which a
        ''' caller applying it as a cap would treat as a real limit unless it checks Err_ first.
        ''' </summary>
        Public Function Get_BN_FeeCardToCardPriceMaximum() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FeeCardToCardPriceMaximum " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function

        ''' <summary>
        ''' Returns the default payment count as an Integer. The column is read through
        ''' GetNumericValue as a Decimal and then narrowed with CType, which rounds half to even.
        ''' For example, 2.5 becomes 2 and 3.5 becomes 4. A value outside the Integer range throws
        ''' an overflow that the general Catch records, leaving 0.
        ''' </summary>
        Public Function Get_BN_FakeLoanDefaultPaymentCount() As Integer
            ' Integer default matching the narrowed result; returned unchanged on any error.
            Dim v As Integer = 0
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FakeLoanDefaultPaymentCount " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                ' Same company filter as the Decimal getters; only the final conversion differs
                ' for this method.
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = CType(Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero), Integer)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the default wage percentage setting as a Decimal, with no rounding. It returns
        ''' zero if the query or the conversion fails.
        ''' </summary>
        Public Function Get_BN_FakeLoanDefaultWagePercent() As Decimal
            Dim v As Decimal = Decimal.Zero
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                SQL &= "SELECT BN_FakeLoanDefaultWagePercent " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetNumericValue(Cmm.ExecuteScalar(), Decimal.Zero)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function

        ''' <summary>
        ''' Returns the flag read from BN_IsLimitReportAccountTransactionToCurrentFinancialPeriod.
        ''' The scalar goes to GetBooleanValue with False as the fallback argument, so an error
        ''' yields False, the same as a stored false.
        ''' </summary>
        Public Function Get_BN_IsLimitReportAccountTransactionToCurrentFinancialPeriod() As Boolean
            ' False is both the starting value and the result on every caught error.
            Dim v As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' A bit column comes back from ExecuteScalar as a Boolean, or as Nothing when no
                ' row matches.
                SQL &= "SELECT BN_IsLimitReportAccountTransactionToCurrentFinancialPeriod " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetBooleanValue(Cmm.ExecuteScalar(), False)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                ' Same cleanup as the numeric getters; the connection is closed only if it reached
                ' the Open state.
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            Return v
        End Function
        ''' <summary>
        ''' Returns the flag read from BN_IsErrOnNegativeAccountTransaction, using the same Boolean
        ''' conversion and False default as the method above. On a read failure the result is
        ''' indistinguishable from a stored false unless Err_ is checked.
        ''' </summary>
        Public Function Get_BN_IsErrOnNegativeAccountTransaction() As Boolean
            Dim v As Boolean = False
            Dim Cnn As New SqlConnection(PublicVariables.CnString)
            Dim Cmm As New SqlCommand
            Try
                '================================================================
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                ' The flag column is the only part of this query that differs from the previous
                ' Boolean getter.
                SQL &= "SELECT BN_IsErrOnNegativeAccountTransaction " & vbNewLine
                SQL &= "FROM GN_AppSetting A" & vbNewLine
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                SQL &= "" & vbNewLine
                '================================================================
                Cnn.Open()
                Cmm.Connection = Cnn
                Cmm.CommandTimeout = 2000
                Cmm.CommandType = CommandType.Text
                Cmm.CommandText = SQL
                Cmm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                '================================================================
                v = Validating.GetBooleanValue(Cmm.ExecuteScalar(), False)
            Catch Exp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp.Message
                    .ErrNumber = Err.Number & "/" & Exp.ErrorCode
                    .ErrRutine = ClassFullName_
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_
                End With
            Finally
                Cmm = Nothing
                ' Runs on success and on both error paths, so no connection opened by this method
                ' is left open when it returns.
                If Cnn.State = ConnectionState.Open Then Cnn.Close()
            End Try
            ' The stored flag on success, otherwise False, with the failure details left in
            ' PublicVariables.Err_.
            Return v
        End Function
    End Class
End Namespace
