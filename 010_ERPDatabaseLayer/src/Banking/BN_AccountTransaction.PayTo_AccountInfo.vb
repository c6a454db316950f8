Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace Banking

    Partial Public Class BN_AccountTransaction
#Region "Fields"

#End Region

        ''' <summary>
        ''' Lists the current company's type 21 transactions whose PayToFDate is still NULL. Each
        ''' row carries the account number, one owner's person name and the inserting user's name.
        ''' Where_ is applied to the outer alias Q, so it can reference only the selected output
        ''' columns (for example PayToBank or GN_Person_ID_N) and must be empty or start with AND.
        ''' </summary>
        Public Function Select_For_PayTo(ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            ' Each call opens its own connection from the shared CnString and closes it in
            ' Finally, so nothing is held between calls.
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try

                Dim s As String = ""
                s &= "SELECT A.RowID" & vbCrLf
                s &= ",BA.AccountNo" & vbCrLf
                s &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                s &= ",A.FDate" & vbCrLf
                s &= ",A.PayToFDate2" & vbCrLf
                s &= ",A.FTime" & vbCrLf
                s &= ",A.OutPrice" & vbCrLf
                s &= ",A.PayToBank" & vbCrLf
                s &= ",A.PayToBranch" & vbCrLf
                s &= ",A.PayToAccountNo" & vbCrLf
                s &= ",A.PayToPersonName" & vbCrLf
                s &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                s &= "FROM BN_AccountTransaction A " & vbCrLf
                s &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                ' The subquery picks a single owner row per account, so an account with several
                ' owners still yields one row per transaction rather than one per owner. With no
                ' ORDER BY, SQL Server decides which owner that is.
                s &= "LEFT JOIN BN_AccountOwner BAO ON BAO.RowID = (SELECT TOP 1 BAOW.RowID FROM BN_AccountOwner BAOW WHERE (BAOW.BN_Account_ID = BA.RowID) )" & vbCrLf
                ' Customer and person are reached only through that one owner, and every join is
                ' LEFT. A transaction whose account, owner, customer or person is missing
                ' therefore still appears, with NULL names.
                s &= "LEFT JOIN BN_Customer C ON BAO.BN_Customer_ID = C.RowID" & vbCrLf
                s &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                s &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                s &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                s &= "AND (A.BN_Fix_AccountTransactionType_ID = 21)" & vbCrLf
                ' Once a row's PayToFDate is filled in (Get_PayToFDate then returns a non-empty
                ' value), it drops out of this list.
                s &= "AND (A.PayToFDate IS NULL)" & vbCrLf
                s &= "" & vbCrLf

                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT * FROM " & vbCrLf
                str &= "(" & s & ")Q" & vbCrLf
                str &= "WHERE (1=1) " & vbCrLf
                str &= "" & Where_ & vbCrLf
                ' Ordering is done on the outer query because the derived table Q cannot carry an
                ' ORDER BY of its own; rows come oldest RowID first.
                str &= "ORDER BY RowID ASC" & vbCrLf
                str &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str

                ' The company id is read from the shared CurrentCompanyInfo_ at call time, so
                ' results follow whichever company is current then.
                cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                da.SelectCommand = cm
                da.Fill(ds)

            Catch ex As SqlException
                ' Errors are recorded in the shared PublicVariables.Err_ and swallowed, leaving
                ' the empty DataTable below as the only return value.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_For_PayTo"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_For_PayTo"

            Finally
                ' Disposing the command and adapter does not close cn; the explicit Close that
                ' follows does that, and only if Open succeeded.
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            ' A failed Fill leaves the DataSet without tables. Returning an empty DataTable lets
            ' callers read Rows.Count without a null check.
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function


        ''' <summary>
        ''' Lists each distinct TR_BankAccount id referenced by the company's transactions, with its
        ''' RowName, using the same two-level filter as Select_TR_BankAccountPOS_ID. TableName_Where
        ''' goes inside over A and BA; Where_ goes on Q over TR_BankAccount_ID and
        ''' TR_BankAccount_ID_N.
        ''' </summary>
        Public Function Select_TR_BankAccount_ID(ByVal TableName_Where As String, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try
                Dim s As String = ""
                s &= "SELECT DISTINCT A.TR_BankAccount_ID" & vbCrLf
                s &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
                s &= "FROM BN_AccountTransaction A " & vbCrLf
                ' Alias BA here is TR_BankAccount, whereas the other queries in this file use BA
                ' for BN_Account. A TableName_Where written for another method may therefore
                ' address a different table.
                s &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
                s &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' NULL ids are excluded so DISTINCT does not produce a row with an empty id.
                s &= "AND (A.TR_BankAccount_ID IS NOT NULL)" & vbCrLf
                s &= "" & TableName_Where & vbCrLf
                s &= "" & vbCrLf

                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT * FROM " & vbCrLf
                str &= "(" & s & ")Q" & vbCrLf
                str &= "WHERE (1=1) " & vbCrLf
                str &= "" & Where_ & vbCrLf
                str &= " " & vbCrLf
                str &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str

                cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


                da.SelectCommand = cm
                da.Fill(ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_TR_BankAccount_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_TR_BankAccount_ID"

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Returns up to ten of one account's transactions in the current company that have InPrice
        ''' = 0, newest first by SortIndex then RowID. IsActive_ can optionally restrict the rows to
        ''' active or inactive ones.
        ''' </summary>
        Public Function Select_One_Account_Last_10_Transactions(ByVal IsActive_ As Enums.IsActive _
                                                                , ByVal BN_Account_ID_ As Int64 _
                                                                , ByVal Where_ As String) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand

            Try
                Dim WHR As String = ""
                ' Enums.IsActive.All, and any value not listed, leaves WHR empty, so no IsActive
                ' condition is added.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WHR = ""
                    Case Enums.IsActive.Yes
                        WHR = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        WHR = "and (A.IsActive=0)"
                End Select


                Dim s As String = ""
                s &= "SELECT TOP(10) A.*" & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                s &= "AND (A.InPrice = 0)" & vbCrLf
                s &= "AND (A.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                s &= "" & WHR & vbCrLf
                ' TOP(10) keeps the ten rows with the highest SortIndex (RowID breaks ties) before
                ' Where_ is applied, so Where_ can only shrink that set and never reaches older
                ' rows. Example: if the newest ten rows all fail Where_, the result is empty even
                ' when older matching rows exist.
                s &= "ORDER BY A.SortIndex DESC , A.RowID DESC" & vbCrLf

                Dim str As String = ""
                str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                str &= "SELECT * FROM " & vbCrLf
                str &= "(" & s & ")Q" & vbCrLf
                str &= "WHERE (1=1) " & vbCrLf
                str &= "" & Where_ & vbCrLf
                ' The inner ORDER BY only decides which ten rows TOP keeps; this outer ORDER BY is
                ' what fixes the order of the returned rows.
                str &= "ORDER BY SortIndex DESC, RowID DESC" & vbCrLf
                str &= "" & vbCrLf


                ' Parameters are added after CommandText is set, but before Fill runs, which is
                ' the only point where they must be present.
                cn.Open()
                cm.Connection = cn
                cm.CommandType = CommandType.Text
                cm.CommandText = str

                With cm
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@BN_Account_ID", BN_Account_ID_)
                End With


                da.SelectCommand = cm
                da.Fill(ds)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Select_All"

            Finally
                cm.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)
        End Function
        ''' <summary>
        ''' Reads one transaction's PayToFDate by RowID. It returns "" when the column is NULL, when
        ''' no row has that RowID, and after a failure, since ORet keeps its initial "".
        ''' </summary>
        Public Function Get_PayToFDate(ByVal RowID_ As Int64) As String
            Dim ORet As String = ""
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT A.PayToFDate " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                ' RowID alone identifies the row; these single-value getters do not filter by
                ' GN_Company_ID as the list queries do.
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetStringValue(cm.ExecuteScalar, "")


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_PayToFDate"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_PayToFDate"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function


        ''' <summary>
        ''' Returns the row's BN_Account_ID, or -1 when the row is missing, the column is NULL or
        ''' the query fails.
        ''' </summary>
        Public Function Get_BN_Account_ID(ByVal RowID_ As Int64) As Int64
            Dim ORet As Int64 = -1
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT A.BN_Account_ID " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetNumericValue(cm.ExecuteScalar, -1)


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Account_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Account_ID"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function

        ''' <summary>
        ''' Returns the row's BN_Loan_ID, with -1 standing for none. CanDelete treats any other
        ''' value as a row produced from the loan section, so the -1 fallback must stay in step with
        ''' that check.
        ''' </summary>
        Public Function Get_BN_Loan_ID(ByVal RowID_ As Int64) As Int64
            Dim ORet As Int64 = -1
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT A.BN_Loan_ID " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetNumericValue(cm.ExecuteScalar, -1)


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Loan_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Loan_ID"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function

        ''' <summary>
        ''' Looks up the account number through BN_Account. Because of the LEFT JOIN, a transaction
        ''' whose account has no match gives NULL, which comes back as "", the same as a missing
        ''' transaction.
        ''' </summary>
        Public Function Get_AccountNo(ByVal RowID_ As Int64) As String
            Dim ORet As String = ""
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT BA.AccountNo " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetStringValue(cm.ExecuteScalar, "")


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_AccountNo"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_AccountNo"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function
        ''' <summary>
        ''' Returns the row's FDate as text. CanDelete compares it with Get_ServerFDate as strings,
        ''' so both must use the same format for the same-day check to match.
        ''' </summary>
        Public Function Get_FDate(ByVal RowID_ As Int64) As String
            Dim ORet As String = ""
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT A.FDate " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetStringValue(cm.ExecuteScalar, "")


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_FDate"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_FDate"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function
        ''' <summary>
        ''' Returns BN_Fix_AccountType1_ID of the account the transaction belongs to, reached
        ''' through the LEFT JOIN to BN_Account. The result is -1 when the transaction, its account
        ''' or the value is absent, or when the query fails.
        ''' </summary>
        Public Function Get_BN_Fix_AccountType1_ID(ByVal RowID_ As Int64) As Int64
            Dim ORet As Int64 = -1
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cm As New SqlCommand
            Try

                Dim s As String = ""
                s &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                s &= "SELECT BA.BN_Fix_AccountType1_ID " & vbCrLf
                s &= "FROM BN_AccountTransaction A" & vbCrLf
                s &= "LEFT JOIN BN_Account BA ON A.BN_Account_ID = BA.RowID" & vbCrLf
                s &= "WHERE (A.RowID = @RowID)" & vbCrLf
                s &= "" & vbCrLf

                cn.Open()
                cm.Connection = cn
                cm.CommandTimeout = 2000
                cm.CommandType = CommandType.Text
                cm.CommandText = s
                cm.Parameters.AddWithValue("@RowID", RowID_)

                ORet = Validating.GetNumericValue(cm.ExecuteScalar, -1)


            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountType1_ID"

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = "ERP_DatabaseLayer.Banking.BN_AccountTransaction.Get_BN_Fix_AccountType1_ID"

            Finally
                cm = Nothing
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ORet
        End Function
    End Class

End Namespace
