''' <summary>
''' The programs' shared state: connection strings, the current company, user and financial year,
''' the company's settings and the last error. The program's start fills it; the data layer (010)
''' reads it through Imports ERP_Common.PublicVariables or as PublicVariables.X.
''' </summary>
Public Module PublicVariables

#Region " Errors "
    ''' <summary>
    ''' The data layer's methods write the error they caught here and return; the form then calls
    ''' Err_.MsgErr or reads Err_.ErrDesc.
    ''' </summary>
    Public Err_ As New AppErrors
#End Region

#Region " Connection "
    ''' <summary>
    ''' The ERP database (SqlClient connection string).
    ''' </summary>
    Public CnString As String = ""
    ''' <summary>
    ''' The ERP's file database (photos and signatures).
    ''' </summary>
    Public CnStringFileDB As String = ""
    ''' <summary>
    ''' The insurance data file (OleDb connection string).
    ''' </summary>
    Public CnString_InsuranceData As String = ""

    ''' <summary>
    ''' Command timeouts in seconds: S for short statements (SqlCommand's own default), L for long
    ''' ones, CnCmdTimeOutVal for the loan grant's batch, and MaxDBCommandTimeout 0, which
    ''' SqlCommand takes as no limit.
    ''' </summary>
    Public CommandTimeOut_S As Integer = 30
    Public CommandTimeOut_L As Integer = 600
    Public CnCmdTimeOutVal As Integer = 600
    Public MaxDBCommandTimeout As Integer = 0

    ''' <summary>
    ''' Values for WelmeviaSQL.SQL_Builder.Build_Update_Command: the marker tells the builder to put
    ''' the rest inline as SQL instead of binding it as a value.
    ''' </summary>
    Public Const Sql_GetDate As String = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Sql_Keyword & " GETDATE() "
    Public Const Sql_Increment As String = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Sql_Keyword & " (RowUpdateVersion + 1) "
#End Region

#Region " Current company, user and financial year "
    Public Class CompanyInfo
        Public RowID As Integer = -1
        Public RowName As String = ""
        Public RowDesc As String = ""
    End Class

    Public Class UserInfo
        Public RowID As Integer = -1
        Public RowName As String = ""
        Public RowDesc As String = ""
        Public UserLoginName As String = ""
        Public IsAdmin As Boolean = False
        Public IsActive As Boolean = False
    End Class

    Public Class FinancialYearInfo
        Public RowID As Integer = -1
        Public FDateStart As String = ""
        Public FDateEnd As String = ""
    End Class

    ''' <summary>
    ''' Filled by GN_AppSetting.Load_AppSettings_In_PublicVariables for the current company.
    ''' </summary>
    Public Class AppSettingsInfo
        Public IsDecimalPlaceInMoney As Boolean = False
        Public DecimalPlaceInMoney As Integer = 0
    End Class

    Public CurrentCompanyInfo_ As New CompanyInfo
    Public CurrentUserInfo_ As New UserInfo
    Public CurrentFinancialYearInfo_ As New FinancialYearInfo
    Public AppSettings_ As New AppSettingsInfo

    ''' <summary>
    ''' Today's Persian date ("yyyy/mm/dd") as the database server gives it; set by the program.
    ''' </summary>
    Public FDate_Server As String = ""
#End Region

#Region " Language, customer and brand "
    Public CurrentLanguage As Enums.Language = Enums.Language.Persian
    Public CurrentCustomer As Enums.SpecialCustomers = Enums.SpecialCustomers.None
    Public CurrentBrand As Enums.Brands = Enums.Brands.راهکار

    ''' <summary>
    ''' Suffix of the column alias that carries a referenced row's name (CM_Good_ID_N ...).
    ''' </summary>
    Public Const ExtendedLanguageCharName As String = "_N"

    ''' <summary>
    ''' HKEY_CURRENT_USER subkey that holds SupportStartFDate.
    ''' </summary>
    Public RegisteryKeyLocationToRead As String = "Software\ERP"
#End Region

End Module
