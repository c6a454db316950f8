' Reads single per-company settings from the GN_AppSetting table, one public function per column,
' for the accounting-document and banking parts of the application. Every function follows the
' same path. It builds a text query prefixed with READ UNCOMMITTED, opens a new SqlConnection from
' PublicVariables.CnString and filters by the current company's RowID. It then takes the first
' column of the first row with ExecuteScalar and converts it through a Validating helper. The
' functions keep no state of their own, but each needs PublicVariables.CurrentCompanyInfo_ set
' before it is called. Each reports failure only by writing to PublicVariables.Err_ and returning
' its starting value; they can run in any order, and each opens and closes its own connection.
Imports ERP_DatabaseLayer.General
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data.SqlClient

Namespace General
Partial Public Class GN_AppSetting
#Region "Fields"
#End Region

#Region "Methods"


    ''' <summary>
    ''' Returns the IsAC_AutoDoc_PR flag for the current company. The steps here are repeated
    ''' unchanged by every function below, so the notes on this one apply to them too.
    ''' </summary>
    Public Function Get_IsAC_AutoDoc_PR() As Boolean
        ' Starting value, and also the value returned when anything in the Try throws, so a caller
        ' cannot tell a failed read from a stored False without checking PublicVariables.Err_.
        Dim Result As Boolean = False
        ' A fresh connection is created on each call and closed in the Finally block, so no
        ' connection is held between calls.
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            ' Dirty-read isolation lets this read go ahead without waiting on locks held by open
            ' transactions on GN_AppSetting. The cost is that it may return a value written by a
            ' transaction that later rolls back.
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT IsAC_AutoDoc_PR " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            ' Nothing limits the result to one row. If a company had several GN_AppSetting rows,
            ' ExecuteScalar would take the first one returned, and with no ORDER BY which row that
            ' is, is not fixed.
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            ' CommandTimeout is in seconds, so this single-value read may wait up to 2000 seconds
            ' before a timeout SqlException is raised.
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            ' The company RowID comes from shared state. If CurrentCompanyInfo_ is Nothing, this
            ' line throws, the general Catch records it and False is returned. Passing the value
            ' as a parameter keeps it out of the SQL text.
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' ExecuteScalar gives Nothing when the company has no settings row and DBNull when the
            ' column is NULL. GetBooleanValue is handed False as the fallback for such cases.
            Result = Validating.GetBooleanValue(_Command.ExecuteScalar(), False)


        Catch _exSQL As SqlException
            ' SQL errors are recorded, not rethrown. Err_ is shared across the program, so the
            ' last failing call overwrites what an earlier one wrote, while a successful call here
            ' leaves it untouched.
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                ' ErrNumber joins the VB Err.Number and the exception's ErrorCode with a slash;
                ' for example, Err.Number 5 and ErrorCode -1 give "5/-1".
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                ' ErrRutine holds the fully qualified method name as a literal, so renaming the
                ' function means updating this string in both Catch blocks.
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_AutoDoc_PR"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                ' Non-SQL failures, such as a bad connection string or a missing company, take
                ' their description and number from the VB Err object rather than from ex.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_AutoDoc_PR"
            End With
        Finally
            ' Setting the command to Nothing only drops this local reference; the connection is
            ' closed separately below.
            _Command = Nothing
            ' The state check keeps Close from running when Open itself failed, since the
            ' connection then never reached the Open state.
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        ' Return sits after the Try, so every path, including the ones whose errors were
        ' swallowed, ends here with whatever Result holds.
        Return Result
    End Function

    ''' <summary>
    ''' Same steps as Get_IsAC_AutoDoc_PR, reading IsAC_AutoDoc_SL; a missing row, a NULL value or
    ''' any error all yield False.
    ''' </summary>
    Public Function Get_IsAC_AutoDoc_SL() As Boolean
        Dim Result As Boolean = False
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT IsAC_AutoDoc_SL " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Result = Validating.GetBooleanValue(_Command.ExecuteScalar(), False)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_AutoDoc_SL"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_AutoDoc_SL"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns CanInsertNotBalancedAccountingDoc. Because errors fall back to False, a failed read
    ''' reports the setting as off rather than raising an exception to the caller.
    ''' </summary>
    Public Function Get_CanInsertNotBalancedAccountingDoc() As Boolean
        Dim Result As Boolean = False
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT CanInsertNotBalancedAccountingDoc " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Result = Validating.GetBooleanValue(_Command.ExecuteScalar(), False)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_CanInsertNotBalancedAccountingDoc"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_CanInsertNotBalancedAccountingDoc"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads IsAC_DocHMustAcceptedToLastLevelBeforeFixing with the same single-row,
    ''' error-swallowing steps. False is both the stored off value and the failure result.
    ''' </summary>
    Public Function Get_IsAC_DocHMustAcceptedToLastLevelBeforeFixing() As Boolean
        Dim Result As Boolean = False
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT IsAC_DocHMustAcceptedToLastLevelBeforeFixing " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Result = Validating.GetBooleanValue(_Command.ExecuteScalar(), False)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_DocHMustAcceptedToLastLevelBeforeFixing"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAC_DocHMustAcceptedToLastLevelBeforeFixing"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns BN_Account_BankMellatID_Prefix as a string. An empty string comes back for a missing
    ''' row, a NULL column or a failed query, so callers must treat an empty prefix as possibly
    ''' unset.
    ''' </summary>
    Public Function Get_BN_Account_BankMellatID_Prefix() As String
        Dim Result As String = ""
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT BN_Account_BankMellatID_Prefix " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' GetStringValue is given an empty string as its fallback, matching the initial
            ' Result, so every path that is not a successful read returns the same value.
            Result = Validating.GetStringValue(_Command.ExecuteScalar(), "")


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_BankMellatID_Prefix"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_Account_BankMellatID_Prefix"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns BankingImagePath for the current company as stored. The value is not checked here
    ''' for existence or format, and an empty string covers missing, NULL and failed reads alike.
    ''' </summary>
    Public Function Get_BankingImagePath() As String
        Dim Result As String = ""
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT BankingImagePath " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' Any exception before this assignment completes leaves Result as the empty string set
            ' at the top.
            Result = Validating.GetStringValue(_Command.ExecuteScalar(), "")


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BankingImagePath"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BankingImagePath"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns MinimumBalance as a Decimal. New Decimal starts the result at zero, so zero is
    ''' returned both for a stored zero and for any failure.
    ''' </summary>
    Public Function Get_MinimumBalance() As Decimal
        Dim Result As Decimal = New Decimal
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT MinimumBalance " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The value from GetNumericValue, with 0 as fallback, is assigned to a Decimal; if the
            ' call or the conversion throws, Result keeps its zero start.
            Result = Validating.GetNumericValue(_Command.ExecuteScalar(), 0)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_MinimumBalance"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_MinimumBalance"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Reads IsAutoCompleteActive with the shared steps; like the other flags, it reads False when
    ''' the row or value is missing.
    ''' </summary>
    Public Function Get_IsAutoCompleteActive() As Boolean
        Dim Result As Boolean = False
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT IsAutoCompleteActive " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            Result = Validating.GetBooleanValue(_Command.ExecuteScalar(), False)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAutoCompleteActive"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAutoCompleteActive"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns SK_ReceiptH_Max_ItemCount. Unlike the flags, its start and fallback are -1, which
    ''' lets callers tell an unreadable setting apart from a stored limit of zero.
    ''' </summary>
    Public Function Get_SK_ReceiptH_Max_ItemCount() As Integer
        Dim Result As Integer = -1
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT SK_ReceiptH_Max_ItemCount " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' If the numeric value cannot be held in an Integer, the assignment throws, the
            ' general Catch records it and -1 is returned. This happens because Result is only
            ' replaced once the conversion succeeds.
            Result = Validating.GetNumericValue(_Command.ExecuteScalar(), -1)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_Max_ItemCount"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_Max_ItemCount"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns AC_AccountTree_ID_HesabKolSandogh as a Long. -1 marks a missing row, a NULL column
    ''' or a failed read, so callers should check for it before using the value as a key.
    ''' </summary>
    Public Function Get_AC_AccountTree_ID_HesabKolSandogh() As Long
        Dim Result As Long = -1
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT AC_AccountTree_ID_HesabKolSandogh " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' The same -1 is passed as the fallback, so an absent value and an exception both end
            ' with -1.
            Result = Validating.GetNumericValue(_Command.ExecuteScalar(), -1)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_AccountTree_ID_HesabKolSandogh"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_AccountTree_ID_HesabKolSandogh"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Returns SK_SaleInvoiceH_Max_ItemCount with the same -1 start and fallback as
    ''' Get_SK_ReceiptH_Max_ItemCount, so the two limits behave alike when unset or unreadable.
    ''' </summary>
    Public Function Get_SK_SaleInvoiceH_Max_ItemCount() As Integer
        Dim Result As Integer = -1
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlCommand

        Try
            Dim _strSQLQuery As String = ""
            _strSQLQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf


            _strSQLQuery &= "SELECT SK_SaleInvoiceH_Max_ItemCount " & vbCrLf
            _strSQLQuery &= "FROM GN_AppSetting A" & vbCrLf
            _strSQLQuery &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            _strSQLQuery &= "" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandTimeout = 2000
            _Command.CommandType = CommandType.Text
            _Command.CommandText = _strSQLQuery
            _Command.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            ' As with the receipt limit, a value too large for Integer makes this assignment throw
            ' and leaves Result at -1.
            Result = Validating.GetNumericValue(_Command.ExecuteScalar(), -1)


        Catch _exSQL As SqlException
            With PublicVariables.Err_
                .ErrDesc = _exSQL.Message
                .ErrNumber = Err.Number & "/" & _exSQL.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_SaleInvoiceH_Max_ItemCount"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_SaleInvoiceH_Max_ItemCount"
            End With
        Finally
            _Command = Nothing
            If _Connection.State = ConnectionState.Open Then
                _Connection.Close()
            End If
        End Try

        ' The returned value is whatever Result held when the Try ended: the converted column on
        ' success, -1 otherwise.
        Return Result
    End Function

#End Region


End Class
End Namespace
