Imports ERP_Common
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaValidation
Namespace Banking
Public Class BN_Fix_LoanType2
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each method appends its own name, e.g.
    ''' "ERP_DatabaseLayer.Banking.BN_Fix_LoanType2.Select_By_RowID".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_LoanType2."
    ''' <summary>
    ''' Placed into the SQL text of every query below; the column-name constants let callers address
    ''' the returned DataTable columns by name.
    ''' </summary>
    Public Const TableName_ As String = "BN_Fix_LoanType2"
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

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


#Region "Constructor"
    ''' <summary>
    ''' Holds a caller-supplied transaction and connection; the query methods below each open a
    ''' separate local connection from CnString.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Returns the rows whose RowID equals RowID_, or an empty table when none match; errors are
    ''' written to Err_ and rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_SelectAll As New SqlCommand
        Try
            Connection_.Open()
            ' Overwrites the command created above; the generated text must include the @RowID
            ' placeholder bound below.
            Command_SelectAll = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, " RowID = @RowID")
            Command_SelectAll.Connection = Connection_
            ' CommandTimeout is in seconds, so the query is allowed up to 2000 seconds.
            Command_SelectAll.CommandTimeout = 2000
            Command_SelectAll.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = Command_SelectAll
            ' Even for zero rows, Fill adds a table to DS_, so Tables(0) can be read after the
            ' Finally block.
            DA_.Fill(DS_)
        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            ' Combines the VB error number and the SqlException HRESULT into text, e.g. 5 and -1
            ' give "5/-1".
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch ex As Exception
            Err_.ErrNumber = Err.Number
            Err_.ErrDesc = Err.Description
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            ' Disposes the builder's command; the connection is closed only if Open had succeeded.
            Command_SelectAll.Dispose()
            DA_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns all rows, narrowed by Where_, in ascending RowID order; errors are written to Err_
    ''' and rethrown.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim DA_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_Select As New SqlCommand
        Try
            Dim Head As String = ""
            ' The inner query names the table A and the outer query wraps it as Q, so Where_ uses
            ' bare column names.
            Head += "SELECT A.*" & vbCrLf
            Head += "FROM " & BN_Fix_LoanType2.TableName_ & " A " & vbCrLf
            Head += "WHERE (1 = 1)" & vbCrLf
            Head += "" & vbCrLf

            Dim Str_SELECT_STAT As String = ""
            ' The read does not wait on other transactions' locks, so uncommitted rows may appear
            ' in the result.
            Str_SELECT_STAT += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_SELECT_STAT += "SELECT * FROM " & vbCrLf
            Str_SELECT_STAT += "(" & Head & ")Q" & vbCrLf
            Str_SELECT_STAT += "WHERE (1=1) " & vbCrLf
            ' Appended as raw SQL after WHERE (1=1), so it must open with a connector: "AND
            ' RowName = 'X'" gives "WHERE (1=1) AND RowName = 'X'", and "" returns everything.
            Str_SELECT_STAT += " " & Where_ & "" & vbCrLf
            Str_SELECT_STAT += "ORDER BY RowID ASC" & vbCrLf
            Str_SELECT_STAT += "" & vbCrLf
            Connection_.Open()
            Command_Select.Connection = Connection_
            ' No CommandTimeout is set, so the SqlCommand default of 30 seconds applies.
            Command_Select.CommandType = CommandType.Text
            Command_Select.CommandText = Str_SELECT_STAT
            DA_.SelectCommand = Command_Select
            DA_.Fill(DS_)
        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrNumber = Err.Number
            Err_.ErrDesc = Err.Description
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Command_Select.Dispose()
            DA_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return DS_.Tables(0)
    End Function
    ''' <summary>
    ''' Returns the Caption for RowID_; errors are stored in Err_ and not rethrown, so a failure
    ''' also yields "" and only Err_ reveals it.
    ''' </summary>
    Public Function Get_Caption(ByVal RowID_ As Int64) As String
        Dim Output As String = ""
        Dim Connection_ As New SqlConnection(CnString)
        Dim Command_ As New SqlCommand
        Try
            Dim Head As String = ""
            Head += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Head += "SELECT A.Caption " & vbCrLf
            Head += "FROM " & BN_Fix_LoanType2.TableName_ & " A" & vbCrLf
            Head += "WHERE (A.RowID = @RowID)" & vbCrLf
            Head += "" & vbCrLf
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandTimeout = 2000
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Head
            Command_.Parameters.AddWithValue("@RowID", RowID_)
            ' ExecuteScalar returns the first column of the first row, or Nothing when no row
            ' matches; GetStringValue is given "" as its fallback.
            Output = Validating.GetStringValue(Command_.ExecuteScalar, "")
        Catch Ex As SqlException
            Err_.ErrDesc = Ex.Message
            Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Finally
            ' Closes the connection whether the query succeeded or failed.
            Command_ = Nothing
            If Connection_.State = ConnectionState.Open Then Connection_.Close()
        End Try
        Return Output
    End Function
End Class
End Namespace
