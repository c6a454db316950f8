Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.CalendarTools
Imports System.Data.SqlClient
Imports ERP_Common

Namespace Accounting
Partial Public Class AC_Reports

#Region "FinancialStatementsReport"

    ''' <summary>
    ''' Lists the accounts mapped to the lines of one financial statement for the current company
    ''' and year. Each row pairs an account, returned as RowID, with its statement line caption, the
    ''' line's sort index and its remained type. If the query fails, the error goes to Err_ and an
    ''' empty DataTable is returned.
    ''' </summary>
    Public Function FinancialStatementsReport(ByVal AC_Fix_FinancialStatementsH_ID_ As ERP_Common.Enums.AC_Fix_FinancialStatementsH,
                                              ByVal Where_ As String) As DataTable

        Dim ds As DataSet = New DataSet
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim cn As SqlConnection = New SqlConnection(CnString)
        Dim cmd As SqlCommand = New SqlCommand
        Try
            Dim W_Prj As String = ""
            Dim txt As String = ""

            txt = txt + "SELECT " & vbCrLf
            txt = txt + "A.AC_AccountTree_ID AS RowID" & vbCrLf
            txt = txt + ",A.AC_Fix_FinancialStatementsD_ID" & vbCrLf
            txt = txt + ",FFSD.Caption AS AC_Fix_FinancialStatementsD_ID_N" & vbCrLf
            txt = txt + ",AT.FullRowCode" & vbCrLf
            txt = txt + ",AT.FullRowName" & vbCrLf
            txt = txt + ",FFSD.SortIndex AS FFSD_SortIndex" & vbCrLf
            txt = txt + ",FFSD.AC_Fix_RemainedType_ID" & vbCrLf
            txt = txt + ",A.SortIndex" & vbCrLf
            txt = txt + "FROM AC_FinancialStatementsD_AccountTree A" & vbCrLf
            txt = txt + "LEFT JOIN AC_Fix_FinancialStatementsD FFSD ON A.AC_Fix_FinancialStatementsD_ID = FFSD.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            txt = txt + "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            txt = txt + "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' The header id is checked on the joined statement-line row, so a mapping whose line
            ' row is missing has NULL here and is dropped.
            txt = txt + "AND (FFSD.AC_Fix_FinancialStatementsH_ID = @AC_Fix_FinancialStatementsH_ID)" & vbCrLf
            txt = txt + "" & vbCrLf

            Dim Qy As String = ""
            Qy = Qy + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qy = Qy + W_Prj & vbCrLf
            Qy = Qy + "SELECT * FROM " & vbCrLf
            Qy = Qy + "(" & txt & ")Q" & vbCrLf
            Qy = Qy + "WHERE (1=1) " & vbCrLf
            Qy = Qy + Where_ & vbCrLf
            ' FFSD_SortIndex is the line's sort index, renamed in the inner query so the outer
            ' ORDER BY can tell it apart from the mapping's own SortIndex. Accounts are grouped by
            ' statement line, then ordered within each line.
            Qy = Qy + "ORDER BY FFSD_SortIndex ASC, SortIndex ASC" & vbCrLf
            Qy = Qy + "" & vbCrLf

            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Qy
                With .Parameters
                    .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .AddWithValue("@AC_Fix_FinancialStatementsH_ID", AC_Fix_FinancialStatementsH_ID_)
                End With
            End With

            ' The connection is already open, so Fill uses it as it is and leaves it open for
            ' Finally to close.
            da.SelectCommand = cmd
            da.Fill(ds)

        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.FinancialStatementsReport"

        Catch Ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_Reports.FinancialStatementsReport"
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' Fill adds a table only when the command runs, so after a failure ds has no tables and
        ' this returns a new empty one.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

#End Region

#Region "AC_DocH COMPLIANCE WITH FY OF LIST OF ACCOUNTS"

    ''' <summary>
    ''' Finds articles whose document header is in the current company and year but whose account
    ''' row belongs to a different financial year. The header, article and account year names are
    ''' shown side by side. AC_AccountTree_ID__Corrected proposes the account with the same
    ''' FullRowCode in the header's year. Only SqlException is caught, and it is shown through the
    ''' library message. Any other exception goes to the caller.
    ''' </summary>
    Public Function AC_DocD_ProblemSolve_01(ByVal Where_ As String, ByVal SortFileds_ As String) As ERP_Common.General.SelectOutPuts
        Dim Output_ As New ERP_Common.General.SelectOutPuts
        Dim dt As DataTable = New DataTable
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim cn As SqlConnection = New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As SqlCommand = New SqlCommand
        Try
            Dim txt As String = ""

            txt = txt + "SELECT " & vbCrLf
            txt = txt + "A.RowID" & vbCrLf
            txt = txt + ",A.SortInDocH" & vbCrLf
            txt = txt + ",H.FDate" & vbCrLf
            txt = txt + ",H.DocNo" & vbCrLf
            txt = txt + ",FY_1.RowName AS AC_FinancialYear_ID__AC_DocH_N" & vbCrLf
            txt = txt + ",FY_2.RowName AS AC_FinancialYear_ID__AC_DocD_N" & vbCrLf
            txt = txt + ",FY_3.RowName AS AC_FinancialYear_ID__AC_AccountTree_N" & vbCrLf
            txt = txt + ",AT.FullRowCode " & vbCrLf
            txt = txt + ",AT.FullRowName" & vbCrLf
            ' The subquery gives NULL when the header's year has no account with that code. The
            ' statement fails if that year has more than one.
            txt = txt + ",AC_AccountTree_ID__Corrected = (SELECT AT_C.RowID FROM AC_AccountTree AT_C WHERE (AT_C.FullRowCode = AT.FullRowCode) AND (AT_C.AC_FinancialYear_ID = H.AC_FinancialYear_ID) ) " & vbCrLf
            txt = txt + ",A.AC_AccountTree_ID" & vbCrLf
            txt = txt + ",H.AC_FinancialYear_ID AS AC_FinancialYear_ID__AC_DocH" & vbCrLf
            txt = txt + ",A.AC_FinancialYear_ID As AC_FinancialYear_ID__AC_DocD" & vbCrLf
            txt = txt + ",AT.AC_FinancialYear_ID As AC_FinancialYear_ID__AC_AccountTree" & vbCrLf
            txt = txt + ",A.BedTot" & vbCrLf
            txt = txt + ",A.BesTot" & vbCrLf
            txt = txt + ",A.RowDesc" & vbCrLf
            txt = txt + "FROM AC_DocD A" & vbCrLf
            txt = txt + "LEFT JOIN AC_DocH H ON A.AC_DocH_ID = H.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_FinancialYear FY_1 ON H.AC_FinancialYear_ID = FY_1.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_FinancialYear FY_2 ON A.AC_FinancialYear_ID = FY_2.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_FinancialYear FY_3 ON AT.AC_FinancialYear_ID = FY_3.RowID" & vbCrLf
            ' The filters use the header's company and year, so the article's own year does not
            ' decide whether it is listed.
            txt = txt + "WHERE (H.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            txt = txt + "AND (H.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
            ' An article with no matching account row has a NULL year here. The comparison is then
            ' unknown, and the article is not listed.
            txt = txt + "AND (H.AC_FinancialYear_ID <> AT.AC_FinancialYear_ID)" & vbCrLf
            txt = txt + "" & vbCrLf

            Dim Qy As String = ""
            Qy = Qy + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qy = Qy + "SELECT * FROM " & vbCrLf
            Qy = Qy + "(" & txt & ")Q" & vbCrLf
            Qy = Qy + "WHERE (1=1) " & vbCrLf
            Qy = Qy + Where_ & vbCrLf
            ' SortFileds_ is raw ORDER BY text and must not be Nothing, because Trim is called on
            ' it. If it is blank, rows are ordered by date, document number and position in the
            ' document.
            If SortFileds_.Trim.Length > 0 Then
                Qy = Qy + "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Qy = Qy + "ORDER BY FDate ASC,DocNo ASC,SortInDocH ASC" & vbCrLf
            End If
            Qy = Qy + "" & vbCrLf

            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Qy
                .CommandTimeout = 2000
                .Parameters.AddWithValue("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID)
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            End With

            da.SelectCommand = cmd
            da.Fill(dt)

        Catch Ex As SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(Ex))
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Output_.dt = dt
        Return Output_
    End Function

#End Region

#Region "AC_DocD_CostRecordsForOneDocH"

    ''' <summary>
    ''' Lists the articles of one document whose account's level-1 ancestor belongs to an account
    ''' group with AC_Fix_AccountType_ID 5. Each row shows the article's own account code and name,
    ''' header fields, amount and the inserting user's name. There is no company or year filter; the
    ''' document id alone selects the rows.
    ''' </summary>
    Public Function AC_DocD_CostRecordsForOneDocH(ByVal AC_DocH_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As ERP_Common.General.SelectOutPuts
        Dim Output_ As New ERP_Common.General.SelectOutPuts
        Dim dt As DataTable = New DataTable
        Dim da As SqlDataAdapter = New SqlDataAdapter
        Dim cn As SqlConnection = New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As SqlCommand = New SqlCommand
        Try
            Dim txt As String = ""

            txt = txt + "SELECT " & vbCrLf
            txt = txt + "A.RowID" & vbCrLf
            txt = txt + ",ATM.FullRowCode" & vbCrLf
            txt = txt + ",ATM.FullRowName" & vbCrLf
            txt = txt + ",DH.DocNo" & vbCrLf
            txt = txt + ",DH.FDate" & vbCrLf
            txt = txt + ",DH.FTimeInsert" & vbCrLf
            txt = txt + ",DH.RowDesc AS RowDesc_H" & vbCrLf
            txt = txt + ",A.Tot" & vbCrLf
            txt = txt + ",A.RowDesc AS RowDesc_D" & vbCrLf
            txt = txt + ",U1.RowName" & vbCrLf
            txt = txt + "FROM AC_DocD A" & vbCrLf
            txt = txt + "LEFT JOIN AC_AccountTree ATM ON A.AC_AccountTree_ID = ATM.RowID" & vbCrLf
            ' Two tree joins are used. ATM is the article's own account, used for display. AT is
            ' the level-1 account reached through the path entry, and its group decides the type
            ' filter.
            txt = txt + "LEFT JOIN AC_AccountTreePath ATP ON A.AC_AccountTree_ID = ATP.AC_AccountTree_ID AND ATP.RowLevel = 1" & vbCrLf
            txt = txt + "LEFT JOIN AC_AccountTree AT ON ATP.AC_AccountTree_ID_RowLevel = AT.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_AccountGroup AG ON AT.AC_AccountGroup_ID = AG.RowID" & vbCrLf
            txt = txt + "LEFT JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
            txt = txt + "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            txt = txt + "WHERE (A.AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
            ' An article whose level-1 ancestor has no group gets a NULL type and is left out.
            txt = txt + "AND (AG.AC_Fix_AccountType_ID = 5)" & vbCrLf
            txt = txt + "" & vbCrLf

            Dim Qy As String = ""
            Qy = Qy + " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qy = Qy + "SELECT * FROM " & vbCrLf
            Qy = Qy + "(" & txt & ")Q" & vbCrLf
            Qy = Qy + "WHERE (1=1) " & vbCrLf
            Qy = Qy + Where_ & vbCrLf
            ' If SortFileds_ is blank, rows are ordered by article RowID.
            If SortFileds_.Trim.Length > 0 Then
                Qy = Qy + "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Qy = Qy + "ORDER BY RowID ASC" & vbCrLf
            End If
            Qy = Qy + "" & vbCrLf

            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Qy
                .CommandTimeout = 2000
                .Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(dt)

        Catch Ex As SqlException
            ' SQL errors are shown to the user through the library message, and the method still
            ' returns Output_ with whatever dt holds.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(Ex))
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Output_.dt = dt
        Return Output_
    End Function

#End Region

End Class
End Namespace
