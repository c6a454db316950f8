' Reads single per-company settings from the GN_AppSetting table: several template file paths
' (Word and Excel variants) and one alert flag. Every function follows the same path: it builds a
' one-column SELECT, opens its own SqlConnection from CnString, filters by the current company's
' RowID, and reads the scalar result. No state is kept between calls, so the functions can be
' called in any order. On any exception the details go into the shared Err_ object instead of
' being thrown, and the caller gets the initial default ("" or False).
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace General
Partial Public Class GN_AppSetting

#Region "Constants"

#End Region

#Region "Get"

    ''' <summary>
    ''' Returns the SK_CertificateH_WordFilePath column for the current company. The value passes
    ''' through GetStringValue with "" as its second argument. An exception leaves the result at ""
    ''' and only records details in Err_.
    ''' </summary>
    Public Function Get_SK_CertificateH_WordFilePath() As String
        ' Starts at "" so that any path that skips the assignment (an exception thrown before or
        ' during ExecuteScalar) returns an empty string.
        Dim value As String = ""
        ' Each call makes and closes its own connection. No connection or transaction is shared
        ' with other methods, so a caller's open transaction does not cover this read.
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            ' READ UNCOMMITTED lets the read skip waiting on locks held by other sessions, at the
            ' cost of possibly seeing a setting another session has written but not yet committed.
            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_WordFilePath " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            ' The company filter uses a parameter rather than string concatenation. If more than
            ' one row matches, ExecuteScalar uses only the first row returned, and its order is
            ' not fixed because there is no ORDER BY.
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            ' Opening inside the Try sends a failed connection (bad CnString, server unreachable)
            ' to the Catch blocks, so it produces "" instead of an exception.
            cn.Open()
            With cmd
                .Connection = cn
                ' CommandTimeout is in seconds, so this single-value query may block for up to
                ' 2000 seconds before the SqlException branch runs.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                ' The company ID is read from CurrentCompanyInfo_ at call time. Switching the
                ' current company between calls changes which row later calls read.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' ExecuteScalar returns Nothing when no row matches the company, DBNull when the
                ' column is NULL, and otherwise the first column of the first row. All three go to
                ' GetStringValue with "" as its second argument.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            ' SQL Server errors keep the provider message. The number joins the VB Err.Number and
            ' the SqlException ErrorCode with a slash, for example "5/-2146232060".
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath"
            End With
        Catch ex As Exception
            ' Non-SQL failures are described through the VB Err object, which a Catch block fills
            ' from the caught exception. ErrRutine names this function so the logged entry can be
            ' traced back.
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath"
            End With
        Finally
            cmd = Nothing
            ' The State check skips Close when Open itself failed. The connection is closed in
            ' both the success and failure cases.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' The caller cannot tell a missing row, a NULL column or a caught error apart from the
        ' return value alone. Inspecting Err_ is the only way to see a failure.
        Return value
    End Function
    ''' <summary>
    ''' Same lookup as Get_SK_CertificateH_WordFilePath but for the
    ''' SK_CertificateH_WordFilePath_PishNevis column, with the same "" result on failure.
    ''' </summary>
    Public Function Get_SK_CertificateH_WordFilePath_PishNevis() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            ' Only the selected column differs from the other string getters. Renaming the column
            ' in the table requires changing this literal and nothing else in the method.
            strSQL &= "SELECT SK_CertificateH_WordFilePath_PishNevis " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' With no GN_AppSetting row for the company, ExecuteScalar yields Nothing and the
                ' result comes from GetStringValue with "" as its second argument.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_PishNevis"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_PishNevis"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads SK_CertificateH_WordFilePath_DefaultTemplate for the current company through the same
    ''' open, query, convert, and close sequence.
    ''' </summary>
    Public Function Get_SK_CertificateH_WordFilePath_DefaultTemplate() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_WordFilePath_DefaultTemplate " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The raw value goes through GetStringValue with "" as its second argument. The
                ' function does no check that the path exists or names a file.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplate"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplate"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads the second default Word template column,
    ''' SK_CertificateH_WordFilePath_DefaultTemplate_2. It is independent of the first template
    ''' getter and can be called without it.
    ''' </summary>
    Public Function Get_SK_CertificateH_WordFilePath_DefaultTemplate_2() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_WordFilePath_DefaultTemplate_2 " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' Conversion failures inside GetStringValue would be caught by the general Catch
                ' below and leave "" as the result.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplate_2"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_WordFilePath_DefaultTemplate_2"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Returns SK_CertificateH_ExcelFilePath, the Excel counterpart of the Word path getter, for
    ''' the company identified by CurrentCompanyInfo_.RowID.
    ''' </summary>
    Public Function Get_SK_CertificateH_ExcelFilePath() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_ExcelFilePath " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                ' AddWithValue infers the parameter's SQL type from the .NET type of RowID, so the
                ' column comparison follows whatever type RowID has.
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads SK_CertificateH_ExcelFilePath_PishNevis. Like the other getters, it opens a fresh
    ''' connection per call, so reading several settings costs one round trip each.
    ''' </summary>
    Public Function Get_SK_CertificateH_ExcelFilePath_PishNevis() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_ExcelFilePath_PishNevis " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Err_ is overwritten on each failure and is not cleared on success. A value left
                ' there may come from an earlier call.
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_PishNevis"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_PishNevis"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads SK_CertificateH_ExcelFilePath_DefaultTemplate. An empty result can mean no company
    ''' row, a NULL column, or a caught error.
    ''' </summary>
    Public Function Get_SK_CertificateH_ExcelFilePath_DefaultTemplate() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_ExcelFilePath_DefaultTemplate " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The single scalar result is converted in place. No reader is left open, so the
                ' connection can close in Finally without draining results.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_DefaultTemplate"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_DefaultTemplate"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads the second Excel default template column,
    ''' SK_CertificateH_ExcelFilePath_DefaultTemplate_2, for the current company.
    ''' </summary>
    Public Function Get_SK_CertificateH_ExcelFilePath_DefaultTemplate_2() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_CertificateH_ExcelFilePath_DefaultTemplate_2 " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_DefaultTemplate_2"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_CertificateH_ExcelFilePath_DefaultTemplate_2"
            End With
        Finally
            ' Setting cmd to Nothing only drops the reference. The connection itself is released
            ' by the Close on the next line.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' The only Boolean getter here. It reads BN_IsSystemAlertsActive and returns False when the
    ''' row is missing, the column is NULL, or an error is caught, so failure and "inactive" look
    ''' the same.
    ''' </summary>
    Public Function Get_BN_IsSystemAlertsActive() As Boolean
        ' False is the fallback for every path that skips the assignment below.
        Dim value As Boolean = False
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT BN_IsSystemAlertsActive " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' GetBooleanValue receives False as its second argument instead of "". Any
                ' conversion of a bit value to Boolean happens inside that helper.
                value = GetBooleanValue(.ExecuteScalar(), False)
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                ' The routine name is what separates this flag's failures from the path getters'
                ' failures in Err_.
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSystemAlertsActive"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_BN_IsSystemAlertsActive"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Reads SK_OutputLetter_WordFilePath, a Word path setting outside the certificate group, using
    ''' the same per-company lookup and "" fallback.
    ''' </summary>
    Public Function Get_SK_OutputLetter_WordFilePath() As String
        Dim value As String = ""
        Dim cn As New SqlConnection(CnString)
        Dim cmd As New SqlCommand
        Try
            Dim strSQL As String = ""

            strSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            strSQL &= "SELECT SK_OutputLetter_WordFilePath " & ControlChars.NewLine
            strSQL &= "FROM GN_AppSetting A" & ControlChars.NewLine
            strSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & ControlChars.NewLine
            strSQL &= "" & ControlChars.NewLine

            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = strSQL

                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The result is whatever the column holds after GetStringValue. Callers that open
                ' the file must handle "" and paths that do not exist.
                value = GetStringValue(.ExecuteScalar(), "")
            End With
        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_OutputLetter_WordFilePath"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = "ERP_DatabaseLayer.General.GN_AppSetting.Get_SK_OutputLetter_WordFilePath"
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' Returns the converted path, or "" when the Try block did not reach the assignment.
        Return value
    End Function
#End Region

End Class
End Namespace
