Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables

Namespace QuameFen
    ''' <summary>
    ''' Runs the reporting queries for specialists and receipt-line alarms against SQL Server,
    ''' always for the company held in CurrentCompanyInfo_.RowID, and hands the rows back as a
    ''' DataTable or a count.
    ''' </summary>
    Public Class SK_Reports

        ''' <summary>
        ''' Prefix for ErrRutine in each catch block, so that it reads as this class's full name
        ''' followed by the method name.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_Reports."


        ''' <summary>
        ''' Returns one row per specialist of the current company, with counts of the receipt lines
        ''' assigned to them, the lines that have a certificate, and the difference. FDate_1_ and
        ''' FDate_2_ bound AssignedToSpecialistFDate inclusively through BETWEEN. Where_ is appended
        ''' after WHERE (1=1), so it must start with AND and may refer only to the outer columns
        ''' RowID, RowName and the three COUNT_ columns.
        ''' </summary>
        Public Function Specialist_Report_1(ByVal FDate_1_ As String, ByVal FDate_2_ As String, ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim sqlCmd As New SqlCommand

            Try

                Dim SelectQuery_ As String = ""
                SelectQuery_ &= "SELECT V.RowID" & vbCrLf
                SelectQuery_ &= ",V.RowName" & vbCrLf
                SelectQuery_ &= ",V.COUNT_AssignedWork" & vbCrLf
                SelectQuery_ &= ",V.COUNT_DoneWork" & vbCrLf
                ' Derived in the inner select so the outer Where_ can filter on it, e.g. 7
                ' assigned and 5 done give 2 remaining.
                SelectQuery_ &= ",(V.COUNT_AssignedWork - V.COUNT_DoneWork) AS COUNT_RemainedWork" & vbCrLf
                SelectQuery_ &= "FROM " & vbCrLf
                SelectQuery_ &= "(" & vbCrLf
                SelectQuery_ &= "SELECT A.RowID" & vbCrLf
                SelectQuery_ &= ",A.RowName" & vbCrLf
                ' Counts this specialist's receipt lines that are not transferred and were
                ' assigned within the date range. A specialist with none still appears, with 0.
                SelectQuery_ &= ",(SELECT COUNT(*) FROM SK_ReceiptD RD " & vbCrLf
                SelectQuery_ &= "	INNER JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & vbCrLf
                SelectQuery_ &= "	WHERE (RD.GN_Company_ID = @GN_Company_ID) AND (RD.SK_Specialist_ID = A.RowID)" & vbCrLf
                SelectQuery_ &= "	AND (RD.IsTransfered = 'False')" & vbCrLf
                SelectQuery_ &= "	AND (RD.AssignedToSpecialistFDate BETWEEN @FDate_1 AND @FDate_2)) AS COUNT_AssignedWork" & vbCrLf
                ' Counts certificate headers joined to this specialist's lines under the same date
                ' and transfer filters. A line with two certificates adds 2 here, so remaining can
                ' go below zero.
                SelectQuery_ &= ",(SELECT COUNT(*) FROM SK_CertificateH CH" & vbCrLf
                SelectQuery_ &= "	INNER JOIN SK_ReceiptD RD ON CH.SK_ReceiptD_ID = RD.RowID " & vbCrLf
                SelectQuery_ &= "	INNER JOIN SK_ReceiptH RH ON RD.SK_ReceiptH_ID = RH.RowID" & vbCrLf
                SelectQuery_ &= "	WHERE (CH.GN_Company_ID = @GN_Company_ID) AND (RD.SK_Specialist_ID = A.RowID)" & vbCrLf
                SelectQuery_ &= "	AND (RD.IsTransfered = 'False')" & vbCrLf
                ' Only certificates whose trimmed CalibrationFDate is exactly ten characters long
                ' are counted as done. Empty or NULL values fail this test.
                SelectQuery_ &= "	AND (LEN(LTRIM(RTRIM(CH.CalibrationFDate)))) = 10" & vbCrLf
                SelectQuery_ &= "	AND (RD.AssignedToSpecialistFDate BETWEEN @FDate_1 AND @FDate_2)) AS COUNT_DoneWork	" & vbCrLf
                SelectQuery_ &= "FROM SK_Specialist A" & vbCrLf
                SelectQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SelectQuery_ &= ")V" & vbCrLf
                SelectQuery_ &= "" & vbCrLf


                '-------------------------- Complete Query
                Dim CompleteQuery_ As String = ""
                ' Reads without waiting on locks, so the counts may include rows from transactions
                ' that have not committed yet.
                CompleteQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CompleteQuery_ &= "SELECT * FROM " & vbCrLf
                CompleteQuery_ &= "(" & SelectQuery_ & ")Q" & vbCrLf
                CompleteQuery_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is pasted into the SQL text as it is, not passed as a parameter. An empty
                ' string adds no filter.
                CompleteQuery_ &= "" & Where_ & vbCrLf
                CompleteQuery_ &= "ORDER BY RowName ASC " & vbCrLf
                CompleteQuery_ &= "" & vbCrLf


                cn.Open()

                sqlCmd.Connection = cn
                sqlCmd.CommandType = CommandType.Text
                ' ADO.NET reads this value in seconds.
                sqlCmd.CommandTimeout = 2000
                sqlCmd.CommandText = CompleteQuery_

                With sqlCmd
                    ' One parameter value serves every @GN_Company_ID in the text, including the
                    ' ones inside the correlated subqueries.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                End With

                da.SelectCommand = sqlCmd
                da.Fill(ds)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Specialist_Report_1"
                End With
                ' Rethrows after Err_ is filled, so the caller still gets the original exception,
                ' and Return is never reached.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Specialist_Report_1"
                End With
                Throw
            Finally
                ' Runs on success and on failure. The connection is closed only if Open got that
                ' far.
                sqlCmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ds.Tables(0)
        End Function


        ' The alarm list's rows, which SK_ReceiptD_Alarm_1 lists and SK_ReceiptD_Alarm_1_Count counts.
        Private Function SK_ReceiptD_Alarm_1_SelectQuery() As String
            Dim SelectQuery_ As String = ""
            SelectQuery_ &= "SELECT A.RowID" & vbCrLf
            SelectQuery_ &= ",A.ItemNo" & vbCrLf
            SelectQuery_ &= ",A.ItemName" & vbCrLf
            SelectQuery_ &= ",A.Calibration" & vbCrLf
            SelectQuery_ &= ",A.Test" & vbCrLf
            SelectQuery_ &= ",A.Repair" & vbCrLf
            SelectQuery_ &= ",A.ApproximateFDateOfReturnItem" & vbCrLf
            SelectQuery_ &= ",A.IsAssignedToSpecialist" & vbCrLf
            SelectQuery_ &= ",A.AssignedToSpecialistFDate" & vbCrLf
            SelectQuery_ &= ",A.IsOutsourc" & vbCrLf
            SelectQuery_ &= ",A.OutsourcingFDate" & vbCrLf
            SelectQuery_ &= ",RH.ReceiptFDate" & vbCrLf
            ' Days from ApproximateDateOfReturnItem to now. This column differs from the
            ' ApproximateFDateOfReturnItem column selected above. A return date ten days ago gives
            ' 10.
            SelectQuery_ &= ",DATEDIFF(DAY,A.ApproximateDateOfReturnItem,GETDATE()) as DaysAfterReturnDays" & vbCrLf
            SelectQuery_ &= ",P.RowCode AS GN_Person_GN_Fix_PersonType_ID_C" & vbCrLf
            SelectQuery_ &= ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_N" & vbCrLf
            SelectQuery_ &= ",CH.CertificateNo" & vbCrLf
            SelectQuery_ &= ",CH.IsFinish" & vbCrLf
            SelectQuery_ &= ",SIH.DocNo" & vbCrLf
            SelectQuery_ &= ",SIH.InvoiceFDate" & vbCrLf
            SelectQuery_ &= ",SIH.CanDeliver" & vbCrLf
            SelectQuery_ &= "FROM SK_ReceiptD A" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SK_ReceiptH RH ON A.SK_ReceiptH_ID = RH.RowID" & vbCrLf
            ' The joins are all LEFT, but a receipt line with several certificates or invoice
            ' links appears once for each combination. The list and the count both see every copy.
            SelectQuery_ &= "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON RH.GN_Person_GN_Fix_PersonType_ID = PFPT.RowID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SK_CertificateH CH ON A.RowID = CH.SK_ReceiptD_ID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SK_SaleInvoiceD_ReceiptD SIDRD ON A.RowID = SIDRD.SK_ReceiptD_ID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SK_SaleInvoiceD SIND ON SIDRD.SK_SaleInvoiceD_ID = SIND.RowID" & vbCrLf
            SelectQuery_ &= "LEFT JOIN SK_SaleInvoiceH SIH ON SIND.SK_SaleInvoiceH_ID = SIH.RowID" & vbCrLf
            SelectQuery_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Keeps lines more than the company's setting in days past their return date. A NULL
            ' setting becomes 0, so any positive overdue passes. With no setting row, the subquery
            ' yields NULL and no line passes. More than one row for the company raises an error.
            SelectQuery_ &= "AND ((DATEDIFF(DAY,A.ApproximateDateOfReturnItem,GETDATE())) > (SELECT ISNULL(GAS.SK_AlarmReceiptDNotDeliveredDays,0) FROM GN_AppSetting GAS WHERE (GAS.GN_Company_ID = @GN_Company_ID)))" & vbCrLf
            SelectQuery_ &= "AND (A.IsDelivered = 'False')" & vbCrLf
            ' This filter is on the joined invoice header, so lines without an invoice, whose SIH
            ' columns are NULL, are dropped.
            SelectQuery_ &= "AND (SIH.IsDelivered = 0)" & vbCrLf
            SelectQuery_ &= "" & vbCrLf
            Return SelectQuery_
        End Function

        ''' <summary>
        ''' Wraps the shared alarm query with the caller's Where_ filter, written as AND on the
        ''' outer column names. It returns the lines with the most overdue first.
        ''' </summary>
        Public Function SK_ReceiptD_Alarm_1(ByVal Where_ As String) As DataTable
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim sqlCmd As New SqlCommand

            Try

                ' Built from the same text that SK_ReceiptD_Alarm_1_Count uses, so the list and
                ' its count apply identical conditions.
                Dim SelectQuery_ As String = SK_ReceiptD_Alarm_1_SelectQuery()


                '-------------------------- Complete Query
                Dim CompleteQuery_ As String = ""
                CompleteQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CompleteQuery_ &= "SELECT * FROM " & vbCrLf
                CompleteQuery_ &= "(" & SelectQuery_ & ")Q" & vbCrLf
                CompleteQuery_ &= "WHERE (1=1) " & vbCrLf
                CompleteQuery_ &= "" & Where_ & vbCrLf
                ' Most overdue first. Ties keep no set order.
                CompleteQuery_ &= "ORDER BY DaysAfterReturnDays DESC " & vbCrLf
                CompleteQuery_ &= "" & vbCrLf


                cn.Open()

                sqlCmd.Connection = cn
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandTimeout = 2000
                sqlCmd.CommandText = CompleteQuery_

                With sqlCmd
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With

                da.SelectCommand = sqlCmd
                da.Fill(ds)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Alarm_1"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Alarm_1"
                End With
                Throw
            Finally
                sqlCmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If
            End Try
            Return ds.Tables(0)
        End Function

        ''' <summary>
        ''' Counts the rows SK_ReceiptD_Alarm_1 would return for the same Where_. It uses
        ''' ExecuteScalar instead of a DataSet.
        ''' </summary>
        Public Function SK_ReceiptD_Alarm_1_Count(ByVal Where_ As String) As Integer
            Dim cn As New SqlConnection(CnString)
            Dim sqlCmd As New SqlCommand
            Dim cnt_ As Integer = 0
            Try

                Dim SelectQuery_ As String = SK_ReceiptD_Alarm_1_SelectQuery()


                '-------------------------- Complete Query
                Dim CompleteQuery_ As String = ""
                CompleteQuery_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Counting on the wrapped query keeps the count in step with the list, including
                ' the duplicates the joins produce.
                CompleteQuery_ &= "SELECT COUNT(*) AS CountRecords FROM " & vbCrLf
                CompleteQuery_ &= "(" & SelectQuery_ & ")Q" & vbCrLf
                CompleteQuery_ &= "WHERE (1=1) " & vbCrLf
                CompleteQuery_ &= "" & Where_ & vbCrLf
                CompleteQuery_ &= "" & vbCrLf


                cn.Open()

                sqlCmd.Connection = cn
                sqlCmd.CommandType = CommandType.Text
                sqlCmd.CommandTimeout = 2000
                sqlCmd.CommandText = CompleteQuery_
                sqlCmd.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The scalar result goes through Validating.GetNumericValue with -1D as its other
                ' argument, and then to Int32.
                cnt_ = Convert.ToInt32(Validating.GetNumericValue(sqlCmd.ExecuteScalar, -1D))

            Catch SqlExp As SqlException
                ' Unlike the other two methods, this one does not rethrow. After Err_ is filled,
                ' execution continues to the return of cnt_.
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Alarm_1_Count"
                End With

            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "SK_ReceiptD_Alarm_1_Count"
                End With

            Finally
                sqlCmd.Dispose()
                If cn.State = ConnectionState.Open Then
                    cn.Close()
                End If

            End Try

            Return cnt_

        End Function

    End Class
End Namespace
