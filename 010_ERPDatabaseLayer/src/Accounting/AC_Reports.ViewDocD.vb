Imports System.Data.SqlClient
Imports WelmeviaLibrary.Msg
Imports ERP_Common.PublicVariables
Imports ERP_Common.FarsiLibrary.Utils
Imports ERP_Common

Namespace Accounting
Partial Public Class AC_Reports

    ''' <summary>
    ''' Returns every detail line of header AC_DocH_ID_ in the current company and financial year.
    ''' Each line carries all AC_DocD columns plus the code and name of its account, expense center,
    ''' project and account float, ordered by SortInDocH. The LEFT JOINs keep lines whose references
    ''' are null; their code and name columns then come back null.
    ''' </summary>
    Public Function ViewDocD_AccountLastLevel(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM_ As New SqlClient.SqlCommand
        Try

            Dim _Sql As String = ""
            _Sql &= "SELECT A.*" & vbCrLf
            _Sql &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            _Sql &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            _Sql &= ",EC.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            _Sql &= ",EC.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            _Sql &= ",P.FullRowCode AS AC_Project_ID_C" & vbCrLf
            _Sql &= ",P.FullRowName AS AC_Project_ID_N" & vbCrLf
            _Sql &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            _Sql &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_ExpenseCenter EC ON A.AC_ExpenseCenter_ID = EC.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_Project P ON A.AC_Project_ID = P.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            _Sql &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID )" & vbCrLf
            _Sql &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID )" & vbCrLf
            _Sql &= "AND (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            _Sql &= "" & vbCrLf
            _Sql &= "" & vbCrLf

            ' Where_ sits after WHERE (1=1) and before ORDER BY, so it must be empty or start with
            ' AND. It can use any column of Q, including the AC_DocD columns from A.*.
            Dim _SqlAll As String = ""
            _SqlAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            _SqlAll &= "SELECT * FROM " & vbCrLf
            _SqlAll &= "(" & _Sql & ")Q" & vbCrLf
            _SqlAll &= "WHERE (1=1) " & vbCrLf
            _SqlAll &= Where_ & vbCrLf

            ' SortInDocH reaches Q through A.*, so lines come back in their stored order within
            ' the header.
            _SqlAll &= "ORDER BY Q.SortInDocH ASC" & vbCrLf


            CN_.Open()

            CM_.Connection = CN_
            CM_.CommandType = CommandType.Text
            CM_.CommandTimeout = 2000
            CM_.CommandText = _SqlAll

            ' Company and year come from PublicVariables, so lines of the same header id under
            ' another company or year are not returned.
            With CM_.Parameters
                .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
            End With

            DA_.SelectCommand = CM_

            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Uses the same columns and order as ViewDocD_AccountLastLevel, but picks lines by
    ''' AC_Fix_AutoDoc_ID and AutoDocID within the current company. There is no financial-year
    ''' condition, so matching lines from any year are returned.
    ''' </summary>
    Public Function ViewDocD_AccountLastLevel_By_AutoDocID(ByVal AutoDocID_ As Long, ByVal AC_Fix_AutoDoc_ID_ As Enums.AC_Fix_AutoDoc, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM_ As New SqlClient.SqlCommand
        Try

            Dim _Sql As String = ""
            _Sql &= "SELECT A.*" & vbCrLf
            _Sql &= ",AT.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            _Sql &= ",AT.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            _Sql &= ",EC.FullRowCode AS AC_ExpenseCenter_ID_C" & vbCrLf
            _Sql &= ",EC.FullRowName AS AC_ExpenseCenter_ID_N" & vbCrLf
            _Sql &= ",P.FullRowCode AS AC_Project_ID_C" & vbCrLf
            _Sql &= ",P.FullRowName AS AC_Project_ID_N" & vbCrLf
            _Sql &= ",AF.RowCode AS AC_AccountFloat_ID_C" & vbCrLf
            _Sql &= ",AF.RowName AS AC_AccountFloat_ID_N" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_ExpenseCenter EC ON A.AC_ExpenseCenter_ID = EC.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_Project P ON A.AC_Project_ID = P.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountFloat AF ON A.AC_AccountFloat_ID = AF.RowID" & vbCrLf
            _Sql &= "WHERE (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID )" & vbCrLf
            _Sql &= "AND (A.AutoDocID = @AutoDocID )" & vbCrLf
            _Sql &= "AND (A.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            _Sql &= "" & vbCrLf
            _Sql &= "" & vbCrLf

            Dim _SqlAll As String = ""
            _SqlAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            _SqlAll &= "SELECT * FROM " & vbCrLf
            _SqlAll &= "(" & _Sql & ")Q" & vbCrLf
            _SqlAll &= "WHERE (1=1) " & vbCrLf
            _SqlAll &= Where_ & vbCrLf

            _SqlAll &= "ORDER BY Q.SortInDocH ASC" & vbCrLf


            CN_.Open()

            CM_.Connection = CN_
            CM_.CommandType = CommandType.Text
            CM_.CommandTimeout = 2000
            CM_.CommandText = _SqlAll

            ' Only three parameters are passed; @AC_FinancialYear_ID is neither referenced nor
            ' added.
            With CM_.Parameters
                .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                .AddWithValue("@AutoDocID", AutoDocID_)
            End With

            DA_.SelectCommand = CM_

            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            ' A failed query ends here, and DS_ is left for the table-count check.
            ErrSql(GetFarsiException(ex))
        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Sums one header's lines up to level-1 accounts by code prefix. V1 totals BedTot and BesTot
    ''' per detail account. Each V1 row then joins every level-1 account in AC_AccountTree_View
    ''' whose FullRowCode, followed by '-', is a prefix of its own code followed by '-'. The result
    ''' adds the level-1 account's group code, group name and account type name.
    ''' </summary>
    Public Function ___ViewDocD_AccountKol(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM_ As New SqlClient.SqlCommand
        Try

            Dim _Sql As String = ""
            _Sql &= "SELECT ATV.RowID " & vbCrLf
            _Sql &= ",ATV.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            _Sql &= ",ATV.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            _Sql &= ",SUM(V1.SumBed) AS SumBed" & vbCrLf
            _Sql &= ",SUM(V1.SumBes) AS SumBes" & vbCrLf
            _Sql &= ",AG.RowCode AS AC_AccountGroup_ID_C" & vbCrLf
            _Sql &= ",AG.RowName AS AC_AccountGroup_ID_N" & vbCrLf
            _Sql &= ",FAT.RowName AS AC_Fix_AccountType_ID_N" & vbCrLf
            _Sql &= "FROM AC_AccountTree_View ATV" & vbCrLf
            _Sql &= "INNER JOIN AC_AccountTree AT ON ATV.RowID = AT.RowID" & vbCrLf
            ' These inner joins drop any level-1 account that has no group or whose group has no
            ' account type.
            _Sql &= "INNER JOIN AC_AccountGroup AG ON AT.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            _Sql &= "INNER JOIN AC_Fix_AccountType FAT ON AG.AC_Fix_AccountType_ID = FAT.RowID" & vbCrLf
            _Sql &= "INNER JOIN" & vbCrLf
            _Sql &= "(" & vbCrLf
            ' V1 is filtered only by header id. Company and year are checked on the level-1
            ' account in the outer WHERE.
            _Sql &= "SELECT A.AC_AccountTree_ID" & vbCrLf
            _Sql &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            _Sql &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            _Sql &= ",ATV.FullRowCode" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "INNER JOIN AC_AccountTree_View ATV ON A.AC_AccountTree_ID = ATV.RowID" & vbCrLf
            _Sql &= "WHERE A.AC_DocH_ID = @AC_DocH_ID" & vbCrLf
            _Sql &= "GROUP BY A.AC_AccountTree_ID,ATV.FullRowCode" & vbCrLf
            _Sql &= ")V1" & vbCrLf
            ' Example: detail account '1-2-5' becomes '1-2-5-', which is LIKE '1-%' for level-1
            ' code '1' but not LIKE '12-%' for code '12'.
            _Sql &= "ON (V1.FullRowCode + '-') LIKE N'' + (ATV.FullRowCode + '-') + '%'" & vbCrLf
            _Sql &= "WHERE (ATV.AccountLevel = 1)" & vbCrLf
            _Sql &= "AND (AT.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            _Sql &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            _Sql &= "GROUP BY ATV.RowID,ATV.FullRowCode,ATV.FullRowName,AG.RowCode ,AG.RowName,FAT.RowName" & vbCrLf
            _Sql &= "" & vbCrLf
            _Sql &= "" & vbCrLf

            Dim _SqlAll As String = ""
            _SqlAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            _SqlAll &= "SELECT * FROM " & vbCrLf
            _SqlAll &= "(" & _Sql & ")Q" & vbCrLf
            _SqlAll &= "WHERE (1=1) " & vbCrLf
            _SqlAll &= Where_ & vbCrLf

            _SqlAll &= "" & vbCrLf


            CN_.Open()

            CM_.Connection = CN_
            CM_.CommandType = CommandType.Text
            CM_.CommandTimeout = 2000
            CM_.CommandText = _SqlAll

            With CM_.Parameters
                .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
            End With

            DA_.SelectCommand = CM_

            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            ' On error, the count check below returns an empty DataTable whenever DS_ holds no
            ' table.
            ErrSql(GetFarsiException(ex))
        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Rolls one header's lines up to level-1 accounts through AC_AccountTreePath instead of code
    ''' prefixes. For each line, the path row at RowLevel 1 names the level-1 account. That
    ''' account's code, name, group and account type name are reported with the summed BedTot and
    ''' BesTot.
    ''' </summary>
    Public Function ViewDocD_AccountKol(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM_ As New SqlClient.SqlCommand
        Try

            Dim _Sql As String = ""
            _Sql &= "SELECT ATP.AC_AccountTree_ID_RowLevel AS RowID" & vbCrLf
            _Sql &= ",AT2.FullRowCode AS AC_AccountTree_ID_C" & vbCrLf
            _Sql &= ",AT2.FullRowName AS AC_AccountTree_ID_N" & vbCrLf
            _Sql &= ",SUM(A.BedTot) AS SumBed" & vbCrLf
            _Sql &= ",SUM(A.BesTot) AS SumBes" & vbCrLf
            _Sql &= ",AG.RowCode AS AC_AccountGroup_ID_C" & vbCrLf
            _Sql &= ",AG.RowName AS AC_AccountGroup_ID_N" & vbCrLf
            _Sql &= ",FAT.RowName AS AC_Fix_AccountType_ID_N" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            ' This LEFT JOIN keeps lines that have no path row at level 1. They group together
            ' under a null RowID, with null code and name.
            _Sql &= "LEFT JOIN AC_AccountTreePath ATP ON ATP.AC_AccountTree_ID  = A.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT2 ON ATP.AC_AccountTree_ID_RowLevel = AT2.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountGroup AG ON AT2.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            _Sql &= "LEFT JOIN AC_Fix_AccountType FAT ON AG.AC_Fix_AccountType_ID = FAT.RowID" & vbCrLf
            _Sql &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
            ' Testing AT in the WHERE removes lines whose own account is missing or belongs to
            ' another company or year, despite the LEFT JOIN above.
            _Sql &= "AND (AT.GN_Company_ID = @GN_Company_ID )" & vbCrLf
            _Sql &= "AND (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' Group and type columns are in the GROUP BY only so they can be selected; each
            ' level-1 account has one group row.
            _Sql &= "GROUP BY ATP.AC_AccountTree_ID_RowLevel ,AT2.FullRowCode ,AT2.FullRowName ,AG.RowCode ,AG.RowName ,FAT.RowName" & vbCrLf
            _Sql &= "" & vbCrLf

            Dim _SqlAll As String = ""
            _SqlAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            _SqlAll &= "SELECT * FROM " & vbCrLf
            _SqlAll &= "(" & _Sql & ")Q" & vbCrLf
            _SqlAll &= "WHERE (1=1) " & vbCrLf
            _SqlAll &= Where_ & vbCrLf

            _SqlAll &= "" & vbCrLf


            CN_.Open()

            CM_.Connection = CN_
            CM_.CommandType = CommandType.Text
            CM_.CommandTimeout = 2000
            CM_.CommandText = _SqlAll

            With CM_.Parameters
                .AddWithValue("@AC_FinancialYear_ID", PublicVariables.CurrentFinancialYearInfo_.RowID)
                .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
            End With

            DA_.SelectCommand = CM_

            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException
            ' On error, an empty DataTable is returned when DS_ holds no table.
            ErrSql(GetFarsiException(ex))
        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

    ''' <summary>
    ''' Groups one header's lines by account, separately for lines with BesTot 0 and lines with
    ''' BedTot 0, so an account can give two rows. A line with both totals 0 falls into both
    ''' branches and adds zero to each. A line with both totals nonzero falls into neither. Output
    ''' column names come from the first branch: RowID, FullRowCode, FullRowName, SumBedTot and
    ''' SumBesTot.
    ''' </summary>
    Public Function ViewDocD_AccountLastLevel_Grouped(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String) As DataTable

        Dim DS_ As New DataSet
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim CN_ As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim CM_ As New SqlClient.SqlCommand
        Try

            Dim _Sql As String = ""

            _Sql &= "SELECT A.AC_AccountTree_ID AS RowID" & vbCrLf
            _Sql &= ",AT.FullRowCode" & vbCrLf
            _Sql &= ",AT.FullRowName" & vbCrLf
            _Sql &= ",SUM(A.BedTot) AS SumBedTot" & vbCrLf
            _Sql &= ",SUM(A.BesTot) AS SumBesTot" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            _Sql &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID )" & vbCrLf
            ' The first branch keeps only lines whose BesTot is exactly 0, so SumBesTot is 0 in
            ' its rows.
            _Sql &= "AND (A.BesTot = 0)" & vbCrLf
            _Sql &= "GROUP BY A.AC_AccountTree_ID, AT.FullRowCode, AT.FullRowName" & vbCrLf

            _Sql &= "UNION ALL" & vbCrLf

            _Sql &= "SELECT A.AC_AccountTree_ID" & vbCrLf
            _Sql &= ",AT.FullRowCode" & vbCrLf
            _Sql &= ",AT.FullRowName" & vbCrLf
            _Sql &= ",SUM(A.BedTot) AS SumBedTot" & vbCrLf
            _Sql &= ",SUM(A.BesTot) AS SumBesTot" & vbCrLf
            _Sql &= "FROM AC_DocD A" & vbCrLf
            _Sql &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            _Sql &= "WHERE (A.AC_DocH_ID = @AC_DocH_ID )" & vbCrLf
            ' The second branch keeps only lines whose BedTot is exactly 0, so SumBedTot is 0 in
            ' its rows.
            _Sql &= "AND (A.BedTot = 0)" & vbCrLf
            _Sql &= "GROUP BY A.AC_AccountTree_ID, AT.FullRowCode, AT.FullRowName" & vbCrLf

            _Sql &= "" & vbCrLf

            Dim _SqlAll As String = ""

            _SqlAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            _SqlAll &= "SELECT * FROM " & vbCrLf
            _SqlAll &= "(" & _Sql & ")Q" & vbCrLf
            _SqlAll &= "WHERE (1=1) " & vbCrLf
            ' There is no company or year condition here, so only the header id selects lines.
            _SqlAll &= Where_ & vbCrLf

            _SqlAll &= "" & vbCrLf

            CN_.Open()

            CM_.Connection = CN_
            CM_.CommandType = CommandType.Text
            CM_.CommandTimeout = 2000
            CM_.CommandText = _SqlAll

            ' @AC_DocH_ID is the only parameter; both branches reference it.
            CM_.Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)

            DA_.SelectCommand = CM_

            DA_.Fill(DS_)

        Catch ex As SqlClient.SqlException

            ' The SQL error is recorded in the Err_ fields instead of going through ErrSql, and is
            ' not rethrown.
            Err_.ErrDesc = ex.Message
            ' ErrNumber joins the runtime error number and the provider error code with a '/'.
            Err_.ErrNumber = CStr(Information.Err.Number) & "/" & CStr(ex.ErrorCode)
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.ViewDocD_AccountLastLevel_Grouped"

        Catch ex As Exception

            ' Any other exception is also caught and recorded, so this method returns a table
            ' instead of propagating it.
            Err_.ErrDesc = Information.Err.Description
            Err_.ErrNumber = CStr(Information.Err.Number)
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.ViewDocD_AccountLastLevel_Grouped"

        Finally
            CM_.Dispose()
            DA_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' A DataTable is always returned; it is empty when the query produced no table.
        If DS_.Tables.Count = 0 Then Return New DataTable
        Return DS_.Tables(0)

    End Function

End Class
End Namespace
