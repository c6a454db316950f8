Option Strict Off
Option Explicit On

Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.CharMan

Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataReader
Imports System.Data.SqlClient.SqlException


Namespace Purchase
    ''' <summary>
    ''' Reads and writes rows of the PR_InvoiceReturnIncrease table, each holding an increase
    ''' percent and total tied to one return header through PR_InvoiceReturnH_ID. Insert_ and
    ''' Delete_ run on the connection and transaction the caller supplies. After changing a row,
    ''' each asks PR_InvoiceReturnD.Update_SummurizeInHeader to recompute that header's totals
    ''' inside the same transaction. The select and scalar methods instead open their own connection
    ''' from CnString, and most of them read with READ UNCOMMITTED, so they see rows the caller's
    ''' open transaction has written. Errors are recorded in Err_: writes report them by returning
    ''' False, the scalars by returning -1, and the selects rethrow.
    ''' </summary>
    Public Class PR_InvoiceReturnIncrease

        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease."

        ''' <summary>
        ''' Column names used when building commands; Insert_ pairs them by position with its
        ''' values, and Select_All's callers can refer to them in Where_.
        ''' </summary>
        Public Const TableName_ As String = "PR_InvoiceReturnIncrease"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PR_InvoiceReturnH_ID As String = "PR_InvoiceReturnH_ID"
        Public Const PR_InvoiceIncreaseType_ID As String = "PR_InvoiceIncreaseType_ID"
        Public Const PR_Fix_PercentOrPrice_ID As String = "PR_Fix_PercentOrPrice_ID"
        Public Const IncreasePercent As String = "IncreasePercent"
        Public Const IncreaseTot As String = "IncreaseTot"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        'Invoke User============================
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Set through the two-argument constructor or the properties and used only by Insert_ and
        ''' Delete_, so both must be set, with the connection open, before those are called.
        ''' </summary>
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Transaction = Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Connection = Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing, which suits the select methods. Insert_
        ''' and Delete_ would then fail at ExecuteNonQuery, which throws InvalidOperationException
        ''' without a connection; that exception is caught, so they return False.
        ''' </summary>
        Public Sub New()
        End Sub
        'Invoke User============================

#Region " Database Function "

#Region " Insert "

        'sp_Generator Insert, PR_InvoiceReturnIncrease
        Public Function Insert_(ByVal PR_InvoiceReturnH_ID_ As Long, _
                                ByVal PR_InvoiceIncreaseType_ID_ As Long, _
                                ByVal PR_Fix_PercentOrPrice_ID_ As Integer, _
                                ByVal IncreasePercent_ As Decimal, _
                                ByVal IncreaseTot_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim DBCmd As New SqlCommand

            Try
                ' Starting at False means any Exit Function or caught exception below returns
                ' False.
                Insert_ = False

                ' Company and user come from the session globals rather than parameters, stamping
                ' GN_Company_ID and InsertedBy on every inserted row.
                Dim PublicVariables_CurrentCompanyInfo_RowID As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim PublicVariables_CurrentUserInfo_RowID As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateShamsiInsert As String = strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                'sp_Generator Insert
                Dim FieldName() As Object = {GN_Company_ID, _
                                             PR_InvoiceReturnH_ID, _
                                             PR_InvoiceIncreaseType_ID, _
                                             PR_Fix_PercentOrPrice_ID, _
                                             IncreasePercent, _
                                             IncreaseTot, _
                                             RowDesc, _
                                             InsertedBy, _
                                             FDateInsert, _
                                             FTimeInsert, _
                                             UniqueIdentifierValue}
                ' Each value sits at the same index as its column in FieldName, so adding a column
                ' means adding to both arrays at the same position.
                Dim FieldValue() As Object = {PublicVariables_CurrentCompanyInfo_RowID, _
                                              PR_InvoiceReturnH_ID_, _
                                              PR_InvoiceIncreaseType_ID_, _
                                              PR_Fix_PercentOrPrice_ID_, _
                                              IncreasePercent_, _
                                              IncreaseTot_, _
                                              RowDesc_, _
                                              PublicVariables_CurrentUserInfo_RowID, _
                                              FDateShamsiInsert, _
                                              FTimeInsert_, _
                                              UniqueIdentifierValue_}

                DBCmd = Build_Insert_Command(TableName_, _
                                             FieldName, _
                                             FieldValue)

                ' Enlisting in the caller's transaction lets the insert and the header update
                ' below commit or roll back together.
                DBCmd.Connection = Connection_
                DBCmd.Transaction = Transaction_
                '2020/07/13
                DBCmd.CommandTimeout = 300
                DBCmd.ExecuteNonQuery()

                'Update Summurize On Header
                Dim BPR_InvoiceReturnD As New PR_InvoiceReturnD(Transaction_, Connection_)
                ' If the header update fails, the function exits with False but the inserted row
                ' stays in the open transaction; the caller must roll back to discard it.
                If BPR_InvoiceReturnD.Update_SummurizeInHeader(PR_InvoiceReturnH_ID_) = False Then Exit Function

                Insert_ = True

            Catch ex As SqlException
                ' The error is only recorded in Err_, not rethrown, so callers must check the
                ' False result and read Err_ for details.
                Err_.ErrDesc = ex.Message
                ' The number is stored as "Err.Number/SqlException.ErrorCode" text.
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Insert_"
            Finally
                ' Runs on every path, including the Exit Function after a failed header update.
                DBCmd.Dispose()
            End Try
        End Function

#End Region

#Region " Delete "

        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim DBCmd As New SqlCommand

            Try

                Delete_ = False

                'sp_Generator Delete
                Dim FieldName_() As Object = {RowID}
                Dim FieldValue_() As Object = {RowID_}

                ' The command is built here but not executed until the header ID has been
                ' resolved.
                DBCmd = Build_Delete_Command(TableName_, FieldName_, FieldValue_)
                DBCmd.Connection = Connection_
                DBCmd.Transaction = Transaction_
                '2020/07/13
                DBCmd.CommandTimeout = 300

                ' The header ID must be read before the delete, because afterwards the row is gone
                ' and the header to resummarize could not be found. The lookup uses its own
                ' connection with READ UNCOMMITTED, so it still sees a row inserted earlier in the
                ' caller's uncommitted transaction.
                Dim PR_InvoiceReturnH_ID As Long = Get_PR_InvoiceReturnH_ID(RowID_)
                ' -1 means no row has that RowID or the lookup failed. For example, Delete_ with a
                ' nonexistent ID returns False without executing the delete.
                If PR_InvoiceReturnH_ID = -1 Then Exit Function
                DBCmd.ExecuteNonQuery()

                'Update Summurize On Header
                Dim BPR_InvoiceReturnD As New PR_InvoiceReturnD(Transaction_, Connection_)
                ' Recomputes the header totals now that this row no longer counts toward them.
                If BPR_InvoiceReturnD.Update_SummurizeInHeader(PR_InvoiceReturnH_ID) = False Then Exit Function

                Delete_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Delete_"
            Finally
                DBCmd.Dispose()
            End Try

        End Function

#End Region

#Region " Select "

#Region " Select "

        'sp_Generator Select_By_Key
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim DBDA As New SqlDataAdapter
            Dim DBDS As New DataSet
            ' Unlike the other reads here, this does not use Connection_ or Transaction_ and sets
            ' no isolation level.
            Dim DBCnn As New SqlConnection(CnString)
            Dim DBCmd As New SqlCommand

            Try
                DBCnn.Open()
                ' The @RowID in this filter must match the parameter name added below.
                DBCmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                DBCmd.Connection = DBCnn
                '2020/07/13
                DBCmd.CommandTimeout = 2000

                'Key Fields
                DBCmd.Parameters.AddWithValue("@RowID", RowID_)

                DBDA.SelectCommand = DBCmd
                DBDA.Fill(DBDS)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Select_By_RowID"
                ' After Err_ is filled, the exception is rethrown, so callers of the selects see
                ' failures as exceptions rather than a return value.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Select_By_RowID"
                Throw
            Finally
                DBCmd.Dispose()
                DBDA.Dispose()

                ' Closes only if Open succeeded; a failed Open leaves the connection closed.
                If DBCnn.State = ConnectionState.Open Then
                    DBCnn.Close()
                End If
            End Try

            ' Reached only when Fill succeeded. A RowID with no match yields an empty table that
            ' still has the columns.
            Return DBDS.Tables(0)

        End Function

        'sp_Generator Select_All
        Public Function Select_All(ByVal PR_InvoiceReturnH_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim DBDA As New SqlDataAdapter
            Dim DBDS As New DataSet
            Dim DBCnn As New SqlConnection(CnString)
            Dim DBCmd As New SqlCommand

            Try
                Dim DBWithHint As String = ""

                Dim DBSQL As String = ""

                ' The inner query adds display names from the lookup tables as the _N columns.
                DBSQL += "SELECT A.*" & vbCrLf
                DBSQL += ",IIT.RowName AS PR_InvoiceIncreaseType_ID_N" & vbCrLf
                DBSQL += ",FPOP.RowName AS PR_Fix_PercentOrPrice_ID_N" & vbCrLf
                DBSQL += "FROM PR_InvoiceReturnIncrease A " & vbCrLf
                ' Inner joins drop any row whose type or fix ID has no matching lookup row, so
                ' such rows never appear in the result.
                DBSQL += "INNER JOIN PR_InvoiceIncreaseType IIT ON A.PR_InvoiceIncreaseType_ID = IIT.RowID" & vbCrLf
                DBSQL += "INNER JOIN PR_Fix_PercentOrPrice FPOP ON A.PR_Fix_PercentOrPrice_ID = FPOP.RowID" & vbCrLf
                DBSQL += "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
                DBSQL += "" & vbCrLf

                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' DBWithHint is empty, so this adds only a blank line.
                SQL &= DBWithHint & vbCrLf
                SQL += "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the _N aliases as
                ' well as on the table's columns.
                SQL += "(" & DBSQL & ")Q" & vbCrLf
                ' Where_ is appended verbatim after (1=1), so it must be empty or begin with AND,
                ' for example " AND IncreaseTot > 0".
                SQL += "WHERE (1=1) " & vbCrLf
                SQL += Where_ & vbCrLf
                SQL += "" & vbCrLf

                DBCnn.Open()
                DBCmd.Connection = DBCnn
                '2020/07/13
                DBCmd.CommandTimeout = 2000
                DBCmd.CommandType = System.Data.CommandType.Text
                ' The parameter added next binds NULL when the ID is 0, because comparing a Long
                ' with Nothing tests for 0. Since A.PR_InvoiceReturnH_ID = NULL matches no row,
                ' Select_All(0, "") returns an empty table.
                DBCmd.CommandText = SQL

                'Key Fields
                DBCmd.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", IIf(PR_InvoiceReturnH_ID_ = Nothing, DBNull.Value, PR_InvoiceReturnH_ID_))

                'Data View
                DBDA.SelectCommand = DBCmd
                ' Fill puts the single result set into DBDS.Tables(0), which is returned after the
                ' connection is closed.
                DBDA.Fill(DBDS)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Select_All"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Select_All"
                Throw
            Finally
                DBCmd.Dispose()
                DBDA.Dispose()

                If DBCnn.State = ConnectionState.Open Then
                    DBCnn.Close()
                End If
            End Try

            Return DBDS.Tables(0)
        End Function

#End Region

#Region "Get_Scalar"

        Public Function Get_PR_InvoiceReturnH_ID(ByVal RowID_ As Long) As Long

            ' -1 is returned when the lookup finds nothing or an error is swallowed; Delete_
            ' treats it as failure.
            Dim PR_InvoiceReturnH_ID_ As Long = -1

            Dim DBCnn As New SqlConnection(CnString)
            Dim DBCmd As New SqlCommand

            Try

                Dim SQL As String = ""
                ' READ UNCOMMITTED lets this separate connection see rows still uncommitted in
                ' other transactions, including the caller's in Delete_.
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SQL += "SELECT PR_InvoiceReturnH_ID " & vbCrLf
                SQL += "FROM PR_InvoiceReturnIncrease A" & vbCrLf
                SQL += "WHERE (A.RowID = @RowID)" & vbCrLf
                SQL += "" & vbCrLf


                DBCnn.Open()
                DBCmd.Connection = DBCnn
                '2020/07/13
                DBCmd.CommandTimeout = 2000
                DBCmd.CommandType = System.Data.CommandType.Text
                DBCmd.CommandText = SQL

                DBCmd.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar yields Nothing when no row matches, and -1 is passed as the
                ' fallback for a missing value.
                PR_InvoiceReturnH_ID_ = CType(Validating.GetNumericValue(DBCmd.ExecuteScalar, Decimal.MinusOne), Long)

            Catch ex As SqlException
                ' Errors are recorded but not rethrown, so the caller only sees -1.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Get_PR_InvoiceReturnH_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Get_PR_InvoiceReturnH_ID"
            Finally
                DBCmd = Nothing
                If DBCnn.State = ConnectionState.Open Then
                    DBCnn.Close()
                End If
            End Try

            Return PR_InvoiceReturnH_ID_

        End Function

        Public Function Get_Sum_IncreaseTot(ByVal PR_InvoiceReturnH_ID_ As Long) As Decimal

            ' -1 survives only if the query throws, which separates failure from a real total of
            ' 0.
            Dim PR_InvoiceReturnD_Sum_IncreaseTot_ As Decimal = Decimal.MinusOne

            Dim DBCnn As New SqlConnection(CnString)
            Dim DBCmd As New SqlCommand

            Try

                Dim SQL As String = ""
                SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL turns the NULL that SUM gives over no rows into 0. For example, a header
                ' with rows of 150.5 and 49.5 returns 200, and a header with no rows returns 0.
                SQL += "SELECT ISNULL(SUM(A.IncreaseTot),0) " & vbCrLf
                SQL += "FROM PR_InvoiceReturnIncrease A" & vbCrLf
                SQL += "WHERE (A.PR_InvoiceReturnH_ID = @PR_InvoiceReturnH_ID)" & vbCrLf
                SQL += "" & vbCrLf

                DBCnn.Open()
                ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies,
                ' unlike the longer timeouts in the other methods.
                DBCmd.Connection = DBCnn
                DBCmd.CommandType = System.Data.CommandType.Text
                DBCmd.CommandText = SQL

                DBCmd.Parameters.AddWithValue("@PR_InvoiceReturnH_ID", PR_InvoiceReturnH_ID_)

                ' The result is converted to Decimal, with 0 passed as the fallback for a missing
                ' value.
                PR_InvoiceReturnD_Sum_IncreaseTot_ = CType(Validating.GetNumericValue(DBCmd.ExecuteScalar, Decimal.Zero), Decimal)

            Catch ex As SqlException
                ' As in Get_PR_InvoiceReturnH_ID, the error is swallowed, and the caller sees -1.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Get_Sum_IncreaseTot"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Purchase.PR_InvoiceReturnIncrease.Get_Sum_IncreaseTot"
            Finally
                DBCmd = Nothing
                If DBCnn.State = ConnectionState.Open Then
                    DBCnn.Close()
                End If
            End Try

            Return PR_InvoiceReturnD_Sum_IncreaseTot_

        End Function
#End Region

#End Region
#End Region

    End Class
End Namespace
