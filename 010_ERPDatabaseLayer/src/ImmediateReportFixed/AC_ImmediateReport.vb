' Holds fixed report queries for the accounting module as SQL text; nothing is executed here. The
' query lists a company's accounts for one financial year with level titles and group
' classification, and its text goes through ImmediateReport.ReplaceGeneralParameters before it is
' returned.
Namespace ImmediateReportFixed
    Public Class AC_ImmediateReport

        Const ClassFullName_ As String = "ERP_DatabaseLayer.ImmediateReportFixed.AC_ImmediateReport."

#Region "Report Fixed"

        ''' <summary>
        ''' Group, account type, detailed type and group-nature columns come from the account's own
        ''' group at RowLevel 1, and for deeper levels from the group of AT2, the tree row reached
        ''' through the RowLevel 1 entry in AC_AccountTreePath. All joins are LEFT, so a missing
        ''' path or group gives NULL columns instead of dropping the account.
        ''' </summary>
        Function AC_AccountTree_All_Acounts() As String
            Dim SQL_ As String = ""

            SQL_ &= "SELECT TOP(999999999) A.RowID AS [کد سیستمی]" & vbCrLf
            SQL_ &= ",A.FullRowCode AS [کد کامل]" & vbCrLf
            SQL_ &= ",A.FullRowName AS [نام کامل]" & vbCrLf
            SQL_ &= ",A.RowCode AS [کد]" & vbCrLf
            SQL_ &= ",A.RowName AS [نام]" & vbCrLf
            SQL_ &= ",A.RowLevel AS [سطح حساب]" & vbCrLf
            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN N'کل'" & vbCrLf
            SQL_ &= "WHEN A.RowLevel = 2 THEN N'معین'" & vbCrLf
            ' Levels above 2 are numbered from 1: level 4 shows the title followed by 4 - 2 = 2. A
            ' RowLevel that is NULL or below 1 matches no branch and gives NULL.
            SQL_ &= "WHEN A.RowLevel > 2 THEN N'تفصیلی سطح ' + CAST((A.RowLevel - 2) AS NVARCHAR(100))" & vbCrLf
            SQL_ &= "END AS [عنوان سطح حساب]" & vbCrLf

            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN AG.RowCode" & vbCrLf
            SQL_ &= "WHEN A.RowLevel > 1 THEN AG2.RowCode" & vbCrLf
            SQL_ &= "END AS [کد گروه]" & vbCrLf

            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN AG.RowName" & vbCrLf
            SQL_ &= "WHEN A.RowLevel > 1 THEN AG2.RowName" & vbCrLf
            SQL_ &= "END AS [نام گروه]" & vbCrLf

            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN FAT.RowName" & vbCrLf
            SQL_ &= "WHEN A.RowLevel > 1 THEN FAT2.RowName" & vbCrLf
            SQL_ &= "END AS [نوع حساب]" & vbCrLf

            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN FATL2.RowName" & vbCrLf
            SQL_ &= "WHEN A.RowLevel > 1 THEN FATL22.RowName" & vbCrLf
            SQL_ &= "END AS [نوع حساب دقیق تر]" & vbCrLf

            SQL_ &= ",CASE WHEN A.RowLevel = 1 THEN AGT.RowName" & vbCrLf
            SQL_ &= "WHEN A.RowLevel > 1 THEN AGT2.RowName" & vbCrLf
            SQL_ &= "END AS [ماهیت گروه]" & vbCrLf

            SQL_ &= "FROM AC_AccountTree A" & vbCrLf
            ' Only the path entry at RowLevel 1 is joined, so each account matches at most that
            ' one ancestor row, which becomes AT2.
            SQL_ &= "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbCrLf
            SQL_ &= "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf

            SQL_ &= "LEFT JOIN AC_AccountGroup AG ON A.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountType FAT ON AG.AC_Fix_AccountType_ID = FAT.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountGroupType AGT ON AG.AC_Fix_AccountGroupType_ID = AGT.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountTypeLevel2 FATL2 ON AG.AC_Fix_AccountTypeLevel2_ID = FATL2.RowID" & vbCrLf

            SQL_ &= "LEFT JOIN AC_AccountGroup AG2 ON AT2.AC_AccountGroup_ID = AG2.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountType FAT2 ON AG2.AC_Fix_AccountType_ID = FAT2.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountGroupType AGT2 ON AG2.AC_Fix_AccountGroupType_ID = AGT2.RowID" & vbCrLf
            SQL_ &= "LEFT JOIN AC_Fix_AccountTypeLevel2 FATL22 ON AG2.AC_Fix_AccountTypeLevel2_ID = FATL22.RowID" & vbCrLf

            ' @GN_Company_ID and @AC_FinancialYear_ID stay as placeholders; this method binds no
            ' values for them.
            SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf

            ' Only RowLevel is sorted, so the order of accounts within one level is not fixed.
            SQL_ &= "ORDER BY A.RowLevel ASC" & vbCrLf

            SQL_ &= "" & vbCrLf

            Return ImmediateReport.ReplaceGeneralParameters(SQL_)

        End Function

#End Region

    End Class
End Namespace
