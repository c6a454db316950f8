Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Banking
    Partial Public Class BN_Loan

        ''' <summary>
        ''' Sets IsTransfered for loan RowID_ through the caller's Me.Connection_ and
        ''' Me.Transaction_. The connection must already be open, and the change commits or rolls
        ''' back with that transaction. SQL_Builder.Build_Update_Command receives parallel arrays of
        ''' columns and values plus the WHERE text. The method returns True only when at least one
        ''' row changed, so an unknown RowID_ gives False with no error recorded.
        ''' </summary>
        Public Function Update_IsTransfered(ByVal RowID_ As Int64, ByVal IsTransfered_ As Boolean) As Boolean
            Dim returnValue As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try
                cmd = SQL_Builder.Build_Update_Command(TableName_, _
                            New Object() _
                            { _
                            IsTransfered _
                            }, _
                         New Object() _
                         { _
                            IsTransfered_ _
                         }, _
                         "(RowID = @RowID)")

                ' Nothing in these update methods opens, commits or closes the connection. That
                ' stays with whoever set Connection_ and Transaction_.
                cmd.Connection = Me.Connection_
                cmd.Transaction = Me.Transaction_

                ' @RowID is named in the condition text given to the builder, so it has to be
                ' added here before the command runs.
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                If cmd.ExecuteNonQuery > 0 Then
                    returnValue = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_IsTransfered"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_IsTransfered"
                End With

            Finally
                ' Disposing releases only the command. The shared connection and transaction stay
                ' open for the caller's next step.
                cmd.Dispose()
            End Try
            Return returnValue
        End Function
        ''' <summary>
        ''' Same pattern as Update_IsTransfered, for the Transfer_UserName column. It runs inside
        ''' the caller's transaction and returns True only when a row was updated. Failures are
        ''' recorded in PublicVariables.Err_ and give False.
        ''' </summary>
        Public Function Update_Transfer_UserName(ByVal RowID_ As Int64, ByVal Transfer_UserName_ As String) As Boolean
            Dim returnValue As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try
                cmd = SQL_Builder.Build_Update_Command(TableName_, _
                            New Object() _
                            { _
                            Transfer_UserName _
                            }, _
                         New Object() _
                         { _
                            Transfer_UserName_ _
                         }, _
                         "(RowID = @RowID)")

                cmd.Connection = Me.Connection_
                cmd.Transaction = Me.Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                If cmd.ExecuteNonQuery > 0 Then
                    returnValue = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_Transfer_UserName"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_Transfer_UserName"
                End With

            Finally
                cmd.Dispose()
            End Try
            Return returnValue
        End Function
        ''' <summary>
        ''' Stores Transfer_LoanNo on loan RowID_ inside the caller's transaction.
        ''' Get_AccountNo_By_Transfer_LoanNo later searches by this value on its own connection
        ''' under READ UNCOMMITTED, so it can see the new number before the transaction commits.
        ''' </summary>
        Public Function Update_Transfer_LoanNo(ByVal RowID_ As Int64, ByVal Transfer_LoanNo_ As String) As Boolean
            Dim returnValue As Boolean = False
            Dim cmd As New SqlClient.SqlCommand
            Try
                cmd = SQL_Builder.Build_Update_Command(TableName_, _
                            New Object() _
                            { _
                            Transfer_LoanNo _
                            }, _
                         New Object() _
                         { _
                            Transfer_LoanNo_ _
                         }, _
                         "(RowID = @RowID)")

                cmd.Connection = Me.Connection_
                cmd.Transaction = Me.Transaction_

                cmd.Parameters.AddWithValue("@RowID", RowID_)

                If cmd.ExecuteNonQuery > 0 Then
                    returnValue = True
                End If

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_Transfer_LoanNo"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Update_Transfer_LoanNo"
                End With

            Finally
                cmd.Dispose()
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Deletes loan RowID_ inside the caller's transaction with a 300-second timeout. Unlike
        ''' the update methods, True here only means no exception was raised: it is returned even
        ''' when no row had that RowID. A failure records the error in PublicVariables.Err_ and
        ''' returns False, leaving the rollback decision to the transaction owner.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim returnValue As Boolean = False

            Dim cmd As New SqlClient.SqlCommand
            Try
                cmd = SQL_Builder.Build_Delete_Command(TableName_, New Object() _
                            { _
                             RowID _
                            }, _
                         New Object() _
                         { _
                         RowID_ _
                         })
                cmd.Connection = Me.Connection_
                cmd.Transaction = Me.Transaction_
                cmd.CommandTimeout = 300
                cmd.ExecuteNonQuery()

                returnValue = True

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Delete_"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Delete_"
                End With

            Finally
                cmd.Dispose()
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Reads one loan with all columns from SQL_Builder.Build_SelectAll_Command on a new
        ''' connection of its own, outside Me.Transaction_. An unknown RowID_ gives a table with
        ''' columns and no rows. A failure that stops the fill gives an empty DataTable plus a
        ''' record in PublicVariables.Err_.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim dataset_ As New DataSet
            Dim Sql_DataAdapter As New SqlClient.SqlDataAdapter
            Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Sql_Connection.Open()

                cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                cmd.Connection = Sql_Connection
                ' The same 2000-second timeout as the scalar readers is applied to the built
                ' select.
                cmd.CommandTimeout = 2000
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                Sql_DataAdapter.SelectCommand = cmd
                Sql_DataAdapter.Fill(dataset_)
            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_By_RowID"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_By_RowID"
                End With

            Finally
                cmd.Dispose()
                Sql_DataAdapter.Dispose()

                If Sql_Connection.State = ConnectionState.Open Then
                    Sql_Connection.Close()
                End If
            End Try

            If dataset_.Tables.Count = 0 Then Return New DataTable
            Return dataset_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the company's loans with status BN_Fix_LoanStatus_ID_, joined to the account, the
        ''' person of the default owner, lookup captions and user names, plus payment totals.
        ''' BN_Account_ID_ of -1 drops the account condition, and IsSettlement_ picks unsettled,
        ''' settled or all loans. The query is wrapped as derived table Q so that Where_ and the
        ''' balance check can use computed columns such as Remained. Where_ must be empty or start
        ''' with AND.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal BN_Account_ID_ As Long, ByVal BN_Fix_LoanStatus_ID_ As Integer, ByVal IsSettlement_ As IsSettlement_DropDown, ByVal IsShowMonBedAccounting_ As Boolean, ByVal Where_ As String) As DataTable
            Dim dataset_ As New DataSet
            Dim Sql_DataAdapter As New SqlClient.SqlDataAdapter
            Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim WhereIsActive As String = ""
                ' WhereIsActive lands inside the inner query, where alias A exists. Where_ is
                ' applied outside, where only Q's columns can be named.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WhereIsActive = ""
                    Case Enums.IsActive.Active
                        WhereIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.inActive
                        WhereIsActive = "and (A.IsActive=0)"
                End Select

                Dim SqlMainSelect As String = ""
                SqlMainSelect &= "SELECT A.*" & vbCrLf
                SqlMainSelect &= ",BA.AccountNo" & vbCrLf
                SqlMainSelect &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                SqlMainSelect &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                SqlMainSelect &= ",P.NationalNumber" & vbCrLf
                SqlMainSelect &= ",FLT.Caption AS BN_Fix_LoanType_ID_N" & vbCrLf
                SqlMainSelect &= ",FLT2.Caption AS BN_Fix_LoanType2_ID_N" & vbCrLf
                SqlMainSelect &= ",LF.RowName AS BN_LoanFor_ID_N" & vbCrLf
                SqlMainSelect &= ",FLWT.Caption AS BN_Fix_LoanWageType_ID_N" & vbCrLf
                SqlMainSelect &= ",FLS.Caption AS BN_Fix_LoanStatus_ID_N" & vbCrLf
                ' Sum_LoanPaymentTot is NULL for a loan with no payments, while Remained wraps the
                ' same subquery in ISNULL. DueTot 1000 with payments of 300 and 200 gives Remained
                ' 500; with no payments it gives 1000.
                SqlMainSelect &= ",Sum_LoanPaymentTot = (SELECT SUM(BLP.LoanPaymentTot) FROM BN_LoanPayment BLP WHERE (BLP.BN_Loan_ID = A.RowID))" & vbCrLf
                SqlMainSelect &= ",Remained = A.DueTot - ISNULL((SELECT SUM(BLP.LoanPaymentTot) FROM BN_LoanPayment BLP WHERE (BLP.BN_Loan_ID = A.RowID)),0)" & vbCrLf
                If IsShowMonBedAccounting_ = True Then
                    ' SUM(BedTot) minus SUM(BesTot) over every document line on the loan's float
                    ' account, so 1200 and 700 give 500. A loan whose float account has no lines
                    ' gets NULL here.
                    SqlMainSelect &= ",MonBed_AccountFloat = (SELECT SUM(ACDD.BedTot) - SUM(ACDD.BesTot) FROM AC_DocD ACDD WHERE (ACDD.AC_AccountFloat_ID = A.AC_AccountFloat_ID ) )" & vbCrLf
                Else
                    ' With the flag off the column is still present, as 0, so the result has the
                    ' same columns either way.
                    SqlMainSelect &= ",MonBed_AccountFloat = 0" & vbCrLf
                End If
                SqlMainSelect &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlMainSelect &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                SqlMainSelect &= "FROM BN_Loan A " & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Account BA ON LRH.BN_Account_ID = BA.RowID" & vbCrLf
                ' Only owners flagged IsDefaultOwner supply the person columns. An account with
                ' several such owner rows would list each loan once per row.
                SqlMainSelect &= "LEFT JOIN BN_AccountOwner BAOW ON BAOW.BN_Account_ID = BA.RowID AND BAOW.IsDefaultOwner = 'True'" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Customer C ON BAOW.BN_Customer_ID = C.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN GN_Person P ON C.GN_Person_ID = P.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Fix_LoanType FLT ON A.BN_Fix_LoanType_ID = FLT.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Fix_LoanType2 FLT2 ON A.BN_Fix_LoanType2_ID = FLT2.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_LoanFor LF ON A.BN_LoanFor_ID = LF.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Fix_LoanWageType FLWT ON A.BN_Fix_LoanWageType_ID = FLWT.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_Fix_LoanStatus FLS ON A.BN_Fix_LoanStatus_ID = FLS.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                SqlMainSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The status condition is always applied, and no argument value skips it.
                SqlMainSelect &= "AND (A.BN_Fix_LoanStatus_ID = @BN_Fix_LoanStatus_ID)" & vbCrLf

                ' The account condition is added only for a real id; -1 means any account.
                If BN_Account_ID_ <> -1 Then
                    SqlMainSelect &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                End If

                Select Case IsSettlement_
                    Case IsSettlement_DropDown.تسویه_نشده
                        ' ISNULL turns a NULL flag into 'False', so a loan whose flag was never
                        ' set counts as unsettled. SQL Server converts the 'True' and 'False'
                        ' literals to bit for the comparison. Choosing value 2 adds nothing.
                        SqlMainSelect &= "AND (ISNULL(A.IsSettlement,'False') = 'False')" & vbCrLf
                    Case IsSettlement_DropDown.تسویه_شده
                        SqlMainSelect &= "AND (ISNULL(A.IsSettlement,'False') = 'True')" & vbCrLf
                    Case IsSettlement_DropDown.همه_وامها
                End Select

                SqlMainSelect &= WhereIsActive & vbCrLf

                Dim SqlText As String = ""

                SqlText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                SqlText &= "SELECT * FROM " & vbCrLf
                SqlText &= "(" & SqlMainSelect & ")Q" & vbCrLf
                SqlText &= "WHERE (1=1) " & vbCrLf
                SqlText &= Where_ & vbCrLf

                If IsShowMonBedAccounting_ = True Then
                    ' Keeps only loans whose accounting balance differs from Remained, such as 500
                    ' against 450. A NULL MonBed_AccountFloat makes the comparison unknown, so
                    ' those loans are dropped as well.
                    SqlText &= "AND (MonBed_AccountFloat <> Remained )" & vbCrLf
                End If

                SqlText &= vbCrLf

                Sql_Connection.Open()

                With cmd
                    .Connection = Sql_Connection
                    .CommandType = Data.CommandType.Text
                    .CommandText = SqlText
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_Fix_LoanStatus_ID", BN_Fix_LoanStatus_ID_)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                End With
                Sql_DataAdapter.SelectCommand = cmd
                Sql_DataAdapter.Fill(dataset_)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All"
                End With
            Finally
                cmd.Dispose()
                Sql_DataAdapter.Dispose()

                If Sql_Connection.State = ConnectionState.Open Then
                    Sql_Connection.Close()
                End If
            End Try

            ' Errors are not rethrown here, so after a failure the caller gets an empty DataTable
            ' and has to check PublicVariables.Err_.
            If dataset_.Tables.Count = 0 Then Return New DataTable
            Return dataset_.Tables(0)
        End Function

        Public Function Select_One_Account_LastLoans(ByVal IsActive_ As Enums.IsActive, ByVal BN_Account_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim dataset_ As New DataSet
            Dim Sql_DataAdapter As New SqlClient.SqlDataAdapter
            Dim Sql_Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlClient.SqlCommand
            Try
                Dim WhereIsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        WhereIsActive = ""
                    Case Enums.IsActive.Active
                        WhereIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.inActive
                        WhereIsActive = "and (A.IsActive=0)"
                End Select

                Dim SqlMainSelect As String = ""
                SqlMainSelect &= "DECLARE @BN_LoanRequestD_ID AS BIGINT = -1" & vbCrLf
                SqlMainSelect &= "SELECT TOP(1) @BN_LoanRequestD_ID = A.BN_LoanRequestD_ID" & vbCrLf
                SqlMainSelect &= "FROM BN_Loan A" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
                SqlMainSelect &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
                SqlMainSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlMainSelect &= "AND (LRH.BN_Account_ID = @BN_Account_ID)" & vbCrLf
                SqlMainSelect &= "ORDER BY A.PaidFDate DESC, A.RowID DESC" & vbCrLf
                SqlMainSelect &= vbCrLf
                SqlMainSelect &= "SELECT A.*" & vbCrLf
                ' DelayDaysCount and EarlyDaysCount are returned as BIGINT columns holding 0, so
                ' the table already has these fields for later assignment.
                SqlMainSelect &= ",CAST(0 AS BIGINT) AS DelayDaysCount" & vbCrLf
                SqlMainSelect &= ",CAST(0 AS BIGINT) AS EarlyDaysCount" & vbCrLf
                SqlMainSelect &= "FROM BN_Loan A" & vbCrLf
                SqlMainSelect &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlMainSelect &= "AND (A.BN_LoanRequestD_ID = @BN_LoanRequestD_ID)" & vbCrLf
                ' IsActive_ filters only the second statement. The latest loan is chosen
                ' regardless of IsActive, so an inactive latest loan still decides which request
                ' detail is listed.
                SqlMainSelect &= WhereIsActive & vbCrLf

                Sql_Connection.Open()

                With cmd
                    .Connection = Sql_Connection
                    .CommandType = Data.CommandType.Text
                    .CommandText = SqlMainSelect
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                        .AddWithValue("@BN_Account_ID", BN_Account_ID_)
                    End With
                End With
                Sql_DataAdapter.SelectCommand = cmd
                Sql_DataAdapter.Fill(dataset_)

            Catch ex As SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All"
                End With
                ' Unlike the other readers, this one rethrows after filling PublicVariables.Err_,
                ' so the final Tables(0) is reached only after a successful fill. The Finally
                ' block still disposes the command and adapter and closes the connection.
                Throw

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Select_All"
                End With
                Throw
            Finally
                cmd.Dispose()
                Sql_DataAdapter.Dispose()

                If Sql_Connection.State = ConnectionState.Open Then
                    Sql_Connection.Close()
                End If
            End Try
            Return dataset_.Tables(0)
        End Function

        ''' <remarks>
        ''' 1 تاخیر
        ''' 2 تعجیل
        ''' </remarks>
        Public Function Get_EarlyDaysCount_Or_DelayDaysCount(ByVal RowID_ As Int64, ByVal EarlyDaysCount_Or_DelayDaysCount As Int32) As Int32
            ' Replays the loan's payments against its installments in memory and then sums day
            ' differences. Passing 1 returns the total DelayDaysCount, passing 2 returns the total
            ' EarlyDaysCount, and any other value, or a failure, returns -1. The tables from
            ' BN_LoanUsance.Select_For_Dirkard_1 and BN_LoanPayment.Select_All must carry the
            ' columns written below. The allocation is never saved: AcceptChanges only settles the
            ' edits inside the DataTable.
            Dim returnValue As Int32 = -1
            Try
                Dim T_BN_LoanUsance As New BN_LoanUsance
                Dim DT_BN_LoanUsance As DataTable = T_BN_LoanUsance.Select_For_Dirkard_1(Enums.IsActive.All, RowID_, "")

                Dim T_BN_LoanPayment As New BN_LoanPayment
                Dim DT_BN_LoanPayment As DataTable = T_BN_LoanPayment.Select_All(Enums.IsActive.All, RowID_, "")

                ' Each payment is spread over installments in the order their rows appear in
                ' DT_BN_LoanUsance. Example: with three unpaid installments of 100, a payment of
                ' 150 closes the first (status 1) and leaves 50 on the second (status 2). A later
                ' payment of 150 skips the first, adds the 50 already on the second to reach 200,
                ' closes it, and the remaining 100 pays the third exactly.
                For i_BN_LoanPayment As Int32 = 0 To DT_BN_LoanPayment.Rows.Count - 1
                    ' These are direct casts, so a DBNull date or amount on a payment row raises
                    ' an exception and the method returns -1.
                    Dim LoanPaymentFDate As String = DT_BN_LoanPayment.Rows(i_BN_LoanPayment)("LoanPaymentFDate")
                    Dim LoanPaymentTot As Decimal = DT_BN_LoanPayment.Rows(i_BN_LoanPayment)("LoanPaymentTot")
                    For i_BN_LoanUsance As Int32 = 0 To DT_BN_LoanUsance.Rows.Count - 1
                        Dim PaymentStatus As Int32 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus"), -1)
                        Dim LoanUsanceTot As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanUsanceTot"), 0)
                        Dim LoanPaymentTot_Inside_BN_LoanUsance As Decimal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot"), 0)

                        ' Rows already at status 1 match no case and are passed over with the
                        ' payment amount unchanged.
                        Select Case PaymentStatus
                            Case 0 'پرداخت نشده
                                ' Equal and larger amounts are handled alike: the installment is
                                ' closed at its full LoanUsanceTot with this payment's date, and
                                ' the surplus carries on to the next row.
                                If LoanPaymentTot = LoanUsanceTot Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanUsanceTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 1
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot -= LoanUsanceTot
                                ElseIf LoanPaymentTot > LoanUsanceTot Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanUsanceTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 1
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot -= LoanUsanceTot

                                ElseIf LoanPaymentTot < LoanUsanceTot Then
                                    ' A shortfall marks the row as partly paid (2) with whatever
                                    ' amount was available, which uses up the payment.
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanPaymentTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 2
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot = 0
                                End If

                            Case 2 'پرداخت ناقص
                                ' The amount already booked on a partly paid row is added before
                                ' comparing. With 40 booked on an installment of 100, a new 80
                                ' makes 120, so the row closes and 20 carries on; a new 30 makes
                                ' 70, which is stored as the row's new partial amount.
                                LoanPaymentTot += LoanPaymentTot_Inside_BN_LoanUsance
                                If LoanPaymentTot = LoanUsanceTot Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanUsanceTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 1
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot -= LoanUsanceTot
                                ElseIf LoanPaymentTot > LoanUsanceTot Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanUsanceTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 1
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot -= LoanUsanceTot

                                ElseIf LoanPaymentTot < LoanUsanceTot Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate") = LoanPaymentFDate
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentTot") = LoanPaymentTot
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus") = 2
                                    DT_BN_LoanUsance.AcceptChanges()
                                    LoanPaymentTot = 0
                                End If

                        End Select

                        ' Stops scanning once the payment is used up. A payment larger than all
                        ' open installments leaves its surplus unallocated when the inner loop
                        ' ends.
                        If LoanPaymentTot = 0 Then
                            Exit For
                        End If
                    Next
                Next

                'ثبت تاخیر یا تعجیل
                For i_BN_LoanUsance As Int32 = 0 To DT_BN_LoanUsance.Rows.Count - 1
                    ' The second pass measures each installment's timing against its due date
                    ' LoanUsanceFDate. Both dates are converted with FarsiDate.En_Date before
                    ' DateDiff counts whole days.
                    Dim LoanPaymentFDate As String = DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanPaymentFDate")
                    Dim LoanUsanceFDate As String = DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("LoanUsanceFDate")
                    Dim PaymentStatus As Int32 = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("PaymentStatus"), -1)

                    Select Case PaymentStatus
                        Case 0, 2

                            ' An installment still unpaid or partly paid is late by the days from
                            ' its due date to PublicVariables.FDate_Server. A due date 10 days
                            ' back gives 10, and a due date today or later leaves the count as it
                            ' was. The row is skipped unless FarsiDate.Test_Date returns an empty
                            ' string for the due date.
                            If WelmeviaLibrary.FarsiDate.Test_Date(LoanUsanceFDate) = "" Then
                                Dim LoanUsanceEDate As Date = WelmeviaLibrary.FarsiDate.En_Date(LoanUsanceFDate)
                                Dim FDate_Server_EnDate As Date = WelmeviaLibrary.FarsiDate.En_Date(PublicVariables.FDate_Server)
                                Dim DateDiff_ As Int32 = DateDiff(DateInterval.Day, LoanUsanceEDate, FDate_Server_EnDate)
                                If DateDiff_ > 0 Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("DelayDaysCount") = DateDiff_
                                    DT_BN_LoanUsance.AcceptChanges()
                                End If
                            End If

                        Case 1
                            ' A fully paid installment compares its due date with the date of the
                            ' payment that closed it. Paid 5 days after gives DelayDaysCount 5,
                            ' paid 3 days before gives EarlyDaysCount 3, and paid on the same day
                            ' leaves both untouched. Both dates must pass Test_Date.
                            If WelmeviaLibrary.FarsiDate.Test_Date(LoanUsanceFDate) = "" AndAlso WelmeviaLibrary.FarsiDate.Test_Date(LoanPaymentFDate) = "" Then
                                Dim LoanUsanceEDate As Date = WelmeviaLibrary.FarsiDate.En_Date(LoanUsanceFDate)
                                Dim LoanPaymentEDate As Date = WelmeviaLibrary.FarsiDate.En_Date(LoanPaymentFDate)
                                Dim DateDiff_ As Int32 = DateDiff(DateInterval.Day, LoanUsanceEDate, LoanPaymentEDate)
                                If DateDiff_ > 0 Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("DelayDaysCount") = DateDiff_
                                    DT_BN_LoanUsance.AcceptChanges()
                                ElseIf DateDiff_ < 0 Then
                                    DT_BN_LoanUsance.Rows(i_BN_LoanUsance)("EarlyDaysCount") = Math.Abs(DateDiff_)
                                    DT_BN_LoanUsance.AcceptChanges()
                                End If
                            End If
                    End Select
                Next

                ' Compute sums the chosen column over every installment row, and the result is
                ' converted to Int32 on assignment.
                If EarlyDaysCount_Or_DelayDaysCount = 1 Then
                    returnValue = DT_BN_LoanUsance.Compute("Sum(DelayDaysCount)", "")
                ElseIf EarlyDaysCount_Or_DelayDaysCount = 2 Then
                    returnValue = DT_BN_LoanUsance.Compute("Sum(EarlyDaysCount)", "")
                End If

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_EarlyDaysCount_Or_DelayDaysCount"
                End With
            End Try
            Return returnValue
        End Function

    End Class
End Namespace
