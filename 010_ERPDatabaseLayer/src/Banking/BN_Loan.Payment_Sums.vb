Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common


Namespace Banking
    Partial Public Class BN_Loan

        ''' <summary>
        ''' Reads the PaidFDate column of the one BN_Loan row whose RowID equals RowID_ and returns
        ''' it as a string. Value starts as "" and stays "" if an exception is caught, so a caller
        ''' sees the same result for a failed query and an empty value unless it also checks
        ''' PublicVariables.Err_.
        ''' </summary>
        Public Function Get_PaidFDate(ByVal RowID_ As Long) As String
            Dim Value As String = ""
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                ' READ UNCOMMITTED lets the read go ahead without waiting on locks held by other
                ' sessions, so the value returned may come from a change that is later rolled
                ' back; each query below starts with the same prefix.
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT A.PaidFDate " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                ' CommandTimeout is in seconds, so 2000 lets a slow query run for about 33 minutes
                ' before ExecuteScalar throws.
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                ' RowID_ is sent as a parameter, not spliced into the text, and AddWithValue
                ' infers its SQL type from the Long argument, which maps to bigint.
                Command.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar gives the first column of the first row. It gives Nothing when no
                ' loan has this RowID and DBNull when PaidFDate is NULL, and either one is handed
                ' to Validating.GetStringValue with "" as its second argument.
                Value = Validating.GetStringValue(Command.ExecuteScalar(), "")
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    ' Err.Number and ex.ErrorCode are joined as text around a slash, so for
                    ' example 5 and -1 become "5/-1", which keeps both codes in one value.
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaidFDate"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaidFDate"
                End With
            Finally
                Command = Nothing
                ' Close runs only if Open succeeded; if Open threw, State is still Closed and
                ' nothing needs releasing. Closing hands the connection back to the SqlClient pool
                ' when pooling is on.
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Returns the Caption of the loan type linked to loan RowID_. Because of the LEFT JOIN, a
        ''' loan with no matching BN_Fix_LoanType row still yields one row with a NULL caption,
        ''' while a missing loan yields no row at all. Both cases reach GetStringValue with "" as
        ''' its second argument.
        ''' </summary>
        Public Function Get_BN_Fix_LoanType_Caption(ByVal RowID_ As Long) As String
            Dim Value As String = ""
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT FLT.Caption " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "LEFT JOIN BN_Fix_LoanType FLT ON A.BN_Fix_LoanType_ID = FLT.RowID" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@RowID", RowID_)
                Value = Validating.GetStringValue(Command.ExecuteScalar(), "")
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanType_Caption"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanType_Caption"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Returns the AC_AccountFloat_ID stored on the loan. Value starts at -1, and -1 is also
        ''' the second argument given to GetNumericValue. Convert.ToInt64 turns that numeric result
        ''' into a Long; if the conversion throws, the generic catch leaves -1 in place.
        ''' </summary>
        Public Function Get_AC_AccountFloat_ID(ByVal RowID_ As Long) As Long
            Dim Value As Long = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT A.AC_AccountFloat_ID " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@RowID", RowID_)
                Value = Convert.ToInt64(Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_AC_AccountFloat_ID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_AC_AccountFloat_ID"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Finds a loan by Transfer_LoanNo and returns its RowID, or the starting -1. The string
        ''' goes in through AddWithValue as an nvarchar parameter. With TOP(1) and no ORDER BY, when
        ''' several loans share the same number, the server's plan decides which RowID comes back.
        ''' </summary>
        Public Function Get_RowID_By_Transfer_LoanNo(ByVal Transfer_LoanNo_ As String) As Long
            Dim Value As Long = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT TOP(1) A.RowID " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.Transfer_LoanNo = @Transfer_LoanNo)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@Transfer_LoanNo", Transfer_LoanNo_)
                Value = Convert.ToInt64(Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_Transfer_LoanNo"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_Transfer_LoanNo"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Narrows the same lookup to loans matching both Transfer_LoanNo and PaidFDate. PaidFDate_
        ''' is sent as a string, so it matches only when it equals the stored value exactly, or when
        ''' SQL Server converts it to the column's type.
        ''' </summary>
        Public Function Get_RowID_By_Transfer_LoanNo_and_PaidFDate(ByVal Transfer_LoanNo_ As String, ByVal PaidFDate_ As String) As Long
            Dim Value As Long = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT TOP(1) A.RowID " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.Transfer_LoanNo = @Transfer_LoanNo)" & vbCrLf
                SQL &= "AND (A.PaidFDate = @PaidFDate)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                ' Both parameters go on the same command. Their names must match the @
                ' placeholders in the SQL text exactly; the order they are added in does not
                ' matter for named SqlClient parameters.
                With Command
                    .Parameters.AddWithValue("@Transfer_LoanNo", Transfer_LoanNo_)
                    .Parameters.AddWithValue("@PaidFDate", PaidFDate_)
                End With
                Value = Convert.ToInt64(Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_Transfer_LoanNo_and_PaidFDate"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_Transfer_LoanNo_and_PaidFDate"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Reads the IsTransfered flag of loan RowID_. Value is set to False before the Try, so a
        ''' caught exception returns False, and a missing loan or NULL flag reaches GetBooleanValue
        ''' with False as its second argument.
        ''' </summary>
        Public Function Get_IsTransfered(ByVal RowID_ As Long) As Boolean
            Dim Value As Boolean
            Value = False
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT A.IsTransfered " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@RowID", RowID_)
                Value = Validating.GetBooleanValue(Command.ExecuteScalar(), False)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_IsTransfered"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_IsTransfered"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Returns the PaymentCount column stored on the loan, not a count of payment rows. Value
        ''' starts at -1, so a caught exception returns -1 rather than 0.
        ''' </summary>
        Public Function Get_PaymentCount(ByVal RowID_ As Long) As Long
            Dim Value As Long = -1
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT A.PaymentCount " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@RowID", RowID_)
                ' Convert.ToInt64 turns GetNumericValue's result into the Long being returned; if
                ' that throws, the generic catch below leaves the starting -1.
                Value = Convert.ToInt64(Validating.GetNumericValue(Command.ExecuteScalar(), -1))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaymentCount"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaymentCount"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Returns the PaymentTot column stored on the loan as a Decimal. Value starts at 0, so a
        ''' caught exception returns 0.
        ''' </summary>
        Public Function Get_PaymentTot(ByVal RowID_ As Long) As Decimal
            Dim Value As Decimal
            Value = 0
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT A.PaymentTot " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@RowID", RowID_)
                Value = Validating.GetNumericValue(Command.ExecuteScalar(), -1)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaymentTot"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaymentTot"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function

        ''' <summary>
        ''' Counts BN_Loan rows of the current company plus any extra condition in Where_. COUNT(*)
        ''' always returns exactly one row, so when nothing matches the scalar is 0 rather than
        ''' Nothing, and Value starts at 0 for the exception path as well.
        ''' </summary>
        Public Function Get_COUNT(ByVal Where_ As String) As Integer
            Dim Value As Integer = 0
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT COUNT(*) " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Where_ is appended as raw SQL after the company filter, so it must be empty or
                ' start with a connector. For example, "AND (A.IsTransfered = 1)" makes the clause
                ' read (A.GN_Company_ID = @GN_Company_ID) AND (A.IsTransfered = 1). It is not
                ' parameterized, so any values inside it must already be written as SQL literals.
                SQL &= Where_ & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                ' The company filter reads PublicVariables.CurrentCompanyInfo_ at call time, so
                ' the current company must be set before this runs. Changing it between calls
                ' changes which loans are counted.
                Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Convert.ToInt32 narrows the count to Integer; a conversion failure is caught by
                ' the generic branch and leaves 0.
                Value = Convert.ToInt32(Validating.GetNumericValue(Command.ExecuteScalar(), 0))
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_COUNT"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_COUNT"
                End With
            Finally
                Command = Nothing
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
        ''' <summary>
        ''' Sums LoanTot over the same company-scoped rows as Get_COUNT, using the same kind of
        ''' Where_ fragment. SUM skips NULL LoanTot values, so 100, NULL and 50 give 150. SUM over
        ''' no rows, or over rows that are all NULL, returns a single NULL, which reaches
        ''' GetNumericValue with 0 as its second argument.
        ''' </summary>
        Public Function Get_SUM_LoanTot(ByVal Where_ As String) As Decimal
            Dim Value As Decimal
            Value = 0
            Dim Connection As New SqlConnection(PublicVariables.CnString)
            Dim Command As New SqlCommand
            Try
                Dim SQL As String = ""
                SQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL &= "SELECT SUM(A.LoanTot) " & vbCrLf
                SQL &= "FROM BN_Loan A" & vbCrLf
                SQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' As in Get_COUNT, the fragment follows the company condition directly, so it must
                ' begin with AND or OR. An empty string leaves only the company filter, which sums
                ' every loan of the company.
                SQL &= Where_ & vbCrLf
                SQL &= vbCrLf

                Connection.Open()
                Command.Connection = Connection
                Command.CommandTimeout = 2000
                Command.CommandType = CommandType.Text
                Command.CommandText = SQL

                Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                Value = Validating.GetNumericValue(Command.ExecuteScalar(), 0)
            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_LoanTot"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_SUM_LoanTot"
                End With
            Finally
                Command = Nothing
                ' As in every method here, the connection is closed in Finally, so it is released
                ' whether the query returned, failed in SQL, or failed elsewhere.
                If Connection.State = ConnectionState.Open Then Connection.Close()
            End Try

            Return Value
        End Function
    End Class
End Namespace
