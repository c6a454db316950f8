Imports System
Imports System.Security
Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaDataReader
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaTypes
Imports ERP_Common
Imports ERP_Common.Businesses_Common
Imports WelmeviaLibrary

Namespace FixedAssets


    ' ClassName: FA_Fix_MethodsOfDepreciation
    ' TableName: FA_Fix_MethodsOfDepreciation
    Public Class FA_Fix_MethodsOfDepreciation

#Region "Members"
#Region "Private Const"
        ''' <summary>
        ''' Joined with the method name into ErrRutine, e.g.
        ''' "ERP_DatabaseLayer.FixedAssets.FA_Fix_MethodsOfDepreciation.Get_RowID", so the shared
        ''' error record shows where it came from.
        ''' </summary>
        Private Const ClassFullName_ = "ERP_DatabaseLayer.FixedAssets.FA_Fix_MethodsOfDepreciation."
        ''' <summary>
        ''' Used by Select_By_RowID through SQL_Builder; the SQL text in the other methods repeats
        ''' the table name literally and must be kept in step with it.
        ''' </summary>
        Public Const TableName_ = "FA_Fix_MethodsOfDepreciation"
#End Region
#Region "Public Const Columns"
        ''' <summary>
        ''' Names of columns in the returned tables, for reading rows without typing string
        ''' literals.
        ''' </summary>
        Public Const RowID = "RowID"
        Public Const RowName = "RowName"
        Public Const Caption = "Caption"
        Public Const RowDesc = "RowDesc"
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue"
#End Region

#Region "Transaction and Connection"
        ''' <summary>
        ''' None of the query methods in this class read this field or Connection_; each opens a
        ''' connection of its own from PublicVariables.CnString.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property
#End Region
        ''' <summary>
        ''' Keeps the transaction and connection as given, with no check for Nothing.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Both properties stay Nothing; the query methods work regardless.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Select Functions"
        ''' <summary>
        ''' Returns the first table of a new DataSet filled with rows whose RowID equals RowID_; an
        ''' id with no match gives an empty table, not Nothing.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim returnedDataTable As New DataSet
            Dim returnedDataAdapter As New SqlDataAdapter
            Dim returnedConnection As New SqlConnection(PublicVariables.CnString)
            Dim returnedCommand As New SqlCommand()
            Try
                returnedConnection.Open()
                ' The command created in the declaration is replaced by SQL_Builder's command for
                ' this table, filtered by the @RowID parameter added below.
                returnedCommand = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                returnedCommand.Connection = returnedConnection
                ' 2000 seconds before the command gives up.
                returnedCommand.CommandTimeout = 2000
                returnedCommand.Parameters.AddWithValue("@RowID", RowID_)
                returnedDataAdapter.SelectCommand = returnedCommand
                returnedDataAdapter.Fill(returnedDataTable)
            Catch SqlExp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
                Throw
            Finally
                ' Always runs; Close is skipped when Open never succeeded.
                returnedCommand.Dispose()
                returnedDataAdapter.Dispose()
                If (returnedConnection.State = ConnectionState.Open) Then
                    returnedConnection.Close()
                End If
            End Try
            ' Only reached after a successful Fill, which guarantees at least one table.
            Return returnedDataTable.Tables(0)
        End Function
        ''' <summary>
        ''' Where_ goes into the SQL unchanged after "WHERE (1=1)", so pass "" or a clause starting
        ''' with AND/OR; for example, "AND RowID &gt; 3" makes the final filter "WHERE (1=1) AND
        ''' RowID &gt; 3" over the wrapped query Q.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String) As DataTable
            Dim returnedDataTable As New DataSet
            Dim returnedDataAdapter As New SqlDataAdapter
            Dim returnedConnection As New SqlConnection(PublicVariables.CnString)
            Dim returnedCommand As New SqlCommand
            Try
                Dim sqlQ As String = ""
                sqlQ &= "SELECT A.*" & vbNewLine
                sqlQ &= "FROM FA_Fix_MethodsOfDepreciation A " & vbNewLine
                sqlQ &= "WHERE (1 = 1)" & vbNewLine
                sqlQ &= vbNewLine
                Dim sqlSTR As String = ""
                ' Reads at READ UNCOMMITTED, so locks held by other sessions do not block it, but
                ' uncommitted changes may appear in the result.
                sqlSTR &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                sqlSTR &= "SELECT * FROM " & vbNewLine
                ' The base query becomes the derived table Q, so Where_ and the ORDER BY work on
                ' Q's columns.
                sqlSTR &= "(" & sqlQ & ")Q" & vbNewLine
                sqlSTR &= "WHERE (1=1) " & vbNewLine
                sqlSTR &= Where_ & vbNewLine
                ' Unlike FA_Fix_AssetOperationType.Select_All, rows are ordered by RowCode, not
                ' RowID.
                sqlSTR &= "ORDER BY RowCode ASC" & vbNewLine
                sqlSTR &= "" & vbNewLine

                'Set returnedCommand
                returnedConnection.Open()
                returnedCommand.Connection = returnedConnection
                returnedCommand.CommandType = CommandType.Text
                returnedCommand.CommandText = sqlSTR
                returnedDataAdapter.SelectCommand = returnedCommand
                returnedDataAdapter.Fill(returnedDataTable)
            Catch SqlExp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                returnedCommand.Dispose()
                returnedDataAdapter.Dispose()
                If (returnedConnection.State = ConnectionState.Open) Then
                    returnedConnection.Close()
                End If
            End Try
            Return returnedDataTable.Tables(0)
        End Function
#End Region

#Region " Get Value "

        ''' <summary>
        ''' Returns the Caption for RowID_, or "" when no row matches, when the value is NULL, or on
        ''' any error; errors are only recorded in Err_, so callers cannot tell these cases apart
        ''' from the result.
        ''' </summary>
        Public Function Get_Caption(ByVal RowID_ As Int64) As String
            Dim returnValue As String = ""
            Dim returnedConnection As New SqlConnection(PublicVariables.CnString)
            Dim returnedCommand As New SqlCommand
            Try
                Dim sqlSTR As String = ""
                sqlSTR &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                sqlSTR &= "SELECT A.Caption " & vbNewLine
                sqlSTR &= "FROM FA_Fix_MethodsOfDepreciation A" & vbNewLine
                sqlSTR &= "WHERE (A.RowID = @RowID)" & vbNewLine
                sqlSTR &= "" & vbNewLine

                'Set returnedCommand
                returnedConnection.Open()
                returnedCommand.Connection = returnedConnection
                returnedCommand.CommandTimeout = 2000
                returnedCommand.CommandType = CommandType.Text
                returnedCommand.CommandText = sqlSTR
                returnedCommand.Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteScalar yields Nothing when the query returns no row; GetStringValue's
                ' fallback of "" covers that case.
                returnValue = Validating.GetStringValue(returnedCommand.ExecuteScalar, "")
            Catch SqlExp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Caption"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Caption"
                End With
            Finally
                ' The command reference is dropped without Dispose; the connection is closed below
                ' when it is open.
                returnedCommand = Nothing
                If (returnedConnection.State = ConnectionState.Open) Then
                    returnedConnection.Close()
                End If
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Finds the RowID for a RowCode, returning -1 when there is no match or any error occurs,
        ''' since exceptions here are recorded and not rethrown.
        ''' </summary>
        Public Function Get_RowID(ByVal RowCode_ As String) As Int64
            Dim returnValue As Int64 = -1

            Dim returnedConnection As New SqlConnection(PublicVariables.CnString)
            Dim returnedCommand As New SqlCommand
            Try
                Dim sqlSTR As String = ""
                sqlSTR &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                sqlSTR &= "SELECT A.RowID " & vbNewLine
                sqlSTR &= "FROM FA_Fix_MethodsOfDepreciation A" & vbNewLine
                sqlSTR &= "WHERE (A.RowCode = @RowCode)" & vbNewLine
                sqlSTR &= "" & vbNewLine

                'Set returnedCommand
                returnedConnection.Open()
                returnedCommand.Connection = returnedConnection
                returnedCommand.CommandTimeout = 2000
                returnedCommand.CommandType = CommandType.Text
                returnedCommand.CommandText = sqlSTR
                returnedCommand.Parameters.AddWithValue("@RowCode", RowCode_)
                ' With duplicate codes, ExecuteScalar returns the RowID from the first row; no row
                ' or NULL gives -1 through GetNumericValue's fallback.
                returnValue = Validating.GetNumericValue(returnedCommand.ExecuteScalar, -1)
            Catch SqlExp As SqlException
                With PublicVariables.Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_RowID"
                End With
            Finally
                returnedCommand = Nothing
                If (returnedConnection.State = ConnectionState.Open) Then
                    returnedConnection.Close()
                End If
            End Try
            Return returnValue
        End Function

#End Region

    End Class
End Namespace
