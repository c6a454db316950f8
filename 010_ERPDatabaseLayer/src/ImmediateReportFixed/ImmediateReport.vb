' Substitutes the current company, financial year and user row IDs, held in PublicVariables, into
' a report's select text wherever their placeholder tokens appear.
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Namespace ImmediateReportFixed
Public Class ImmediateReport
    Const ClassFullName_ As String = "ERP_DatabaseLayer.ImmediateReportFixed.ImmediateReport."
    Public Shared Function ReplaceGeneralParameters(ByVal SelectStatement_ As String) As String
        ' Each token is checked with a case-sensitive Contains before replacing, so a statement
        ' holding none of the tokens comes back unchanged.
        If SelectStatement_.Contains("@GN_Company_ID") Then
            ' Every occurrence becomes the ID's text, e.g. "Company = @GN_Company_ID" with RowID 3
            ' yields "Company = 3".
            SelectStatement_ = Validating.GetStringValue(Replace(SelectStatement_, "@GN_Company_ID", CStr(PublicVariables.CurrentCompanyInfo_.RowID)), "")
        End If
        If SelectStatement_.Contains("@AC_FinancialYear_ID") Then
            SelectStatement_ = Validating.GetStringValue(Replace(SelectStatement_, "@AC_FinancialYear_ID", CStr(PublicVariables.CurrentFinancialYearInfo_.RowID)), "")
        End If
        If SelectStatement_.Contains("@SC_UserInfo_ID") Then
            SelectStatement_ = Validating.GetStringValue(Replace(SelectStatement_, "@SC_UserInfo_ID", CStr(PublicVariables.CurrentUserInfo_.RowID)), "")
        End If
        Return SelectStatement_
    End Function
End Class
End Namespace
