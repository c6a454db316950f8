Imports ERP_Common.PublicVariables
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace Warehouse
''' <summary>
''' Reads rows from the WH_Fix_OutputDocHDestination table into DataTables, either a single row by
''' RowID or all rows passing a filter fragment supplied by the caller. Each query method creates
''' and opens a fresh SqlConnection from CnString, fills a DataSet, and returns its first table. The
''' connection is closed in Finally. Errors are recorded in the shared Err_ object with the failing
''' method's name before the exception is rethrown to the caller.
''' </summary>
Public Class WH_Fix_OutputDocHDestination

    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each method appends its own name to it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Fix_OutputDocHDestination."
    Public Const TableName_ As String = "WH_Fix_OutputDocHDestination"
    ''' <summary>
    ''' Column names of the table, for reading fields from the returned DataTable rows.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the given transaction and connection; the query methods below build their own
    ''' connection from CnString and do not read these fields.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Looks up rows by RowID; an unmatched id yields a table with columns and zero rows rather
    ''' than Nothing.
    ''' </summary>
    Public Function Select_By_RowID(RowID_ As Int64) As DataTable
        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand

        Try
            CN_.Open()
            ' The builder's command replaces the empty one created above; the filter uses @RowID,
            ' which is bound as a parameter on the next lines.
            Cmd_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = CN_
            ' CommandTimeout is in seconds.
            Cmd_.CommandTimeout = 2000

            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Stores both the VB error number and the SQL error code, separated by "/".
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows the same exception after logging, preserving its stack trace.
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            ' Closing here covers every exit path, including exceptions from Open or Fill.
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        ' Only reached when Fill succeeded, since both catch blocks rethrow.
        Return Ds_.Tables(0)
    End Function

    ''' <summary>
    ''' Where_ is appended as raw SQL after "WHERE (1=1)"; pass "" for all rows or a fragment such
    ''' as "AND RowName = 'X'".
    ''' </summary>
    Public Function Select_All( _
        ByVal Where_ As String _
        ) As DataTable

        Dim Ds_ As New DataSet
        Dim Da_ As New SqlDataAdapter
        Dim CN_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand

        Try


            Dim strSQL_ = ""
            strSQL_ &= "SELECT A.*" & vbCrLf
            strSQL_ &= "FROM WH_Fix_OutputDocHDestination A " & vbCrLf
            strSQL_ &= "WHERE (1 = 1)" & vbCrLf
            strSQL_ &= "" & vbCrLf

            Dim FinalQuery As String = ""
            ' Sets the session to read uncommitted data for this batch; the SET yields no result
            ' set, so Tables(0) holds the SELECT output.
            FinalQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            FinalQuery &= "SELECT * FROM " & vbCrLf
            ' The inner query is exposed as derived table Q so the caller's filter refers to plain
            ' column names.
            FinalQuery &= "(" & strSQL_ & ")Q" & vbCrLf
            FinalQuery &= "WHERE (1=1) " & vbCrLf
            FinalQuery &= Where_ & vbCrLf
            FinalQuery &= "" & vbCrLf

            CN_.Open()
            Cmd_.Connection = CN_
            Cmd_.CommandTimeout = 2000
            Cmd_.CommandType = CommandType.Text
            Cmd_.CommandText = FinalQuery
            Da_.SelectCommand = Cmd_
            Da_.Fill(Ds_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If CN_.State = ConnectionState.Open Then CN_.Close()
        End Try

        Return Ds_.Tables(0)

    End Function

End Class
End Namespace
