' Reads per-company settings from the GN_AppSetting table for payroll, the SMS web service and
' account-float features, and supplies two fixed insurance rates. Each database getter seeds its
' result with a default and opens a fresh SqlConnection from CnString. It then runs a one-column
' SELECT filtered by the current company's RowID and passes the ExecuteScalar result through a
' WelmeviaValidation helper given the same default. No getter throws to its caller: failures are
' written to the shared Err_ object and the seeded default is returned. The getters share only
' CnString, CurrentCompanyInfo_ and Err_, so no call order is required.
Imports System.Data.SqlClient
Imports ERP_Common

Namespace General
Partial Public Class GN_AppSetting

    ''' <summary>
    ''' Returns the stored rows-per-page count for the current company, or 10 when the read fails.
    ''' Every database getter below repeats these same steps, so the step comments here apply to
    ''' them too.
    ''' </summary>
    Public Function Get_BN_CountRadifsPerPage() As Integer
        ' Assigning the function name first means a Catch exit returns 10 rather than 0, because
        ' the assignment at the end of the Try is the only other write to the result.
        Get_BN_CountRadifsPerPage = 10

        ' Each call opens and closes its own connection, so reading several settings costs one
        ' round trip per setting, and nothing is cached between calls.
        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            ' READ UNCOMMITTED lets the read proceed without waiting on locks held by writers of
            ' GN_AppSetting. The cost is that it may return a change that is later rolled back.
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT BN_CountRadifsPerPage " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            ' The filter expects one settings row per company. With several rows, ExecuteScalar
            ' takes the first column of whichever row comes first; with none, it yields Nothing.
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            ' Open sits inside the Try, so an unreachable server or a bad CnString lands in a
            ' Catch and the default is returned.
            cn.Open()
            ComGN_AppSetting.Connection = cn
            ' CommandTimeout is in seconds, so 2000 lets the query run about 33 minutes (2000 /
            ' 60) before a timeout SqlException is raised.
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ' The company id is bound as a parameter whose type is inferred from
            ' CurrentCompanyInfo_.RowID, so the query text never changes. If CurrentCompanyInfo_
            ' is Nothing, the resulting exception goes to the general Catch and 10 is returned.
            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' The second argument repeats the seeded default, so the helper's fallback and the
            ' Catch path agree on 10.
            Get_BN_CountRadifsPerPage = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ComGN_AppSetting.ExecuteScalar, 10)

        Catch ex As SqlException
            ' For database errors, ErrNumber joins VB's Err.Number and the SqlException's
            ' ErrorCode with a slash. ErrRutine names this method so a logged error can be traced
            ' to the setting that failed.
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_CountRadifsPerPage"
        Catch ex As Exception
            ' Any other exception is recorded through VB's Err object, which the Catch fills from
            ' the caught exception. Here ErrNumber carries no slash part, so the two error kinds
            ' can be told apart by format.
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_CountRadifsPerPage"
        Finally
            ' Setting the variable to Nothing only drops the reference; the connection is what
            ' gets closed next.
            ComGN_AppSetting = Nothing
            ' Close runs only when the connection reached the Open state, which covers both the
            ' normal path and failures raised after Open succeeded.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' The employer rate is a fixed 23 in percent form and is not read from GN_AppSetting, so
    ''' changing it means changing this code. As a fraction it is 0.23, which gives 230 on a base of
    ''' 1000.
    ''' </summary>
    Public Function Get_PY_InsuranceEmployer_RateInPercent() As Decimal
        Return 23
    End Function

    ''' <summary>
    ''' The worker rate is a fixed 7 percent, which gives 70 on a base of 1000. Together with the
    ''' employer rate, the two shares come to 30 percent of the same base.
    ''' </summary>
    Public Function Get_PY_InsuranceWorker_RateInPercent() As Decimal
        Return 7
    End Function
    ''' <summary>
    ''' Reads PY_DSK_ID as text. Seeding with "" makes a failed read or missing row look the same as
    ''' an empty stored value unless Err_ is checked.
    ''' </summary>
    Public Function Get_PY_DSK_ID() As String
        Get_PY_DSK_ID = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT PY_DSK_ID " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' GetStringValue receives "" as its fallback, matching the seeded result.
            Get_PY_DSK_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_ID"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same read steps as Get_PY_DSK_ID, applied to the PY_DSK_NAME column.
    ''' </summary>
    Public Function Get_PY_DSK_NAME() As String
        Get_PY_DSK_NAME = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT PY_DSK_NAME " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_PY_DSK_NAME = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_NAME"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_NAME"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same steps for PY_DSK_FARM. A blank result may mean either an empty column or a failed read,
    ''' and only Err_ tells them apart.
    ''' </summary>
    Public Function Get_PY_DSK_FARM() As String
        Get_PY_DSK_FARM = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT PY_DSK_FARM " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_PY_DSK_FARM = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_FARM"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_FARM"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same steps for PY_DSK_ADRS. Because each of these four getters uses its own connection and a
    ''' READ UNCOMMITTED read, values fetched one after another may reflect different moments of a
    ''' concurrent update.
    ''' </summary>
    Public Function Get_PY_DSK_ADRS() As String
        Get_PY_DSK_ADRS = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT PY_DSK_ADRS " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_PY_DSK_ADRS = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_ADRS"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_PY_DSK_ADRS"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the SMS web service user name for the current company. An empty result can mean an
    ''' unset value or a failed read.
    ''' </summary>
    Public Function Get_SMSWebServiceUserName() As String
        Get_SMSWebServiceUserName = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT SMSWebServiceUserName " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_SMSWebServiceUserName = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServiceUserName"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServiceUserName"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the password column exactly as converted by GetStringValue, with no further
    ''' transformation in this method, or "" on any failure.
    ''' </summary>
    Public Function Get_SMSWebServicePassword() As String
        Get_SMSWebServicePassword = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT SMSWebServicePassword " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_SMSWebServicePassword = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServicePassword"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServicePassword"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the dedicated sender number as a String. Text values therefore keep any leading zeros
    ''' or sign characters that a numeric conversion would drop.
    ''' </summary>
    Public Function Get_SMSWebServiceDedicatedNumber() As String
        Get_SMSWebServiceDedicatedNumber = ""

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT SMSWebServiceDedicatedNumber " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            Get_SMSWebServiceDedicatedNumber = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(ComGN_AppSetting.ExecuteScalar, "")

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServiceDedicatedNumber"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SMSWebServiceDedicatedNumber"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored SMS sending-mechanism code. -1 seeds both the Catch path and the helper's
    ''' fallback, so a caller can test for -1 as a single "no usable value" marker.
    ''' </summary>
    Public Function Get_SendSMS_Mechanism() As Integer
        Get_SendSMS_Mechanism = -1

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT SendSMS_Mechanism " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' Any conversion of the helper's result to Integer happens on this line inside the
            ' Try, so a failure there is caught and -1 is returned.
            Get_SendSMS_Mechanism = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ComGN_AppSetting.ExecuteScalar, -1)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SendSMS_Mechanism"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SendSMS_Mechanism"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the flag for automatic account-float handling of persons. False is both the seed and
    ''' the fallback, so a failed read behaves the same as the feature being off.
    ''' </summary>
    Public Function Get_IsAuto_AC_AccountFloat_For_GN_Person() As Boolean
        Get_IsAuto_AC_AccountFloat_For_GN_Person = False

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT IsAuto_AC_AccountFloat_For_GN_Person " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' GetBooleanValue receives False as its fallback, matching the seeded result.
            Get_IsAuto_AC_AccountFloat_For_GN_Person = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(ComGN_AppSetting.ExecuteScalar, False)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_GN_Person"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_GN_Person"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the group id stored next to the flag above, returned as a Long. The flag and the id
    ''' come from two separate calls, each on its own connection, so reading both takes two round
    ''' trips.
    ''' </summary>
    Public Function Get_IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID() As Long
        Get_IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID = -1

        Dim cn As New SqlConnection(CnString)
        Dim ComGN_AppSetting As New SqlCommand

        Try
            Dim SelStr As String = ""
            SelStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelStr &= "SELECT IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID " & vbCrLf
            SelStr &= "FROM GN_AppSetting A" & vbCrLf
            SelStr &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SelStr &= "" & vbCrLf

            cn.Open()
            ComGN_AppSetting.Connection = cn
            ComGN_AppSetting.CommandTimeout = 2000
            ComGN_AppSetting.CommandType = CommandType.Text
            ComGN_AppSetting.CommandText = SelStr

            ComGN_AppSetting.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            ' -1 is handed to the helper as its fallback, matching the seed, so the helper path
            ' and the Catch path both yield -1.
            Get_IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(ComGN_AppSetting.ExecuteScalar, -1)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ' Each ErrRutine string is written out by hand, so renaming a method requires updating
            ' both of its Catch branches to keep logged names accurate.
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_IsAuto_AC_AccountFloat_For_GN_Person_AC_AccountFloatGroup_ID"
        Finally
            ComGN_AppSetting = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
    End Function
End Class
End Namespace
