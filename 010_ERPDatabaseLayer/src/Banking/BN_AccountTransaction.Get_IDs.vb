' Reads single values from the BN_AccountTransaction table, and in one case from its joined
' account type, given a row key or a link column. Every function follows the same path. It opens
' its own SqlConnection from CnString and runs one parameterized text query under READ
' UNCOMMITTED. It passes the ExecuteScalar result through a Validating helper, then closes the
' connection in Finally. Nothing is thrown to the caller: failures are written into Err_ and the
' function returns its initial value. That means a failed query and a missing row can look the
' same from the return value alone. The functions share no state of their own and need no call
' order.
Imports System.Data.SqlClient
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaBase
Imports ERP_Common.PublicVariables


Namespace Banking
    Partial Public Class BN_AccountTransaction

#Region "Fields"

        ''' <summary>
        ''' Walks from the transaction to its account and then to that account's BN_Fix_AccountType1
        ''' row to read Caption. Because both joins are LEFT JOINs, an existing transaction whose
        ''' account or type link is missing still yields one row, with a NULL Caption. A RowID that
        ''' does not exist yields no row at all. ExecuteScalar gives DBNull in the first case and
        ''' Nothing in the second, and GetStringValue receives whichever it is.
        ''' </summary>
        Public Function Get_BN_Fix_AccountType1_Caption(ByVal RowID_ As Int64) As String
            Dim RetVal As String = ""
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                ' The session is switched to READ UNCOMMITTED in the same batch before the SELECT.
                ' The read therefore does not wait on other transactions' locks and may return
                ' values those transactions have not committed yet.
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT FAT1.Caption " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                strCmd &= "LEFT JOIN BN_Fix_AccountType1 FAT1 ON BA.BN_Fix_AccountType1_ID = FAT1.RowID" & vbCrLf
                strCmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                ' CommandTimeout is in seconds, so a blocked or slow query may wait up to 2000
                ' seconds before the SqlException handler runs.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                ' AddWithValue infers the parameter type from the Int64 argument, so @RowID is
                ' sent as bigint.
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns only the first column of the first row. Any further rows
                ' the query produces are ignored.
                RetVal = Validating.GetStringValue(cmd.ExecuteScalar(), "")
            Catch ex As SqlException
                ' Err.Number is read from the VB Err object, which the runtime fills from the
                ' caught exception. ErrorCode is the exception's HRESULT, so ErrNumber ends up in
                ' the form "number/HRESULT".
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountType1_Caption"
            Catch ex As Exception
                ' Non-SQL failures, such as a conversion that cannot complete, land here. Only
                ' Err's description and number are kept, and RetVal keeps the value it was
                ' declared with.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountType1_Caption"
            Finally
                ' If Open itself failed, State is not Open and Close is skipped. Setting cmd to
                ' Nothing only drops this method's reference to the command.
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Returns the transaction's BN_Fix_AccountTransactionType_ID as an Integer, or -1 when the
        ''' query fails.
        ''' </summary>
        Public Function Get_BN_Fix_AccountTransactionType_ID(ByVal RowID_ As Int64) As Integer
            Dim RetVal As Integer = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.BN_Fix_AccountTransactionType_ID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' CInt throws if the stored value does not fit an Integer. That exception goes to
                ' the general Catch, and -1 is returned.
                RetVal = CInt(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountTransactionType_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountTransactionType_ID"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Reads TR_ChequePayD_ID from the transaction row. It returns -1 if the query or the
        ''' conversion fails. It uses the same -1 argument to GetNumericValue as the other Int64
        ''' readers.
        ''' </summary>
        Public Function Get_TR_ChequePayD_ID(ByVal RowID_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.TR_ChequePayD_ID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                ' CLng converts the helper's result to Int64. For example, a stored 4711 comes
                ' back as 4711. A failure before this assignment leaves RetVal at -1.
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_TR_ChequePayD_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_TR_ChequePayD_ID"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Reads BN_AccountTransaction_ID_PayToWage1 from the given transaction row. The column
        ''' holds the key of another BN_AccountTransaction row, and the function returns that key
        ''' unchanged.
        ''' </summary>
        Public Function Get_BN_AccountTransaction_ID_PayToWage1(ByVal RowID_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.BN_AccountTransaction_ID_PayToWage1 " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_AccountTransaction_ID_PayToWage1"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_AccountTransaction_ID_PayToWage1"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Reads BN_AccountBookPage_ID from the given transaction row. The layout is identical to
        ''' the other single-column readers, so a change to the connection or error handling here
        ''' usually belongs in all of them.
        ''' </summary>
        Public Function Get_BN_AccountBookPage_ID(ByVal RowID_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.BN_AccountBookPage_ID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@RowID", RowID_)
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_AccountBookPage_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_AccountBookPage_ID"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Searches by BN_Loan_ID instead of by RowID. Several transactions can carry the same
        ''' loan, and the query has no ORDER BY. In that case which RowID ExecuteScalar returns is
        ''' left to the server's row order.
        ''' </summary>
        Public Function Get_RowID_By_BN_Loan_ID(ByVal BN_Loan_ID_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.RowID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                ' No other filter is applied, so this returns a row of any transaction type linked
                ' to the loan. Get_RowID_By_BN_Loan_ID_2 adds a type filter to narrow the search.
                strCmd &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_Loan_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_Loan_ID"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Like Get_RowID_By_BN_Loan_ID, but it only matches rows whose transaction type equals
        ''' Enums.BN_Fix_AccountTransactionType.BN_Loan_Loan. Other transactions on the same loan
        ''' are not returned.
        ''' </summary>
        Public Function Get_RowID_By_BN_Loan_ID_2(ByVal BN_Loan_ID_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.RowID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                strCmd &= "WHERE (A.BN_Loan_ID = @BN_Loan_ID)" & vbCrLf
                strCmd &= "AND (A.BN_Fix_AccountTransactionType_ID = @BN_Fix_AccountTransactionType_ID)" & vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                With cmd
                    .Parameters.AddWithValue("@BN_Loan_ID", BN_Loan_ID_)
                    ' The enum member is passed directly as the parameter value, so the comparison
                    ' uses its underlying numeric value rather than its name.
                    .Parameters.AddWithValue("@BN_Fix_AccountTransactionType_ID", Enums.BN_Fix_AccountTransactionType.BN_Loan_Loan)
                End With
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_Loan_ID_2"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_Loan_ID_2"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

        ''' <summary>
        ''' Finds the transaction that was created on the destination side of a source transaction.
        ''' For example, suppose source row 500 has BN_Account_ID_Destination = 12. Then the result
        ''' is the RowID of a row with BN_Account_ID = 12 and BN_AccountTransaction_ID_Source = 500.
        ''' </summary>
        Public Function Get_RowID_By_BN_AccountTransaction_ID_Source(ByVal BN_AccountTransaction_ID_Source_ As Int64) As Int64
            Dim RetVal As Int64 = -1
            Dim cn_ As New SqlConnection(CnString)
            Dim cmd As New SqlCommand
            Try
                Dim strCmd As String = ""
                strCmd &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strCmd &= "SELECT A.RowID " & vbCrLf
                strCmd &= "FROM BN_AccountTransaction A" & vbCrLf
                ' The subquery reads the destination account from the source row itself. If the
                ' source row does not exist, or its BN_Account_ID_Destination is NULL, the
                ' subquery yields NULL. The equality is then never true, no row matches, and the
                ' default result is returned.
                strCmd &= "WHERE (A.BN_Account_ID = (SELECT BAT.BN_Account_ID_Destination FROM BN_AccountTransaction BAT WHERE (BAT.RowID = @BN_AccountTransaction_ID_Source) ))" & vbCrLf
                ' Both conditions must hold. A row that names 500 as its source but sits on a
                ' different account than the source's destination is not returned.
                strCmd &= "AND (A.BN_AccountTransaction_ID_Source = @BN_AccountTransaction_ID_Source)" & vbCrLf
                strCmd &= vbCrLf
                cn_.Open()
                cmd.Connection = cn_
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                cmd.Parameters.AddWithValue("@BN_AccountTransaction_ID_Source", BN_AccountTransaction_ID_Source_)
                ' The single parameter is used twice in the query: once inside the subquery and
                ' once in the outer filter. It therefore needs to be added only once.
                RetVal = CLng(Validating.GetNumericValue(cmd.ExecuteScalar(), -1))
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_AccountTransaction_ID_Source"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = CStr(Err.Number)
                Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_RowID_By_BN_AccountTransaction_ID_Source"
            Finally
                cmd = Nothing
                If cn_.State = Data.ConnectionState.Open Then cn_.Close()
            End Try

            Return RetVal

        End Function

#End Region


    End Class
End Namespace
