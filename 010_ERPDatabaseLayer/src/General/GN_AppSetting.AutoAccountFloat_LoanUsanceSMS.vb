' Reads single columns from the current company's row in GN_AppSetting, one public function per
' column, returning a Boolean, Int64, Integer or String. Every function takes the same path: it
' opens a fresh connection from CnString, runs a one-column SELECT filtered by
' CurrentCompanyInfo_.RowID under READ UNCOMMITTED, converts the scalar with a helper, and closes
' the connection in Finally. No exception leaves these functions. Failures are written into the
' shared Err_ object and the function returns its initial default, so a caller has to inspect Err_
' to tell a failure from a stored value. The functions never reset Err_, so details from an
' earlier failure stay there after a later successful call.
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables

Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace General
    Partial Public Class GN_AppSetting


#Region "Structure members"


#End Region


#Region "Converted Methods"


        ''' <summary>
        ''' Returns the IsAuto_AC_AccountFloat_For_CM_Good flag for the current company. It returns
        ''' False both when the stored flag is off and when the query fails, so a False result alone
        ''' does not tell the two apart.
        ''' </summary>
        Public Function Get_IsAuto_AC_AccountFloat_For_CM_Good() As Boolean

            ' Starts as False and is overwritten only by a successful conversion, which makes it
            ' the value returned after any caught exception.
            Dim R_Val As Boolean = False

            ' A new connection is created on each call and released in Finally, so no connection
            ' is held between setting reads.
            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                ' The isolation statement runs in the same batch as the SELECT, so the read does
                ' not wait for locks held by writers of GN_AppSetting and may see uncommitted
                ' values.
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT IsAuto_AC_AccountFloat_For_CM_Good " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                ' The company filter is the only condition. ExecuteScalar takes the first column
                ' of the first row, so if several rows share a GN_Company_ID, which one is
                ' returned is not fixed because there is no ORDER BY. With no matching row,
                ' ExecuteScalar returns Nothing.
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Appends only a line break, which leaves the statement's meaning unchanged.
                Sql_TEXT &= "" & vbCrLf

                ' If Open throws, the handlers record the error, and Finally then sees a closed
                ' connection and skips Close.
                myCn.Open()

                cmd.Connection = myCn
                ' CommandTimeout is in seconds, so 2000 lets the query run for about 33 minutes
                ' (2000 / 60 ≈ 33.3) before a timeout SqlException is raised.
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                ' The company key is read from the shared CurrentCompanyInfo_ at call time, so the
                ' result follows whichever company is current when the function runs. AddWithValue
                ' infers the parameter's SQL type from the .NET type of RowID.
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The raw scalar, which may be Nothing or DBNull, goes to GetBooleanValue together
                ' with False, the same default R_Val started with.
                R_Val = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                ' SqlException must be caught before the general Exception handler below, which
                ' would otherwise take it. This branch keeps the provider's own message.
                Err_.ErrDesc = ex.Message
                ' ErrNumber becomes text made of Err.Number, a slash, then the exception's
                ' ErrorCode, so both the Visual Basic error number and the provider's code are
                ' kept.
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_CM_Good"

            Catch ex As Exception
                ' Non-SQL failures are described through the Visual Basic Err object, which is
                ' filled from the exception caught by this handler.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                ' ErrRutine holds the fully qualified routine name, so a caller inspecting Err_
                ' can see which setting read failed.
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_CM_Good"
            Finally
                ' Finally runs after success and after either handler. The connection is closed
                ' only if Open had succeeded.
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            ' This line is also reached after either handler, since neither rethrows, so the
            ' caller always gets a value.
            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID setting as an
        ''' Int64, or -1 when the query fails. A caller comparing against -1 cannot separate a
        ''' failed read from a stored -1 without checking Err_.
        ''' </summary>
        Public Function Get_IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID() As Int64

            Dim R_Val As Int64 = -1

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' Follows the same conversion pattern as the Boolean reads, but through
                ' GetNumericValue, with -1 as the default to match R_Val's starting value.
                R_Val = GetNumericValue(cmd.ExecuteScalar, -1)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_CM_Good_AC_AccountFloatGroup_ID"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the WH_IsCanEdit_Auto_InputDocH flag for the current company, or False on
        ''' failure. It differs from the other Boolean reads only in the selected column and the
        ''' ErrRutine text.
        ''' </summary>
        Public Function Get_WH_IsCanEdit_Auto_InputDocH() As Boolean

            Dim R_Val As Boolean = False

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The column name must match GN_AppSetting exactly. A misspelled column raises a
                ' SqlException that is caught below, leaving the result False.
                Sql_TEXT &= "SELECT WH_IsCanEdit_Auto_InputDocH " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                R_Val = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanEdit_Auto_InputDocH"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanEdit_Auto_InputDocH"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the WH_IsCanDelete_Auto_InputDocH flag, or False on failure. It is read
        ''' separately from the edit flag, so the two flags come from different queries and can
        ''' reflect different moments if the row changes between calls.
        ''' </summary>
        Public Function Get_WH_IsCanDelete_Auto_InputDocH() As Boolean

            Dim R_Val As Boolean = False

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT WH_IsCanDelete_Auto_InputDocH " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                R_Val = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanDelete_Auto_InputDocH"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_WH_IsCanDelete_Auto_InputDocH"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns SK_ReceiptH_DocNo_Mechanisem as an Integer, with 0 as both the starting value
        ''' and the helper default. This code passes the stored number through without interpreting
        ''' it.
        ''' </summary>
        Public Function Get_SK_ReceiptH_DocNo_Mechanisem() As Integer

            Dim R_Val As Integer = 0

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT SK_ReceiptH_DocNo_Mechanisem " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' GetNumericValue receives 0 here, so a failed read and a conversion that falls
                ' back both surface as the same 0 that R_Val started with.
                R_Val = GetNumericValue(cmd.ExecuteScalar, 0)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_DocNo_Mechanisem"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_DocNo_Mechanisem"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero, defaulting to 10 rather than 0. A
        ''' failed read therefore yields 10, which a caller cannot tell apart from a stored 10
        ''' without checking Err_.
        ''' </summary>
        Public Function Get_SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero() As Integer

            Dim R_Val As Integer = 10

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' 10 is also passed as the helper default, which keeps the helper's fallback equal
                ' to the error-path value set above.
                R_Val = GetNumericValue(cmd.ExecuteScalar, 10)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_ReceiptH_DocNo_Mechanisem_PadLeft_Zero"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the BN_IsSendSMS_For_BN_LoanUsance flag for the current company, or False when
        ''' the query fails.
        ''' </summary>
        Public Function Get_BN_IsSendSMS_For_BN_LoanUsance() As Boolean

            Dim R_Val As Boolean = False

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT BN_IsSendSMS_For_BN_LoanUsance " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                R_Val = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSendSMS_For_BN_LoanUsance"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSendSMS_For_BN_LoanUsance"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the BN_LoanUsance_SMS_Text_A text for the current company, or an empty string
        ''' when the query fails.
        ''' </summary>
        Public Function Get_BN_LoanUsance_SMS_Text_A() As String

            Dim R_Val As String = ""

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT BN_LoanUsance_SMS_Text_A " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' GetStringValue receives an empty string as its default, matching R_Val's
                ' starting value, so the error path returns an empty string and never Nothing.
                R_Val = GetStringValue(cmd.ExecuteScalar, "")

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanUsance_SMS_Text_A"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanUsance_SMS_Text_A"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the BN_LoanUsance_SMS_Text_B text. It runs its own query on its own connection,
        ''' separate from Text_A, so fetching both texts takes two round trips.
        ''' </summary>
        Public Function Get_BN_LoanUsance_SMS_Text_B() As String

            Dim R_Val As String = ""

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT BN_LoanUsance_SMS_Text_B " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' Same conversion as Text_A, with the empty string passed as the default.
                R_Val = GetStringValue(cmd.ExecuteScalar, "")

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanUsance_SMS_Text_B"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_LoanUsance_SMS_Text_B"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function

        ''' <summary>
        ''' Returns the BN_IsSMSForNewCustomer flag for the current company, or False on failure.
        ''' Like the other functions, it leaves Err_ untouched when the read succeeds.
        ''' </summary>
        Public Function Get_BN_IsSMSForNewCustomer() As Boolean

            Dim R_Val As Boolean = False

            Dim myCn As New SqlConnection(CnString)
            Dim cmd As New SqlCommand

            Dim Sql_TEXT As String

            Try
                Sql_TEXT = ""
                Sql_TEXT &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_TEXT &= "SELECT BN_IsSMSForNewCustomer " & vbCrLf
                Sql_TEXT &= "FROM GN_AppSetting A" & vbCrLf
                Sql_TEXT &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_TEXT &= "" & vbCrLf

                myCn.Open()

                cmd.Connection = myCn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_TEXT
                cmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The conversion default is False, which equals R_Val's initial value, so
                ' success-without-value and failure both yield False.
                R_Val = GetBooleanValue(cmd.ExecuteScalar, False)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForNewCustomer"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSMSForNewCustomer"
            Finally
                cmd = Nothing
                If myCn.State = ConnectionState.Open Then
                    myCn.Close()
                End If
            End Try

            Return R_Val
        End Function


#End Region


    End Class

End Namespace
