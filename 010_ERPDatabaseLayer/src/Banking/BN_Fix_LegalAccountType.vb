Imports ERP_Common
Imports ERP_Common.AppErrors
Imports ERP_Common.Enums

Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports System.Data
Imports System.Data.SqlClient


Namespace Banking
''' <summary>
''' Reads the BN_Fix_LegalAccountType table: whole rows by RowID, a list filtered by caller-supplied
''' SQL text, or a single Caption. Each call creates a fresh SqlConnection from CnString, runs one
''' query and closes the connection in Finally. Select_By_RowID and Select_All fill Err_ and then
''' rethrow, so callers see the exception. Get_Caption fills Err_ and returns "" instead. The public
''' constants are the column names callers use to read the returned DataTable rows.
''' </summary>
Public Class BN_Fix_LegalAccountType

    ''' <summary>
    ''' Prefixed to the method name in Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.Banking.BN_Fix_LegalAccountType.Get_Caption".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_LegalAccountType."
    ''' <summary>
    ''' Only Select_By_RowID passes this constant to SQL_Builder; the other two methods embed the
    ''' table name in their SQL strings.
    ''' </summary>
    Public Const TableName_ As String = "BN_Fix_LegalAccountType"


    Public Const RowID                     As String = "RowID"
    Public Const RowName                   As String = "RowName"
    Public Const Caption                   As String = "Caption"
    Public Const RowDesc                   As String = "RowDesc"
    Public Const UniqueIdentifierValue     As String = "UniqueIdentifierValue"


    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection

    ''' <summary>
    ''' Holds a caller-supplied transaction, but no command in this class is attached to it or to
    ''' Connection, since each method opens its own connection.
    ''' </summary>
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
    ''' Stores both references unchanged. The parameterless overload leaves them Nothing, and the
    ''' queries work identically either way.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
                   ByVal _Connection As SqlClient.SqlConnection)

        Transaction_ = _Transaction
        Connection_ = _Connection

    End Sub

    Public Sub New()


    End Sub

#Region "Select"
    '----------------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable


        ' Fetches every column of the rows matching RowID. An unknown key returns an empty table,
        ' and errors reach the caller after Err_ is set.
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try

            Cn.Open()
            ' The builder's command replaces the one created at declaration, so Finally disposes
            ' this one. Its filter uses @RowID, matching the parameter added below.
            Cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd.Connection = Cn
            ' Gives the lookup up to 2000 seconds instead of the 30-second default.
            Cmd.CommandTimeout = 2000
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Da.SelectCommand = Cmd
            Da.Fill(Ds)

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            ' Builds text such as "5/-2146232060": Err.Number, a slash, then ErrorCode.
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' The rethrow keeps the original stack, and Finally still runs to close the
            ' connection.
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

        ' This line runs only when Fill succeeded, and that call always creates a table for a
        ' SELECT, even one with no rows.
        Return Ds.Tables(0)
    End Function
    '----------------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal IsActive_ As IsActive, ByVal BN_Customer_ID_ As Int64, ByVal Where_ As String) As DataTable
        ' Selects all columns into derived table Q and appends Where_ unchanged after WHERE (1=1),
        ' so Where_ must be empty or start with AND or OR. For example, "AND RowName = 'X'" leaves
        ' only rows named X.
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim _Select As String = ""
            _Select &= "SELECT A.*" & vbNewLine
            _Select &= "FROM BN_Fix_LegalAccountType A " & vbNewLine
            _Select &= "WHERE (1 = 1)" & vbNewLine
            _Select &= "" & vbNewLine

            Dim StrSql As String = ""
            ' READ UNCOMMITTED means the read does not wait on locks held by writers and can see
            ' uncommitted changes.
            StrSql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            StrSql &= "SELECT * FROM " & vbNewLine
            StrSql &= "(" & _Select & ")Q" & vbNewLine
            StrSql &= "WHERE (1=1) " & vbNewLine
            StrSql &= Where_ & vbNewLine

            ' Requires a RowCode column to exist; without it the SqlException below is recorded
            ' and rethrown.
            StrSql &= "ORDER BY RowCode ASC" & vbNewLine
            StrSql &= "" & vbNewLine

            ' This command keeps the default 30-second timeout.
            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandType = CommandType.Text
                .CommandText = StrSql
            End With
            Da.SelectCommand = Cmd
            Da.Fill(Ds)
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
        Return Ds.Tables(0)
    End Function
    '----------------------------------------------------------------------------------------------------
    Public Function Get_Caption(ByVal RowID_ As Int64) As String
        ' Returns one row's Caption. It swallows failures, so "" can mean no row, an empty value,
        ' or an error recorded in Err_.
        Dim Ret As String = ""
        Dim Cn As New SqlConnection(CnString)
        Dim Cmd As New SqlClient.SqlCommand

        Try
            Dim _Select As String = ""
            _Select &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            _Select &= "SELECT A.Caption " & vbNewLine
            _Select &= "FROM BN_Fix_LegalAccountType A" & vbNewLine
            _Select &= "WHERE (A.RowID = @RowID)" & vbNewLine
            _Select &= "" & vbNewLine

            Cn.Open()
            With Cmd
                .Connection = Cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = _Select
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar returns Nothing when no row matches, and GetStringValue is given
                ' "" as the value to use then.
                Ret = Validating.GetStringValue(.ExecuteScalar, "")
            End With

        Catch ex As SqlClient.SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Finally
            Cmd = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        ' Ret is still "" if the query threw before the assignment.
        Return Ret
    End Function
    '----------------------------------------------------------------------------------------------------
#End Region


End Class
End Namespace
