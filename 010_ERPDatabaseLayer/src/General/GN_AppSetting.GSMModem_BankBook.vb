' Reads and writes per-company settings in the GN_AppSetting table, always keyed on the RowID in
' PublicVariables.CurrentCompanyInfo_. Each read method opens its own connection from
' PublicVariables.CnString, runs a one-column SELECT under READ UNCOMMITTED, passes the scalar to
' the validation helper with a typed fallback, and closes the connection in Finally. The single
' update method writes through the class's shared Connection_ and Transaction_ instead, so it runs
' inside whatever transaction the caller has set up. Exceptions from the queries are caught and
' recorded in the shared Err_ object, and the method returns its initial value.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation

Namespace General
Partial Public Class GN_AppSetting

#Region "Variables"


#End Region

#Region "Varible Manipulation"

#End Region

  'Select is just for single tables and returns only one table selected values

#Region "Select Functions"

  ''' <summary>
  ''' ExecuteScalar yields the first column of the first matching row, or Nothing when the company
  ''' has no row. That result goes to the helper with "" as the fallback, and "" is also returned
  ''' when an exception is caught, so callers can't tell a blank port from a failed read.
  ''' </summary>
  Public Function Get_GSMModem_Port() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      ' READ UNCOMMITTED means this separate connection does not wait on locks held by
      ' Transaction_. A read made while an update is still pending there can therefore return the
      ' new, not yet committed value.
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT GSMModem_Port " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      ' The company id is bound as a parameter rather than concatenated into the text, so the
      ' statement text is the same for every company.
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      ' The connection is opened only after the SQL text is built. If Open fails, the SqlException
      ' branch records it and the Finally sees a closed connection and skips Close.
      cnSelect.Open()
      CmSelect.Connection = cnSelect
      ' CommandTimeout is in seconds, so a read may wait up to 2000 s; the update below allows 300
      ' s.
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      ' AddWithValue infers the parameter type from the RowID value at run time.
      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")


    Catch sqlExc As SqlException
      ' ErrNumber joins the VB error number and the provider code with a slash, so Err.Number 5
      ' and ErrorCode 100 are stored as "5/100".
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_Port"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_Port"
      End With
    Finally
      ' Close is attempted only when the state is Open, which avoids closing a connection whose
      ' Open call threw.
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' Same pattern as Get_GSMModem_Port but reads GSMModem_MarkazPayamNumber; a missing row or a
  ''' caught exception both leave "" as the result.
  ''' </summary>
  Public Function Get_GSMModem_MarkazPayamNumber() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT GSMModem_MarkazPayamNumber " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")


    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        ' ErrRutine names this routine so the shared Err_ shows which settings read failed.
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_MarkazPayamNumber"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_MarkazPayamNumber"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' Numeric read with -1 as both the helper's fallback and the starting value. A result of -1
  ''' therefore means no row or a failed read, unless the column itself stores -1.
  ''' </summary>
  Public Function Get_GSMModem_LongSMSWaitMiliSeconds() As Integer
    Dim RetValue As Integer = -1
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT GSMModem_LongSMSWaitMiliSeconds " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      ' The helper's Integer result is assigned to RetValue; with no row, ExecuteScalar yields
      ' Nothing and the -1 fallback is passed along with it.
      RetValue = WelmeviaValidation.Validating.GetNumericValue(CmSelect.ExecuteScalar(), -1)


    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_LongSMSWaitMiliSeconds"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_GSMModem_LongSMSWaitMiliSeconds"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function
#End Region

#Region "Update Function"
  ''' <summary>
  ''' Writes all three GSM modem settings in one UPDATE, plus the audit columns. It returns True
  ''' once the statement has executed and False if an exception was recorded in Err_.
  ''' </summary>
  Public Function Update_GSMModem_Port(GSMModem_Port_ As String, GSMModem_MarkazPayamNumber_ As String, GSMModem_LongSMSWaitMiliSeconds_ As Integer) As Boolean
    Dim RetVal As Boolean = False
    Dim CmUpdate As New SqlCommand
    Dim UpdatedBy_ As Integer
    Dim FDateUpdate_ As String
    Dim FTimeUpdate_ As String
    Dim UpdateServerDateTime_ As String
    Dim RowUpdateVersion_ As String
    Dim ColumnNames, ColumnValues As Object()
    Try

      ' Audit values are taken at call time: the current user's RowID plus the date from
      ' FarsiDate.strFarsiDate and the time from Common.MyFormatTime.
      UpdatedBy_ = PublicVariables.CurrentUserInfo_.RowID
      FDateUpdate_ = FarsiDate.strFarsiDate
      FTimeUpdate_ = Common.MyFormatTime()
      ' These two values hold SQL expressions rather than data. GETDATE() stamps the server time,
      ' and RowUpdateVersion + 1 bumps the row's version counter inside the statement. The
      ' <<Sql_Keyword>> prefix is the only thing setting them apart from literal values in the
      ' array.
      UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
      RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

      ' ColumnNames and ColumnValues are paired by position. Index 0 pairs GSMModem_Port with
      ' GSMModem_Port_ and index 7 pairs RowUpdateVersion with its expression, so adding a column
      ' means inserting into both arrays at the same index.
      ColumnNames = {GSMModem_Port, GSMModem_MarkazPayamNumber, GSMModem_LongSMSWaitMiliSeconds, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
      ColumnValues = {GSMModem_Port_, GSMModem_MarkazPayamNumber_, GSMModem_LongSMSWaitMiliSeconds_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}
      ' The builder returns a new command, replacing the one created at declaration. The
      ' @GN_Company_ID parameter must therefore be added to this returned command, after this
      ' line.
      CmUpdate = SQL_Builder.Build_Update_Command(TableName_, ColumnNames, ColumnValues, "(GN_Company_ID = @GN_Company_ID)")


      ' Connection_ and Transaction_ are shared class state that this method neither opens,
      ' commits nor closes. The caller must prepare them before the call and commit afterwards for
      ' the change to persist.
      CmUpdate.Connection = Connection_
      CmUpdate.Transaction = Transaction_

      ' This shorter 300 s timeout applies only to the update.
      CmUpdate.CommandTimeout = 300

      ' The same company filter as the reads, so the update targets the rows those methods read
      ' from.
      CmUpdate.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)


      ' The affected-row count is not inspected. RetVal becomes True whether the WHERE clause
      ' matched one row or none.
      CmUpdate.ExecuteNonQuery()
      RetVal = True

    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_GSMModem_Port"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Update_GSMModem_Port"
      End With
    Finally
      ' Dispose runs on the command returned by the builder, on both the success and the failure
      ' paths.
      CmUpdate.Dispose()
    End Try
    Return RetVal
  End Function

  ''' <summary>
  ''' Boolean read with False as fallback and starting value. False is returned for a stored False,
  ''' a missing row and a caught exception alike.
  ''' </summary>
  Public Function Get_AC_HasAccountFloatValidation() As Boolean
    Dim RetValue As Boolean = False
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT AC_HasAccountFloatValidation " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      ' The scalar and the False fallback go to GetBooleanValue; there is no separate branch for a
      ' null or missing value here.
      RetValue = WelmeviaValidation.Validating.GetBooleanValue(CmSelect.ExecuteScalar(), False)

    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_HasAccountFloatValidation"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_AC_HasAccountFloatValidation"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

#End Region

#Region "Bank functions"
  ''' <summary>
  ''' Numeric read of BN_LastRadifDaftarcheNumber, following the same pattern as the modem wait
  ''' setting. The method only reads the stored value and does not increment or write it back.
  ''' </summary>
  Public Function Get_BN_LastRadifDaftarcheNumber() As Integer
    Dim RetValue As Integer = -1
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT BN_LastRadifDaftarcheNumber " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      ' -1 serves as the helper's fallback, matching the initial RetValue, so a missing row and a
      ' caught exception end in the same -1.
      RetValue = WelmeviaValidation.Validating.GetNumericValue(CmSelect.ExecuteScalar(), -1)
    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LastRadifDaftarcheNumber"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LastRadifDaftarcheNumber"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' Boolean default read for BN_IsSendTransactionSMS_Default; a missing row or a caught exception
  ''' both leave False.
  ''' </summary>
  Public Function Get_BN_IsSendTransactionSMS_Default() As Boolean
    Dim RetValue As Boolean = False
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT BN_IsSendTransactionSMS_Default " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      RetValue = WelmeviaValidation.Validating.GetBooleanValue(CmSelect.ExecuteScalar(), False)

    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSendTransactionSMS_Default"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSendTransactionSMS_Default"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' String read of BN_FirstSerial_Default. The value is returned as text with "" on no row or
  ''' failure; any numeric handling is left to the caller.
  ''' </summary>
  Public Function Get_BN_FirstSerial_Default() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT BN_FirstSerial_Default " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")

    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_FirstSerial_Default"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_FirstSerial_Default"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' BN_CountPage_Default is read through GetStringValue and returned as String, so a caller
  ''' wanting a number must convert it and handle the "" result.
  ''' </summary>
  Public Function Get_BN_CountPage_Default() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT BN_CountPage_Default " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")


    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_CountPage_Default"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_CountPage_Default"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

  ''' <summary>
  ''' Returns the stored BN_TransactionSMS_Text as is. This method does no placeholder substitution
  ''' or length check.
  ''' </summary>
  Public Function Get_BN_TransactionSMS_Text() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT BN_TransactionSMS_Text " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      ' A missing company row and a caught exception both produce "", the same value as an empty
      ' stored text.
      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")


    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_TransactionSMS_Text"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_TransactionSMS_Text"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function

#End Region

#Region "Letters funcs"
  ''' <summary>
  ''' Returns the stored SE_OutputLetter_WordFilePath string. Nothing here checks that the path
  ''' exists; "" comes back when there is no row or the read fails.
  ''' </summary>
  Public Function Get_SE_OutputLetter_WordFilePath() As String
    Dim RetValue As String = ""
    Dim cnSelect As New SqlConnection(PublicVariables.CnString)
    Dim CmSelect As New SqlCommand
    Try

      Dim StrSql As String = ""
      StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
      StrSql &= "SELECT SE_OutputLetter_WordFilePath " & vbCrLf
      StrSql &= "FROM GN_AppSetting A" & vbCrLf
      StrSql &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
      StrSql &= "" & vbCrLf

      cnSelect.Open()
      CmSelect.Connection = cnSelect
      CmSelect.CommandTimeout = 2000
      CmSelect.CommandType = CommandType.Text
      CmSelect.CommandText = StrSql

      CmSelect.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

      ' The string helper receives the scalar with "" as fallback, matching the initial RetValue
      ' used on the exception paths.
      RetValue = WelmeviaValidation.Validating.GetStringValue(CmSelect.ExecuteScalar(), "")

    Catch sqlExc As SqlException
      With Err_
        .ErrDesc = sqlExc.Message
        .ErrNumber = Err.Number & "/" & sqlExc.ErrorCode
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SE_OutputLetter_WordFilePath"
      End With
    Catch ex As Exception
      With Err_
        .ErrDesc = Err.Description
        .ErrNumber = Err.Number
        .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SE_OutputLetter_WordFilePath"
      End With
    Finally
      CmSelect = Nothing
      If cnSelect.State = ConnectionState.Open Then
        cnSelect.Close()
      End If
    End Try
    Return RetValue
  End Function
#End Region

End Class
End Namespace
