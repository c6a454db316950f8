Imports ERP_Common.PublicVariables
Imports ERP_Common.GlobalVariables
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating

Namespace Purchase
Public Class PR_POD_PR_RFPD
    ''' <summary>
    ''' Prefix joined with a routine name into Err_.ErrRutine, so a recorded error shows which class
    ''' and method caught it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Purchase.PR_POD_PR_RFPD."
    ''' <summary>
    ''' Table name passed to the SQL_Builder helpers. The column constants below supply the insert
    ''' column list and the delete and select filters.
    ''' </summary>
    Public Const TableName_ As String = "PR_POD_PR_RFPD"
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const PR_PurchaseOrderD_ID As String = "PR_PurchaseOrderD_ID"
    Public Const PR_RequestForPurchaseD_ID As String = "PR_RequestForPurchaseD_ID"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Only Insert_ and Delete_ use Transaction_ and Connection_. The select and check methods open
    ''' their own connection from CnString, so they run outside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property


    ''' <summary>
    ''' Use this constructor before calling Insert_ or Delete_. The parameterless one leaves both
    ''' fields Nothing, which suits only the select and check methods.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub

#Region "CRUD"

    ''' <summary>
    ''' Returns True only when the insert runs without an exception. On failure the details go to
    ''' Err_ and False is returned without rethrowing, so the caller must check the result and
    ''' decide whether to roll back the shared transaction.
    ''' </summary>
    Public Function Insert_(ByVal PR_PurchaseOrderD_ID_ As Int64, ByVal PR_RequestForPurchaseD_ID_ As Int64, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand
        Try
            ' The company column is not a parameter. It is always taken from CurrentCompanyInfo_
            ' at the moment of the insert.
            Dim GN_Company_ID_ As Int32 = CurrentCompanyInfo_.RowID
            ' Col_Name and Col_Value are matched by position. A new column must go at the same
            ' index in both arrays.
            Dim Col_Name() As Object = {GN_Company_ID, PR_PurchaseOrderD_ID, PR_RequestForPurchaseD_ID, RowDesc, UniqueIdentifierValue}
            Dim Col_Value() As Object = {GN_Company_ID_, PR_PurchaseOrderD_ID_, PR_RequestForPurchaseD_ID_, RowDesc_, UniqueIdentifierValue_}
            ' The built command replaces the one created at declaration, so Finally disposes the
            ' command that actually ran.
            Cmd = Build_Insert_Command(TableName_, Col_Name, Col_Value)
            ' ExecuteNonQuery needs an open connection, and when that connection has a pending
            ' transaction the command must carry that transaction, so both properties must be set
            ' beforehand.
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            Result = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' Combines the VB Err.Number and the provider ErrorCode, separated by a slash, into
            ' one string.
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes by RowID alone, with no company filter. Result is True whenever the command runs,
    ''' even if no row matched, because the affected-row count is not read.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Int64) As Boolean
        Dim Result As Boolean = False
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim Col_Name() As Object = {RowID}
            Dim Col_Value() As Object = {RowID_}
            Cmd = Build_Delete_Command(TableName_, Col_Name, Col_Value)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.CommandTimeout = 300
            Cmd.ExecuteNonQuery()
            Result = True
        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Cmd.Dispose()
        End Try
        Return Result
    End Function
#End Region

    ''' <summary>
    ''' By Key Value
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        ' Unlike the write methods, this opens its own connection and rethrows after filling Err_,
        ' so callers receive the exception.
        Dim RecordDs As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand
        Try

            Cn.Open()
            ' The builder gets the filter text with a placeholder; the value is bound as a
            ' parameter just below.
            Cmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            Da.Fill(RecordDs)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' After a successful Fill the first table exists; it is empty when no row has that RowID.
        Return RecordDs.Tables(0)
    End Function

    ''' <summary>
    ''' Return True if it is Unique
    ''' </summary>
    Public Function IsUnique_PR_RequestForPurchaseD_ID(ByVal PR_RequestForPurchaseD_ID_ As Int64, ByVal RowID_ As Int64) As Boolean
        ' Counts rows with the same PR_RequestForPurchaseD_ID other than RowID_. Example: rows 7
        ' and 9 both hold 42, so (42, 7) counts row 9, giving 1 and False. If only row 7 holds 42,
        ' (42, 7) gives 0 and True. The count is not filtered by company.
        Dim Result As Boolean = False
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim QS As String = ""

            ' Dirty reads let this separate connection count rows that are still uncommitted,
            ' including rows inserted in the caller's open transaction.
            QS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QS &= "SELECT COUNT(*) " & vbCrLf
            QS &= "FROM PR_POD_PR_RFPD A" & vbCrLf
            QS &= "WHERE (A.PR_RequestForPurchaseD_ID = @PR_RequestForPurchaseD_ID)" & vbCrLf
            QS &= "AND (A.RowID <> @RowID)" & vbCrLf
            QS &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = QS
            With Cmd
                .Parameters.AddWithValue("@PR_RequestForPurchaseD_ID", PR_RequestForPurchaseD_ID_)
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Dim Obj As Object = Cmd.ExecuteScalar()
            ' The scalar goes through GetNumericValue and is converted to Int64 before comparing
            ' with zero.
            If CType(GetNumericValue(Obj, 0D), Int64) = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_PR_RequestForPurchaseD_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_PR_RequestForPurchaseD_ID"
        Finally
            ' The command is released by setting it to Nothing, and the connection is closed only
            ' if it reached the Open state.
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Builds an inner query for one PR_PurchaseOrderD_ID, adding request header and detail fields
    ''' and the measure unit name. It wraps that as derived table Q, then appends Where_ as given.
    ''' </summary>
    Public Function Select_All(ByVal PR_PurchaseOrderD_ID_ As Int64, ByVal Where_ As String) As DataTable
        Dim RecordDs As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim OrderBy_ As String = ""
            Dim QSC As String = ""
            QSC &= "SELECT A.*" & vbCrLf
            QSC &= ",RFPH.FDate AS RFPH_FDate" & vbCrLf
            QSC &= ",RFPH.DocNo AS RFPH_DocNo" & vbCrLf
            QSC &= ",RFPD.PR_RequestForPurchaseH_ID" & vbCrLf
            QSC &= ",RFPD.QuantityAccepted" & vbCrLf
            QSC &= ",RFPD.FDateNeed" & vbCrLf
            QSC &= ",MU.RowName AS CM_MeasureUnit_ID_N" & vbCrLf
            QSC &= "FROM PR_POD_PR_RFPD A " & vbCrLf
            ' INNER JOINs drop any link row whose detail, header or measure unit row is absent.
            QSC &= "INNER JOIN PR_RequestForPurchaseD RFPD ON A.PR_RequestForPurchaseD_ID = RFPD.RowID" & vbCrLf
            QSC &= "INNER JOIN PR_RequestForPurchaseH RFPH ON RFPD.PR_RequestForPurchaseH_ID = RFPH.RowID" & vbCrLf
            QSC &= "INNER JOIN CM_MeasureUnit MU ON RFPD.CM_MeasureUnit_ID = MU.RowID" & vbCrLf
            QSC &= "WHERE (A.PR_PurchaseOrderD_ID = @PR_PurchaseOrderD_ID)" & vbCrLf
            QSC &= vbCrLf

            Dim QS As String = ""
            QS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QS &= OrderBy_ & vbCrLf
            QS &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ refer to aliased columns such as RFPH_DocNo or
            ' CM_MeasureUnit_ID_N by name.
            QS &= "(" & QSC & ")Q" & vbCrLf
            ' Because of "WHERE (1=1)", Where_ must be empty or begin with AND, for example "AND
            ' RFPH_DocNo = ...". An empty Where_ returns every row for that order line.
            QS &= "WHERE (1=1) " & vbCrLf
            QS &= Where_ & vbCrLf
            QS &= vbCrLf
            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = QS
            Cmd.Parameters.AddWithValue("@PR_PurchaseOrderD_ID", PR_PurchaseOrderD_ID_)
            Da.SelectCommand = Cmd
            Da.Fill(RecordDs)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Cmd.Dispose()
            Da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' The first table holds the outer SELECT's rows; the SET statement returns no result set.
        Return RecordDs.Tables(0)
    End Function

    ''' <summary>
    ''' Return True if Exist
    ''' </summary>
    Public Function IsExist_PR_PurchaseOrderD_ID(ByVal PR_PurchaseOrderD_ID_ As Int64) As Boolean
        ' True when at least one row for the current company has the given PR_PurchaseOrderD_ID.
        ' As with the uniqueness check, errors are swallowed and leave False, which reads as "no
        ' rows".
        Dim Result As Boolean = False
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlCommand
        Try
            Dim QS As String = ""

            QS &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            QS &= "SELECT COUNT(*) " & vbCrLf
            QS &= "FROM PR_POD_PR_RFPD A" & vbCrLf
            ' The company filter here comes from CurrentCompanyInfo_, the same source Insert_
            ' uses, so a row inserted by this class is found only while the same company is
            ' current.
            QS &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QS &= "AND (A.PR_PurchaseOrderD_ID = @PR_PurchaseOrderD_ID) " & vbCrLf
            QS &= vbCrLf

            Cn.Open()
            Cmd.Connection = Cn
            Cmd.CommandTimeout = 2000
            Cmd.CommandType = CommandType.Text
            Cmd.CommandText = QS
            With Cmd
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@PR_PurchaseOrderD_ID", PR_PurchaseOrderD_ID_)
            End With

            Dim Obj As Object = Cmd.ExecuteScalar()
            If CType(GetNumericValue(Obj, 0D), Int64) > 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsExist_PR_PurchaseOrderD_ID"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsExist_PR_PurchaseOrderD_ID"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return Result
    End Function

End Class
End Namespace
