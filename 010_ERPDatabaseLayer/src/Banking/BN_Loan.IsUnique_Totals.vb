' Answers single-value questions about loans stored in the BN_Loan table: whether a loan number is
' free, which row holds a loan number, and one column or one joined field for a given loan row.
' Every method opens its own SqlConnection from PublicVariables.CnString, runs one parameterized
' text query through ExecuteScalar, and converts the scalar with Validating.GetNumericValue using
' a method-specific fallback. Failures are not thrown; they are written into the shared
' PublicVariables.Err_ object, and the method returns its starting value (False, -1 or 0). That
' starting value alone therefore cannot tell a missing row from a failed query. Only the two
' loan-number methods filter by the current company; the rest look up by RowID alone.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Namespace Banking
Partial Public Class BN_Loan

#Region "IsUnique"
   ''' <summary>
   ''' Returns True when no other loan of the current company carries LoanNo_. The row identified by
   ''' RowID_ is excluded, so a record being edited does not collide with itself. Example: editing
   ''' row 15 whose number is 1001 counts only rows other than 15 with 1001, and gives True if there
   ''' are none. For a record not yet saved, pass a RowID that matches no row so that nothing is
   ''' excluded.
   ''' </summary>
   Public Function IsUnique_LoanNo(ByVal LoanNo_ As Int64, ByVal RowID_ As Int64) As Boolean
      ' Stays False if the query throws, so a database failure reads as "not unique" and blocks
      ' the caller instead of letting a duplicate through.
      Dim R As Boolean = False
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         ' READ UNCOMMITTED lets the count see rows that other transactions have not yet committed
         ' and takes no shared locks. The result describes one moment only and is not held until
         ' the caller saves.
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT COUNT(*) " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         Str &= "AND (A.LoanNo = @LoanNo)" & vbCrLf
         Str &= "AND (A.RowID <> @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         ' The timeout is in seconds (2000 is over half an hour), so a blocked query holds the
         ' caller for a long time before the generic catch records it.
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         With Cmd
            ' Uniqueness is scoped per company; the same LoanNo in another company does not count
            ' as a clash.
            .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@LoanNo", LoanNo_)
            .Parameters.AddWithValue("@RowID", RowID_)
         End With
         ' COUNT(*) always returns one row, so the fallback here matters only if the scalar cannot
         ' be read as a number. Any count above zero, including 1, means taken.
         If CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, 0D)) = 0 Then
            R = True
         Else
            R = False
         End If

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            ' Combines the Visual Basic Err.Number and the SqlException.ErrorCode as "number/code"
            ' text, so both appear in one field.
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            ' The routine name is a fixed string, so it must be edited by hand if the method is
            ' renamed or moved.
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.IsUnique_LoanNo"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            ' Inside a Catch block Visual Basic fills the Err object from the caught exception, so
            ' Err.Description carries the same message as E.Message.
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.IsUnique_LoanNo"
         End With
      Finally
         Cmd = Nothing
         ' The state check covers the case where Cn.Open itself failed and the connection never
         ' opened.
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function
#End Region

#Region "Get_RowID_By"
   ''' <summary>
   ''' Looks up the RowID of a loan number within the current company, with -1 when nothing can be
   ''' read. With no ORDER BY, if several rows ever shared the number, ExecuteScalar would return
   ''' the first one the server yields, not a chosen one.
   ''' </summary>
   Public Function Get_RowID_By_LoanNo(ByVal LoanNo_ As Int64) As Int64
      Dim R As Int64 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.RowID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
         Str &= "AND (A.LoanNo = @LoanNo)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         With Cmd
            .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            .Parameters.AddWithValue("@LoanNo", LoanNo_)
         End With
         ' ExecuteScalar returns Nothing when no row matches, and -1D is handed to GetNumericValue
         ' as the fallback for that case. CLng then narrows the Decimal to Int64.
         R = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_LoanNo"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_RowID_By_LoanNo"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Returns the BN_LoanRequestD_ID stored on the loan row, with -1 as the fallback. The lookup is
   ''' by RowID only, so the current company is not checked.
   ''' </summary>
   Public Function Get_BN_LoanRequestD_ID(ByVal RowID_ As Int64) As Int64
      Dim R As Int64 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.BN_LoanRequestD_ID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_LoanRequestD_ID"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_LoanRequestD_ID"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Walks one step further than Get_BN_LoanRequestD_ID, from the loan to its request detail row,
   ''' and returns that detail's BN_LoanRequestH_ID.
   ''' </summary>
   Public Function Get_BN_LoanRequestH_ID(ByVal RowID_ As Int64) As Int64
      Dim R As Int64 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT LRD.BN_LoanRequestH_ID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         ' Because this is a LEFT JOIN, a loan whose detail ID matches no BN_LoanRequestD row
         ' still yields one row, with NULL as the value passed to GetNumericValue. A missing loan
         ' yields no row at all.
         Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_LoanRequestH_ID"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_LoanRequestH_ID"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Follows loan to request detail to request header and returns the header's BN_Account_ID. A
   ''' break anywhere in the chain leaves a NULL column rather than dropping the loan row, because
   ''' both joins are LEFT JOINs.
   ''' </summary>
   Public Function Get_BN_Account_ID(ByVal RowID_ As Int64) As Int64
      Dim R As Int64 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT LRH.BN_Account_ID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "LEFT JOIN BN_LoanRequestD LRD ON A.BN_LoanRequestD_ID = LRD.RowID" & vbCrLf
         Str &= "LEFT JOIN BN_LoanRequestH LRH ON LRD.BN_LoanRequestH_ID = LRH.RowID" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Account_ID"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Account_ID"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Returns the loan's BN_Fix_LoanStatus_ID as Int32, with -1 as the starting value and fallback.
   ''' </summary>
   Public Function Get_BN_Fix_LoanStatus_ID(ByVal RowID_ As Int64) As Int32
      Dim R As Int32 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.BN_Fix_LoanStatus_ID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         ' CInt narrows the Decimal from GetNumericValue. A value beyond the Int32 range raises an
         ' OverflowException before R is assigned; the generic catch records it, and the method
         ' returns -1.
         R = CInt(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanStatus_ID"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanStatus_ID"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Same pattern as Get_BN_Fix_LoanStatus_ID, but reads the BN_Fix_LoanType2_ID column of the
   ''' loan row. It returns Int32 with -1 as the starting value and fallback.
   ''' </summary>
   Public Function Get_BN_Fix_LoanType2_ID(ByVal RowID_ As Int64) As Int32
      Dim R As Int32 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.BN_Fix_LoanType2_ID " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = CInt(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanType2_ID"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_BN_Fix_LoanType2_ID"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Reverse of Get_RowID_By_LoanNo: gives the loan number stored on a row, or -1. It does not
   ''' check that the row belongs to the current company.
   ''' </summary>
   Public Function Get_LoanNo(ByVal RowID_ As Int64) As Int64
      Dim R As Int64 = -1
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.LoanNo " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = CLng(Validating.GetNumericValue(Cmd.ExecuteScalar, -1D))

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_LoanNo"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_LoanNo"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Returns the loan's LoanTot as Decimal. The starting value and fallback are both 0, so a
   ''' missing loan, a failed query and a loan whose total really is zero all return 0. Check
   ''' PublicVariables.Err_ or the row's existence when the difference matters.
   ''' </summary>
   Public Function Get_LoanTot(ByVal RowID_ As Int64) As Decimal
      Dim R As Decimal = 0
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.LoanTot " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         ' No CLng or CInt here: the Decimal from GetNumericValue is kept as is, so fractional
         ' amounts are not rounded.
         R = Validating.GetNumericValue(Cmd.ExecuteScalar, 0D)

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_LoanTot"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_LoanTot"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Reads the PaidTot column of the loan row with the same 0 fallback as Get_LoanTot. It returns
   ''' the stored value and does not sum payments.
   ''' </summary>
   Public Function Get_PaidTot(ByVal RowID_ As Int64) As Decimal
      Dim R As Decimal = 0
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.PaidTot " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         R = Validating.GetNumericValue(Cmd.ExecuteScalar, 0D)

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaidTot"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_PaidTot"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function

   ''' <summary>
   ''' Reads the stored DueTot column with a 0 fallback. The value is taken from the row as it
   ''' stands and is not recomputed from LoanTot or PaidTot here.
   ''' </summary>
   Public Function Get_DueTot(ByVal RowID_ As Int64) As Decimal
      Dim R As Decimal = 0
      Dim Cn As New SqlConnection(PublicVariables.CnString)
      Dim Cmd As New SqlCommand

      Try
         Dim Str As String
         Str = ""
         Str &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
         Str &= "SELECT A.DueTot " & vbCrLf
         Str &= "FROM BN_Loan A" & vbCrLf
         Str &= "WHERE (A.RowID = @RowID)" & vbCrLf
         Str &= "" & vbCrLf

         Cn.Open()
         Cmd.Connection = Cn
         Cmd.CommandTimeout = 2000
         Cmd.CommandType = CommandType.Text
         Cmd.CommandText = Str
         Cmd.Parameters.AddWithValue("@RowID", RowID_)
         ' Under READ UNCOMMITTED this amount can reflect another transaction's uncommitted update
         ' to the row. That update may later be rolled back.
         R = Validating.GetNumericValue(Cmd.ExecuteScalar, 0D)

      Catch SqlExp As SqlException
         With PublicVariables.Err_
            .ErrDesc = SqlExp.Message
            .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_DueTot"
         End With
      Catch E As Exception
         With PublicVariables.Err_
            .ErrDesc = Err.Description
            .ErrNumber = Err.Number
            .ErrRutine = "ERP_DatabaseLayer.Banking.BN_Loan.Get_DueTot"
         End With
      Finally
         Cmd = Nothing
         If Cn.State = ConnectionState.Open Then Cn.Close()
      End Try
      Return R
   End Function
#End Region

End Class
End Namespace
