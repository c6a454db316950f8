Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation

Namespace QuameFen
    ''' <summary>
    ''' Builds the data behind printed documents: calibration certificates, receipts and their item
    ''' lines, sale invoices and pre-invoices. Every method opens its own connection from CnString,
    ''' limits rows to the company in CurrentCompanyInfo_, reads under READ UNCOMMITTED and closes
    ''' the connection before it returns. No method keeps state between calls, so they can be called
    ''' in any order; a print layer usually pairs a header method with the matching detail or
    ''' concatenation method, passing the header RowID as the detail's parent ID.
    ''' </summary>
    Public Class SK_Print
        ''' <summary>
        ''' Prefix for the routine name stored in Err_.ErrRutine, so a failure in SK_ReceiptH is
        ''' recorded as "ERP_DatabaseLayer.QuameFen.SK_Print.SK_ReceiptH".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Print."

#Region "SK_CertificateH "
        ''' <summary>
        ''' Returns the certificate header row with RowID_ for the current company, plus six text
        ''' columns that hold its dates reformatted as day-month-year. Where_ is appended to the
        ''' outer query and must begin with AND. Database errors are recorded in Err_ and not
        ''' rethrown, so on failure the caller gets a table with only the six added date columns and
        ''' no rows.
        ''' </summary>
        Public Function SK_CertificateH(ByVal RowID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            ' Filled straight into a DataTable rather than a DataSet, because columns are added
            ' and values written into it after the fill.
            Dim Dt_Data As New DataTable
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Inner query: certificate columns as stored, plus names and codes from joined
                ' lookups. Its output column names, not the A. names, are the ones Where_ must
                ' refer to.
                Qry_CSt &= "SELECT A.CertificateNo" & vbCrLf
                Qry_CSt &= ",A.WorkNo" & vbCrLf
                Qry_CSt &= ",A.IssueFDate" & vbCrLf
                Qry_CSt &= ",A.IssueDate" & vbCrLf
                Qry_CSt &= ",A.CalibrationFDate" & vbCrLf
                Qry_CSt &= ",A.CalibrationDate" & vbCrLf
                Qry_CSt &= ",A.DueFDate" & vbCrLf
                Qry_CSt &= ",A.DueDate" & vbCrLf
                Qry_CSt &= ",A.Traceability" & vbCrLf
                Qry_CSt &= ",A.AmbientConditionTemperature" & vbCrLf
                Qry_CSt &= ",A.AmbientConditionHumidity" & vbCrLf
                Qry_CSt &= ",A.AmbientConditionDesc" & vbCrLf
                Qry_CSt &= ",A.Method" & vbCrLf
                Qry_CSt &= ",A.Reference" & vbCrLf
                Qry_CSt &= ",A.ReportPageCounts" & vbCrLf
                Qry_CSt &= ",A.DueDateDesc" & vbCrLf
                Qry_CSt &= ",A.RangeValue" & vbCrLf
                Qry_CSt &= ",A.Resolution" & vbCrLf
                Qry_CSt &= ",A.Location" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                ' The person code comes from the link row in GN_Person_GN_Fix_PersonType, while
                ' the name comes from the GN_Person row that link points to.
                Qry_CSt &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Qry_CSt &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
                ' AccomplishedBy is not a column of the certificate. It is reached through the
                ' receipt line, its specialist and that specialist's user account, so it is DBNull
                ' if any link in that chain is missing.
                Qry_CSt &= ",U3.RowName AS AccomplishedBy_N" & vbCrLf
                Qry_CSt &= ",U3.RowCode AS AccomplishedBy_C" & vbCrLf
                Qry_CSt &= ",U4.RowName AS ApprovedBy_N" & vbCrLf
                ' ApprovedBy is the only user here whose English name is also returned.
                Qry_CSt &= ",U4.RowNameEN AS ApprovedBy_EN" & vbCrLf
                Qry_CSt &= ",U4.RowCode AS ApprovedBy_C" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_CertificateH A" & vbCrLf
                ' Every join is a LEFT JOIN, so a certificate whose references are empty or
                ' dangling is still returned, with DBNull in the joined name and code columns.
                Qry_CSt &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_ReceiptD RD ON A.SK_ReceiptD_ID = RD.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Specialist S ON RD.SK_Specialist_ID = S.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U3 ON S.SC_UserInfo_ID = U3.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U4 ON A.ApprovedBy = U4.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Company and row filters sit inside the derived table, so whatever the caller
                ' puts in Where_ can only narrow this result, never reach other companies' rows.
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt &= "AND (A.RowID = @RowID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                ' Dirty reads are allowed: the query takes no shared locks and can see uncommitted
                ' changes by other sessions. The SET statement returns no result set, so the
                ' SELECT is the only table filled.
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                ' The inner query becomes derived table Q. SQL Server requires the alias, and the
                ' wrapper lets Where_ filter on aliased output columns such as ApprovedBy_N.
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                ' (1=1) lets Where_ always start with AND. An empty Where_ adds nothing and leaves
                ' just the inner filters.
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ is concatenated into the SQL text as is, not passed as a parameter, so
                ' any values in it must already be valid SQL literals.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    ' AddWithValue infers the SQL type from the .NET value; RowID_ is a Long, so
                    ' @RowID is sent as bigint.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' The adapter opens nothing itself here; it runs on the connection already opened
                ' above and leaves it open for the Finally block.
                Da_Data.Fill(Dt_Data)

            Catch Sql_Exp As SqlException
                ' SQL errors are recorded in Err_ and swallowed. Execution continues after End Try
                ' with whatever Dt_Data holds.
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    ' ErrNumber combines the VB Err number and the exception's ErrorCode as
                    ' "<Err.Number>/<ErrorCode>".
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_CertificateH"
                End With
            Catch ex As Exception
                With Err_
                    ' Inside a Catch block the VB runtime fills Err from the caught exception, so
                    ' Err.Description and Err.Number describe this exception.
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_CertificateH"
                End With
            Finally
                ' Runs on success and on failure. The connection is closed only if Open succeeded,
                ' because a failed Open leaves the state Closed.
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' These columns are added after the try block whatever its outcome, so even an empty
            ' or failed result has all six formatted-date columns.
            With Dt_Data.Columns
                .Add("IssueFDate_dd_mm_yyyy", GetType(String))
                .Add("IssueDate_dd_mm_yyyy", GetType(String))

                .Add("CalibrationFDate_dd_mm_yyyy", GetType(String))
                .Add("CalibrationDate_dd_mm_yyyy", GetType(String))

                .Add("DueFDate_dd_mm_yyyy", GetType(String))
                .Add("DueDate_dd_mm_yyyy", GetType(String))

            End With
            ' Only the first row is formatted. With no row nothing is written; any further rows
            ' returned keep DBNull in the new columns.
            If Dt_Data.Rows.Count > 0 Then
                With Dt_Data.Rows(0)
                    ' The stored value is converted to a string and passed with the DD_MM_YYYY
                    ' output option. Unlike the due dates, the issue and calibration dates are
                    ' converted without a DBNull check.
                    .Item("IssueFDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("IssueFDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)
                    .Item("IssueDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("IssueDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)

                    .Item("CalibrationFDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("CalibrationFDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)
                    .Item("CalibrationDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("CalibrationDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)

                    ' Due dates can be DBNull, for example when the certificate has no due date,
                    ' so the formatted columns are filled only when a value exists and otherwise
                    ' stay DBNull.
                    If Not IsDBNull(.Item("DueFDate")) Then .Item("DueFDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("DueFDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)
                    If Not IsDBNull(.Item("DueDate")) Then .Item("DueDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("DueDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)

                End With
            End If

            ' Marks the written values as unchanged, so the row's RowState is Unchanged and
            ' GetChanges on the returned table yields nothing.
            Dt_Data.AcceptChanges()

            Return Dt_Data
        End Function
#End Region

#Region "SK_ReceiptH"
        ''' <summary>
        ''' Returns the receipt header with RowID_ for the current company, with ReceiptFDate and
        ''' ReceiptDate also given as day-month-year text columns. Errors are recorded in Err_ and
        ''' not rethrown; the caller then gets an empty table with only the two added columns.
        ''' </summary>
        Public Function SK_ReceiptH(ByVal RowID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Dt_Data As New DataTable
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Inner query; Where_ must use these output names (for example
                ' SC_UserInfo_ID_Transferee_N), not the A. columns.
                Qry_CSt &= "SELECT A.DocNo" & vbCrLf
                Qry_CSt &= ",A.ReceiptFDate" & vbCrLf
                Qry_CSt &= ",A.ReceiptDate" & vbCrLf
                Qry_CSt &= ",A.FTime" & vbCrLf
                Qry_CSt &= ",A.ApproximateFDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.ApproximateDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.CustomerRepresentative" & vbCrLf
                Qry_CSt &= ",A.CountDetail" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
                Qry_CSt &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
                ' The transferee user is joined straight from the header's own
                ' SC_UserInfo_ID_Transferee column.
                Qry_CSt &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" & vbCrLf
                Qry_CSt &= ",U3.RowCode AS SC_UserInfo_ID_Transferee_C" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_ReceiptH A" & vbCrLf
                ' LEFT JOINs keep the receipt even when the person or user references are empty;
                ' their columns then come back DBNull.
                Qry_CSt &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' The company filter is inside the derived table, so Where_ cannot bring in other
                ' companies' receipts.
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt &= "AND (A.RowID = @RowID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                ' Same dirty-read wrapper as the certificate query: the SET statement yields no
                ' rows and the SELECT over Q is the only result.
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ must begin with AND, or be empty, because it follows WHERE (1=1)
                ' directly.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' RowID_ goes in as a bigint parameter; only Where_ is spliced into the text.
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                Da_Data.Fill(Dt_Data)

            Catch Sql_Exp As SqlException
                ' Swallowed like the certificate query; the code after End Try still runs on the
                ' empty table.
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptH"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptH"
                End With
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                ' Closing only an open connection avoids calling Close on one that never opened.
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' Added after the fill, so the columns exist even when no receipt was found.
            With Dt_Data.Columns
                .Add("ReceiptFDate_dd_mm_yyyy", GetType(String))
                .Add("ReceiptDate_dd_mm_yyyy", GetType(String))

            End With
            ' Only row 0 is formatted; with no matching receipt the table is returned with no
            ' rows.
            If Dt_Data.Rows.Count > 0 Then
                With Dt_Data.Rows(0)
                    ' Both receipt dates are converted as strings without a DBNull check, with the
                    ' DD_MM_YYYY output option.
                    .Item("ReceiptFDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("ReceiptFDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)
                    .Item("ReceiptDate_dd_mm_yyyy") = ERP_Common.Common.Common.YYYY_MM_DD_Date_To_SpeceficFormat(CStr(.Item("ReceiptDate")), ERP_Common.Common.Common.DateOutputFormat.DD_MM_YYYY)

                End With
            End If

            ' Leaves the table with no pending changes after the formatted values are written.
            Dt_Data.AcceptChanges()

            Return Dt_Data
        End Function
#End Region

#Region "SK_ReceiptD_1"
        ''' <summary>
        ''' Returns every item line of the receipt header SK_ReceiptH_ID_ for the current company,
        ''' sorted by ItemNo ascending. Unlike the header methods, errors are recorded in Err_ and
        ''' then rethrown, so the caller sees the exception instead of an empty table.
        ''' </summary>
        Public Function SK_ReceiptD_1(ByVal SK_ReceiptH_ID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            ' Filled through a DataSet; the first table the adapter creates is returned.
            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Item identity, work type flags, return and outsourcing dates, and free text, all
                ' as stored; nothing is reformatted.
                Qry_CSt &= "SELECT A.ItemNo" & vbCrLf
                Qry_CSt &= ",A.ItemName" & vbCrLf
                Qry_CSt &= ",A.ItemSerial" & vbCrLf
                Qry_CSt &= ",A.ItemModel" & vbCrLf
                Qry_CSt &= ",A.ItemCode" & vbCrLf
                Qry_CSt &= ",A.ItemManufacturer" & vbCrLf
                Qry_CSt &= ",A.Calibration" & vbCrLf
                Qry_CSt &= ",A.Repair" & vbCrLf
                Qry_CSt &= ",A.Test" & vbCrLf
                Qry_CSt &= ",A.ApproximateFDateOfReturnItem" & vbCrLf
                Qry_CSt &= ",A.ApproximateDateOfReturnItem" & vbCrLf
                Qry_CSt &= ",A.ScopeOfWork" & vbCrLf
                Qry_CSt &= ",A.CustomerRequest" & vbCrLf
                Qry_CSt &= ",A.WorkPerformedByTheLaboratory" & vbCrLf
                Qry_CSt &= ",A.SpecialistDesc" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDesc" & vbCrLf
                Qry_CSt &= ",A.OutsourcingFDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingApproximateFDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.OutsourcingApproximateDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDeliveredFDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDeliveredDate" & vbCrLf
                Qry_CSt &= ",A.HasDueDate" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",A.Belongings" & vbCrLf
                Qry_CSt &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" & vbCrLf
                Qry_CSt &= ",U3.RowCode AS SC_UserInfo_ID_Transferee_C" & vbCrLf
                ' Urgency uses the Caption column of SK_Fix_UrgencyType, while laboratory and
                ' specialist use RowName.
                Qry_CSt &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" & vbCrLf
                Qry_CSt &= ",L.RowName AS SK_Laboratory_ID_N" & vbCrLf
                Qry_CSt &= ",S.RowName AS SK_Specialist_ID_N" & vbCrLf
                ' Column names end in _Contractor, so they can be told apart from the certificate
                ' person columns returned by SK_ReceiptD_2.
                Qry_CSt &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" & vbCrLf
                Qry_CSt &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_ReceiptD A" & vbCrLf
                ' All joins are LEFT JOINs, so a line with no specialist, laboratory, urgency or
                ' contractor is still listed with DBNull in those columns.
                Qry_CSt &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Filters by parent header rather than by line RowID, which is why this returns
                ' many rows while SK_ReceiptD_2 returns one.
                Qry_CSt &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ must begin with AND and must not carry its own ORDER BY, because the
                ' fixed ORDER BY follows it.
                Qry_Ft &= "" & Where_ & vbCrLf
                ' ItemNo sorts as text, so ordering follows string comparison of the stored
                ' numbers.
                Qry_Ft &= "ORDER BY ItemNo ASC " & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' Fill into a DataSet creates the result table even when no rows match, so
                ' Tables(0) exists on success.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_1"
                End With
                ' Throw rethrows the original exception with its stack trace after the details are
                ' recorded in Err_.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_1"
                End With
                Throw
            Finally
                ' Disposal and closing still run when an exception is rethrown.
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' Reached only on success. The SET statement returns no result set, so table 0 is the
            ' SELECT's result.
            Return Ds_Data.Tables(0)
        End Function
#End Region

#Region "SK_ReceiptD_Concat_Contractors"
        ''' <summary>
        ''' Builds one line listing each item's contractor for receipt header SK_ReceiptH_ID_, in
        ''' the form "07- NameA , 09- NameB". Errors are recorded in Err_ and not rethrown, so a
        ''' failure partway returns whatever text was built before it, possibly "".
        ''' </summary>
        Public Function SK_ReceiptD_Concat_Contractors(ByVal SK_ReceiptH_ID_ As Long _
                                                      , ByVal Where_ As String _
                                                      ) As String

            Dim Str_Result As String = ""
            Dim Dt_Tmp As New DataTable
            Dim Da_Tmp As New SqlDataAdapter
            Dim Cn_Tmp As New SqlConnection(CnString)
            Dim Cm_Tmp As New SqlCommand
            Try

                Dim Qry_CSt_1 As String
                Qry_CSt_1 = ""
                ' DISTINCT on the ItemNo and name pair means two lines with the same ItemNo and
                ' contractor add only one entry.
                Qry_CSt_1 &= "SELECT DISTINCT A.ItemNo, P.RowName" & vbCrLf
                Qry_CSt_1 &= "FROM SK_ReceiptD A" & vbCrLf
                Qry_CSt_1 &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPT.RowID" & vbCrLf
                Qry_CSt_1 &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                Qry_CSt_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt_1 &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" & vbCrLf
                ' Lines with no contractor are left out here, so they never show as an empty "NN-
                ' " entry. A contractor link whose person row is missing still passes and yields
                ' an empty name.
                Qry_CSt_1 &= "AND (A.GN_Person_GN_Fix_PersonType_ID_Contractor IS NOT NULL)" & vbCrLf
                Qry_CSt_1 &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt_1 & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ can only refer to ItemNo and RowName, the two columns of Q. No ORDER BY
                ' is given, so the order of entries is not fixed by this query.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Tmp.Open()
                Cm_Tmp.Connection = Cn_Tmp
                Cm_Tmp.CommandType = CommandType.Text
                Cm_Tmp.CommandText = Qry_Ft
                With Cm_Tmp
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
                End With

                Da_Tmp.SelectCommand = Cm_Tmp
                Da_Tmp.Fill(Dt_Tmp)

                ' The connection is still open while the loop runs; it is closed in Finally.
                For J As Integer = 0 To Dt_Tmp.Rows.Count - 1
                    ' Trimmed before slicing, so leading or trailing spaces in ItemNo do not shift
                    ' the two characters taken below.
                    Dim varItemNo As String = Validating.GetStringValue(Dt_Tmp.Rows(J)("ItemNo"), "").Trim()
                    ' Reads the contractor name with "" passed as the fallback value.
                    Dim varRowName As String = Validating.GetStringValue(Dt_Tmp.Rows(J)("RowName"), "")

                    ' Takes the two characters at zero-based positions 8 and 9 of the trimmed
                    ' ItemNo: for "ABCDEFGH07" and name "X" this appends "07- X". An ItemNo
                    ' shorter than 10 characters makes Substring throw; the generic Catch records
                    ' it and the text built so far is returned.
                    Str_Result &= varItemNo.Substring(8, 2) & "- " & varRowName

                    ' The separator goes between entries only: with two rows the result is "07- X
                    ' , 09- Y", with one row just "07- X".
                    If J < Dt_Tmp.Rows.Count - 1 Then
                        Str_Result &= " , "
                    End If

                Next

            Catch Sql_Exp As SqlException
                ' Swallowed like the header queries, so the caller cannot tell a failure from a
                ' receipt with no contractors except through Err_.
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_Contractors"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_Contractors"
                End With
            Finally
                Cm_Tmp.Dispose()
                Da_Tmp.Dispose()
                If Cn_Tmp.State = ConnectionState.Open Then
                    Cn_Tmp.Close()
                End If
            End Try

            ' "" when no line has a contractor.
            Return Str_Result
        End Function
#End Region

#Region "SK_ReceiptD_Concat_RowDesc"
        ''' <summary>
        ''' Joins the non-empty line descriptions of receipt header SK_ReceiptH_ID_ into multi-line
        ''' text, one "NN- description" per line. Errors are recorded in Err_ and not rethrown,
        ''' leaving any text already built.
        ''' </summary>
        Public Function SK_ReceiptD_Concat_RowDesc(ByVal SK_ReceiptH_ID_ As Long _
                                                      , ByVal Where_ As String _
                                                      ) As String

            Dim Str_Result As String = ""
            Dim Dt_Tmp As New DataTable
            Dim Da_Tmp As New SqlDataAdapter
            Dim Cn_Tmp As New SqlConnection(CnString)
            Dim Cm_Tmp As New SqlCommand
            Try

                Dim Qry_CSt_1 As String
                Qry_CSt_1 = ""
                ' DISTINCT drops repeated pairs of item number and description, so the same text
                ' on the same ItemNo appears once.
                Qry_CSt_1 &= "SELECT DISTINCT A.ItemNo, A.RowDesc" & vbCrLf
                Qry_CSt_1 &= "FROM SK_ReceiptD A" & vbCrLf
                Qry_CSt_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt_1 &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" & vbCrLf
                ' NULL and empty descriptions are removed on the server, so the loop gets only
                ' rows with some text.
                Qry_CSt_1 &= "AND (ISNULL(A.RowDesc,'') <> '')" & vbCrLf
                Qry_CSt_1 &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt_1 & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ may only refer to ItemNo and RowDesc, the columns of Q.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Tmp.Open()
                Cm_Tmp.Connection = Cn_Tmp
                Cm_Tmp.CommandType = CommandType.Text
                Cm_Tmp.CommandText = Qry_Ft
                With Cm_Tmp
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
                End With

                Da_Tmp.SelectCommand = Cm_Tmp
                Da_Tmp.Fill(Dt_Tmp)

                ' No ORDER BY is applied, so lines appear in whatever order the server returns
                ' them.
                For J As Integer = 0 To Dt_Tmp.Rows.Count - 1
                    Dim varItemNo As String = Validating.GetStringValue(Dt_Tmp.Rows(J)("ItemNo"), "").Trim()
                    ' The description is trimmed before use, so spaces around it never reach the
                    ' printed text.
                    Dim varRowDesc As String = Validating.GetStringValue(Dt_Tmp.Rows(J)("RowDesc"), "").Trim()

                    ' A second guard after trimming: a description made only of whitespace is
                    ' skipped, even if it passed the server filter.
                    If varRowDesc.Trim.Length > 0 Then

                        ' Each entry ends with a line break, the last one included: items 03
                        ' "Cracked" and 05 "No cable" give "03- Cracked" CRLF "05- No cable" CRLF.
                        ' ItemNo must have at least 10 characters, as in the contractors list.
                        Str_Result &= varItemNo.Substring(8, 2) & "- " & varRowDesc & vbCrLf

                    End If

                Next

            Catch Sql_Exp As SqlException
                ' On error Str_Result keeps the lines built before the failure, and the caller
                ' receives them with no exception.
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_RowDesc"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_RowDesc"
                End With
            Finally
                Cm_Tmp.Dispose()
                Da_Tmp.Dispose()
                If Cn_Tmp.State = ConnectionState.Open Then
                    Cn_Tmp.Close()
                End If
            End Try

            ' "" when no line has a description.
            Return Str_Result
        End Function
#End Region

#Region "SK_ReceiptD_Concat_HasDueDate"
        ''' <summary>
        ''' Lists the item numbers of lines in receipt header SK_ReceiptH_ID_ that have a due date,
        ''' as one labelled string such as the label followed by "03-05". Returns "" when none
        ''' qualify, and also on error, since errors are recorded in Err_ and not rethrown.
        ''' </summary>
        Public Function SK_ReceiptD_Concat_HasDueDate(ByVal SK_ReceiptH_ID_ As Long _
                                                      , ByVal Where_ As String _
                                                      ) As String

            Dim Str_Result As String = ""
            Dim Dt_Tmp As New DataTable
            Dim Da_Tmp As New SqlDataAdapter
            Dim Cn_Tmp As New SqlConnection(CnString)
            Dim Cm_Tmp As New SqlCommand
            Try

                Dim Qry_CSt_1 As String
                Qry_CSt_1 = ""
                ' HasDueDate is selected only for the filter below; the loop reads ItemNo alone.
                Qry_CSt_1 &= "SELECT DISTINCT A.ItemNo, A.HasDueDate" & vbCrLf
                Qry_CSt_1 &= "FROM SK_ReceiptD A" & vbCrLf
                Qry_CSt_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt_1 &= "AND (A.SK_ReceiptH_ID = @SK_ReceiptH_ID)" & vbCrLf
                ' ISNULL turns a NULL flag into 'False', so only lines whose flag is set to
                ' something other than false are kept.
                Qry_CSt_1 &= "AND (ISNULL(A.HasDueDate,'False') <> 'False')" & vbCrLf
                Qry_CSt_1 &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt_1 & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ may refer to ItemNo and HasDueDate only.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Tmp.Open()
                Cm_Tmp.Connection = Cn_Tmp
                Cm_Tmp.CommandType = CommandType.Text
                Cm_Tmp.CommandText = Qry_Ft
                With Cm_Tmp
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SK_ReceiptH_ID", SK_ReceiptH_ID_)
                End With

                Da_Tmp.SelectCommand = Cm_Tmp
                Da_Tmp.Fill(Dt_Tmp)

                For J As Integer = 0 To Dt_Tmp.Rows.Count - 1
                    ' Trimmed so the slice below reads the same positions whatever the padding
                    ' around ItemNo.
                    Dim varItemNo As String = Validating.GetStringValue(Dt_Tmp.Rows(J)("ItemNo"), "").Trim()

                    ' Characters 8 and 9 of ItemNo: "ABCDEFGH03" gives "03". The ItemNo must be at
                    ' least 10 characters, as in the other concatenations.
                    Str_Result &= varItemNo.Substring(8, 2)
                    ' A hyphen goes only between entries, so rows 03 and 05 build "03-05" with no
                    ' trailing hyphen.
                    If J < Dt_Tmp.Rows.Count - 1 Then
                        Str_Result &= "-"
                    End If

                Next

                ' The fixed label is added only when at least one item qualified, so an empty
                ' result stays "" with no dangling label.
                If Str_Result.Trim.Length > 0 Then
                    Str_Result = "تاریخ انقضا : " & Str_Result
                End If

            Catch Sql_Exp As SqlException
                ' An error during the loop skips the label step, so a partial list can be returned
                ' without its prefix.
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_HasDueDate"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Concat_HasDueDate"
                End With
            Finally
                Cm_Tmp.Dispose()
                Da_Tmp.Dispose()
                If Cn_Tmp.State = ConnectionState.Open Then
                    Cn_Tmp.Close()
                End If
            End Try

            ' Either "" or the label followed by the hyphen-joined item numbers.
            Return Str_Result
        End Function
#End Region

#Region "SK_ReceiptD_2"
        ''' <summary>
        ''' Returns the single receipt line with RowID_ for the current company, with the same
        ''' lookups as SK_ReceiptD_1 plus the certificate person. Errors are recorded in Err_ and
        ''' rethrown.
        ''' </summary>
        Public Function SK_ReceiptD_2(ByVal RowID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Same line columns as SK_ReceiptD_1, except that HasDueDate comes earlier in the
                ' list; consumers that read by name see no difference.
                Qry_CSt &= "SELECT A.ItemNo" & vbCrLf
                Qry_CSt &= ",A.ItemName" & vbCrLf
                Qry_CSt &= ",A.ItemSerial" & vbCrLf
                Qry_CSt &= ",A.ItemModel" & vbCrLf
                Qry_CSt &= ",A.ItemCode" & vbCrLf
                Qry_CSt &= ",A.ItemManufacturer" & vbCrLf
                Qry_CSt &= ",A.Calibration" & vbCrLf
                Qry_CSt &= ",A.Repair" & vbCrLf
                Qry_CSt &= ",A.Test" & vbCrLf
                Qry_CSt &= ",A.HasDueDate" & vbCrLf
                Qry_CSt &= ",A.ApproximateFDateOfReturnItem" & vbCrLf
                Qry_CSt &= ",A.ApproximateDateOfReturnItem" & vbCrLf
                Qry_CSt &= ",A.ScopeOfWork" & vbCrLf
                Qry_CSt &= ",A.CustomerRequest" & vbCrLf
                Qry_CSt &= ",A.WorkPerformedByTheLaboratory" & vbCrLf
                Qry_CSt &= ",A.SpecialistDesc" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDesc" & vbCrLf
                Qry_CSt &= ",A.OutsourcingFDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingApproximateFDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.OutsourcingApproximateDateOfReturn" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDeliveredFDate" & vbCrLf
                Qry_CSt &= ",A.OutsourcingDeliveredDate" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",A.Belongings" & vbCrLf
                Qry_CSt &= ",U3.RowName AS SC_UserInfo_ID_Transferee_N" & vbCrLf
                Qry_CSt &= ",U3.RowCode AS SC_UserInfo_ID_Transferee_C" & vbCrLf
                Qry_CSt &= ",FUT.Caption AS SK_Fix_UrgencyType_ID_N" & vbCrLf
                Qry_CSt &= ",L.RowName AS SK_Laboratory_ID_N" & vbCrLf
                Qry_CSt &= ",S.RowName AS SK_Specialist_ID_N" & vbCrLf
                Qry_CSt &= ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_Contractor_C" & vbCrLf
                Qry_CSt &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Contractor_N" & vbCrLf
                ' A second join of the person tables, aliased PFPT_2 and P_2, kept separate from
                ' the contractor pair so both can appear on the same row.
                Qry_CSt &= ",PFPT_2.RowCode AS GN_Person_GN_Fix_PersonType_ID_Certificate_C" & vbCrLf
                Qry_CSt &= ",P_2.RowName AS GN_Person_GN_Fix_PersonType_ID_Certificate_N" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_ReceiptD A" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U3 ON A.SC_UserInfo_ID_Transferee = U3.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Fix_UrgencyType FUT ON A.SK_Fix_UrgencyType_ID = FUT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Laboratory L ON A.SK_Laboratory_ID = L.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SK_Specialist S ON A.SK_Specialist_ID = S.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID_Contractor = PFPT.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                ' LEFT JOIN, so a line without a certificate person still returns, with DBNull in
                ' the _Certificate_ columns.
                Qry_CSt &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT_2 ON A.GN_Person_GN_Fix_PersonType_ID_Certificate = PFPT_2.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN GN_Person P_2 ON PFPT_2.GN_Person_ID = P_2.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Filters by the line's own RowID, not by its header, so at most the rows with
                ' that RowID are returned.
                Qry_CSt &= "AND (A.RowID = @RowID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ begins with AND and refers to output names of Q; there is no ORDER BY
                ' here.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' Tables(0) exists after a successful fill even when no row matched.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_2"
                End With
                ' Rethrown, so the return below is never reached on failure.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_2"
                End With
                Throw
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' The first and only result table of the batch.
            Return Ds_Data.Tables(0)
        End Function
#End Region

#Region "SK_SaleInvoiceH"
        ''' <summary>
        ''' Returns the sale invoice header with RowID_ for the current company: document numbers,
        ''' dates, payment flags and stored totals, plus inserting and updating users. Errors are
        ''' recorded in Err_ and rethrown.
        ''' </summary>
        Public Function SK_SaleInvoiceH(ByVal RowID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                Qry_CSt &= "SELECT A.DocNo" & vbCrLf
                Qry_CSt &= ",A.ReferenceNo" & vbCrLf
                ' Both invoice date columns are returned as stored; unlike the certificate and
                ' receipt headers, no day-month-year text is added.
                Qry_CSt &= ",A.InvoiceFDate" & vbCrLf
                Qry_CSt &= ",A.InvoiceDate" & vbCrLf
                ' IsCash and IsNonCash are two separate stored columns; nothing here ties one to
                ' the other.
                Qry_CSt &= ",A.IsCash" & vbCrLf
                Qry_CSt &= ",A.IsNonCash" & vbCrLf
                Qry_CSt &= ",A.CountDetail" & vbCrLf
                ' Every total comes straight from the header columns; no sum is computed from the
                ' detail lines in this class.
                Qry_CSt &= ",A.SumTotal" & vbCrLf
                Qry_CSt &= ",A.SumDiscount" & vbCrLf
                Qry_CSt &= ",A.SumTotalMinusSumDiscount" & vbCrLf
                Qry_CSt &= ",A.SumTax" & vbCrLf
                Qry_CSt &= ",A.SumTotalMinusSumDiscountPlusSumTax" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                ' Only the audit users are joined; the header's customer is not looked up by this
                ' query.
                Qry_CSt &= "FROM SK_SaleInvoiceH A" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Company and row filters sit inside Q, so Where_ can only narrow this row.
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt &= "AND (A.RowID = @RowID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ must begin with AND, or be empty, and refer to Q's output names.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' RowID_ is the invoice header's RowID; SK_SaleInvoiceD takes the same value
                    ' as its parent ID.
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' The SET statement yields no table, so the SELECT fills table 0.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_SaleInvoiceH"
                End With
                ' Rethrown after recording, so the caller sees the original exception.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_SaleInvoiceH"
                End With
                Throw
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' The header table, with no rows when the invoice is not found for this company.
            Return Ds_Data.Tables(0)
        End Function
#End Region

#Region "SK_SaleInvoiceD"
        ''' <summary>
        ''' Returns all lines of sale invoice header SK_SaleInvoiceH_ID_ for the current company,
        ''' with unit-of-measure names and audit users. Errors are recorded in Err_ and rethrown.
        ''' </summary>
        Public Function SK_SaleInvoiceD(ByVal SK_SaleInvoiceH_ID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Line amounts as stored: quantity, unit price and each step from total to total
                ' after discount and tax. None of them are recalculated.
                Qry_CSt &= "SELECT A.ItemNo" & vbCrLf
                Qry_CSt &= ",A.ItemDescription" & vbCrLf
                Qry_CSt &= ",A.Quantity" & vbCrLf
                Qry_CSt &= ",A.UnitPrice" & vbCrLf
                Qry_CSt &= ",A.TotalPrice" & vbCrLf
                Qry_CSt &= ",A.DiscountPrice" & vbCrLf
                Qry_CSt &= ",A.TotalMinusDiscount" & vbCrLf
                Qry_CSt &= ",A.TaxPrice" & vbCrLf
                Qry_CSt &= ",A.TotalMinusDiscountPlusTax" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                ' The unit name is joined from CM_MeasureUnit and is DBNull when the line has no
                ' unit.
                Qry_CSt &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_SaleInvoiceD A" & vbCrLf
                ' LEFT JOINs keep every line even when its unit or audit user is missing.
                Qry_CSt &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Filters by parent header, so one call returns every line of the invoice.
                Qry_CSt &= "AND (A.SK_SaleInvoiceH_ID = @SK_SaleInvoiceH_ID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' No ORDER BY is applied, so line order is whatever the server returns unless the
                ' caller sorts.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The parent header ID is sent as a bigint parameter.
                    .Parameters.AddWithValue("@SK_SaleInvoiceH_ID", SK_SaleInvoiceH_ID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' Filled into a new DataSet; table 0 holds the lines, empty when the invoice has
                ' none.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_SaleInvoiceD"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_SaleInvoiceD"
                End With
                ' Rethrown after recording; disposal still runs in Finally.
                Throw
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' The detail table for the invoice.
            Return Ds_Data.Tables(0)
        End Function
#End Region

#Region "SK_SaleBeforeInvoiceH"
        ''' <summary>
        ''' Returns the pre-invoice header with RowID_ for the current company, with the same totals
        ''' and audit columns as SK_SaleInvoiceH. Errors are recorded in Err_ and rethrown.
        ''' </summary>
        Public Function SK_SaleBeforeInvoiceH(ByVal RowID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Unlike the sale invoice header, no ReferenceNo is selected.
                Qry_CSt &= "SELECT A.DocNo" & vbCrLf
                Qry_CSt &= ",A.InvoiceFDate" & vbCrLf
                Qry_CSt &= ",A.InvoiceDate" & vbCrLf
                ' Only the F form of the expiration date is selected; there is no ExpirationDate
                ' column in this result.
                Qry_CSt &= ",A.ExpirationFDate" & vbCrLf
                Qry_CSt &= ",A.IsCash" & vbCrLf
                Qry_CSt &= ",A.IsNonCash" & vbCrLf
                Qry_CSt &= ",A.CountDetail" & vbCrLf
                ' Stored totals, returned as they are, like the invoice header.
                Qry_CSt &= ",A.SumTotal" & vbCrLf
                Qry_CSt &= ",A.SumDiscount" & vbCrLf
                Qry_CSt &= ",A.SumTotalMinusSumDiscount" & vbCrLf
                Qry_CSt &= ",A.SumTax" & vbCrLf
                Qry_CSt &= ",A.SumTotalMinusSumDiscountPlusSumTax" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                ' Only the audit users are joined on this header.
                Qry_CSt &= "FROM SK_SaleBeforeInvoiceH A" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' The company and row filters are inside Q, so Where_ can only narrow this row.
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Qry_CSt &= "AND (A.RowID = @RowID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' Where_ follows WHERE (1=1), so it must start with AND or be empty.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' RowID_ is the pre-invoice header RowID; SK_SaleBeforeInvoiceD takes the same
                    ' value as its parent ID.
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' Table 0 is created even when no pre-invoice matches.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_SaleBeforeInvoiceH"
                End With
                ' Rethrown after recording.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_SaleBeforeInvoiceH"
                End With
                Throw
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' The pre-invoice header table.
            Return Ds_Data.Tables(0)
        End Function
#End Region

#Region "SK_SaleBeforeInvoiceD"
        ''' <summary>
        ''' Returns all lines of pre-invoice header SK_SaleBeforeInvoiceH_ID_ for the current
        ''' company, with unit names and audit users. Errors are recorded in Err_ and rethrown.
        ''' </summary>
        Public Function SK_SaleBeforeInvoiceD(ByVal SK_SaleBeforeInvoiceH_ID_ As Long _
                                 , ByVal Where_ As String _
                                 ) As DataTable

            Dim Ds_Data As New DataSet
            Dim Da_Data As New SqlDataAdapter
            Dim Cn_Data As New SqlConnection(CnString)
            Dim Cm_Data As New SqlCommand
            Try

                Dim Qry_CSt As String
                Qry_CSt = ""
                ' Unlike the sale invoice lines, no ItemNo column is selected, so callers cannot
                ' sort or filter these lines by item number.
                Qry_CSt &= "SELECT A.ItemDescription" & vbCrLf
                Qry_CSt &= ",A.Quantity" & vbCrLf
                Qry_CSt &= ",A.UnitPrice" & vbCrLf
                Qry_CSt &= ",A.TotalPrice" & vbCrLf
                Qry_CSt &= ",A.DiscountPrice" & vbCrLf
                Qry_CSt &= ",A.TotalMinusDiscount" & vbCrLf
                Qry_CSt &= ",A.TaxPrice" & vbCrLf
                ' The line amounts are returned as stored; nothing here recomputes them.
                Qry_CSt &= ",A.TotalMinusDiscountPlusTax" & vbCrLf
                Qry_CSt &= ",A.RowDesc" & vbCrLf
                Qry_CSt &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
                Qry_CSt &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Qry_CSt &= ",U1.RowCode AS InsertedBy_C" & vbCrLf
                Qry_CSt &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Qry_CSt &= ",U2.RowCode AS UpdatedBy_C" & vbCrLf
                Qry_CSt &= "FROM SK_SaleBeforeInvoiceD A" & vbCrLf
                ' LEFT JOIN keeps lines that have no unit of measure, with DBNull in
                ' CM_MeasureUnit_ID_N.
                Qry_CSt &= "LEFT JOIN CM_MeasureUnit MU ON A.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Qry_CSt &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Qry_CSt &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Filters by parent pre-invoice header, returning every line under it.
                Qry_CSt &= "AND (A.SK_SaleBeforeInvoiceH_ID = @SK_SaleBeforeInvoiceH_ID)" & vbCrLf
                Qry_CSt &= "" & vbCrLf

                Dim Qry_Ft As String
                Qry_Ft = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Qry_Ft &= "SELECT * FROM " & vbCrLf
                Qry_Ft &= "(" & Qry_CSt & ")Q" & vbCrLf
                Qry_Ft &= "WHERE (1=1) " & vbCrLf
                ' No ORDER BY follows, so the order of lines is not fixed by this query.
                Qry_Ft &= "" & Where_ & vbCrLf
                Qry_Ft &= "" & vbCrLf

                Cn_Data.Open()
                Cm_Data.Connection = Cn_Data
                Cm_Data.CommandType = CommandType.Text
                Cm_Data.CommandText = Qry_Ft
                With Cm_Data
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    ' The parent ID goes in as a bigint parameter, named to match the filter in
                    ' the inner query.
                    .Parameters.AddWithValue("@SK_SaleBeforeInvoiceH_ID", SK_SaleBeforeInvoiceH_ID_)
                End With

                Da_Data.SelectCommand = Cm_Data
                ' Fill creates table 0 in the new DataSet.
                Da_Data.Fill(Ds_Data)

            Catch Sql_Exp As SqlException
                With Err_
                    .ErrDesc = Sql_Exp.Message()
                    .ErrNumber = Err.Number & "/" & Sql_Exp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_SaleBeforeInvoiceD"
                End With
                ' Rethrown after recording, so the return below runs only on success.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_SaleBeforeInvoiceD"
                End With
                Throw
            Finally
                Cm_Data.Dispose()
                Da_Data.Dispose()
                If Cn_Data.State = ConnectionState.Open Then
                    Cn_Data.Close()
                End If
            End Try

            ' The detail table for the pre-invoice, empty when it has no lines.
            Return Ds_Data.Tables(0)
        End Function
#End Region

    End Class
End Namespace
