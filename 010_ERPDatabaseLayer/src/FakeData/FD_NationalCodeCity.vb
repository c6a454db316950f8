Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Namespace FakeData
''' <summary>
''' Read-only access to FD_NationalCodeCity following the FakeData pattern: column-name constants, a
''' lookup by RowID and a list of RowIDs numbered in ascending order, each call using a connection
''' it opens and closes itself.
''' </summary>
Public Class FD_NationalCodeCity
    'Const
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.FixedAssets.FD_NationalCodeCity."
    'table info
    Public Const TableName_ As String = "FD_NationalCodeCity"
    'Columns
    Public Const RowID As String = "RowID"
    Public Const [RowName] As String = "RowName"
    Public Const [IsActive] As String = "IsActive"
    Public Const [RowDesc] As String = "RowDesc"
    Public Const [InsertedBy] As String = "InsertedBy"
    Public Const [UpdatedBy] As String = "UpdatedBy"
    Public Const [FDateInsert] As String = "FDateInsert"
    Public Const [FDateUpdate] As String = "FDateUpdate"
    Public Const [FTimeInsert] As String = "FTimeInsert"
    Public Const [FTimeUpdate] As String = "FTimeUpdate"
    Public Const [InsertServerDateTime] As String = "InsertServerDateTime"
    Public Const [UpdateServerDateTime] As String = "UpdateServerDateTime"
    Public Const [RowUpdateVersion] As String = "RowUpdateVersion"
    Public Const [UniqueIdentifierValue] As String = "UniqueIdentifierValue"
#Region "Property, Validations & Constructor"
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As Data.SqlClient.SqlTransaction
        Get
            Return (Transaction_)
        End Get
        Set(ByVal Value As Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection
    Public Property Connection() As Data.SqlClient.SqlConnection
        Get
            Return (Connection_)
        End Get
        Set(ByVal Value As Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Assigns both fields directly with no checks; nothing is opened here.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub
#End Region
#Region "Select"
    Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapter As New SqlDataAdapter
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlClient.SqlCommand
        Try
            _Connection.Open()
            ' SQL_Builder supplies the command once the connection is open; it overwrites the
            ' declared command, so the Finally block disposes the builder's command.
            _Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            _Command.Connection = _Connection
            _Command.Parameters.AddWithValue("@RowID", RowID_)
            _DataAdapter.SelectCommand = _Command
            _DataAdapter.Fill(_DataSet)
        Catch ex As SqlException
            ' The SQL error's message, the "Err.Number/ErrorCode" text and the routine name go
            ' into PublicVariables.Err_, shared across these classes, and then the exception is
            ' rethrown.
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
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
            _Command.Dispose()
            _DataAdapter.Dispose()
            ' The check avoids closing a connection whose Open failed.
            If _Connection.State = ConnectionState.Open Then _Connection.Close()
        End Try
        Return (_DataSet.Tables(0))
    End Function
    ''' <summary>
    ''' Numbers the rows that pass the activity filter by ascending RowID, so RowNumber n is the
    ''' n-th row in that order; unlike FD_Adrs there is no parent-id filter, and only RowNumber and
    ''' RowID come back.
    ''' </summary>
    Public Function Select_With_RowNumber(ByVal IsActive_ As Enums.IsActive _
                        , ByVal Where_ As String) As DataTable
        Dim _DataSet As New DataSet
        Dim _DataAdapter As New SqlDataAdapter
        Dim _Connection As New SqlConnection(PublicVariables.CnString)
        Dim _Command As New SqlClient.SqlCommand
        Try
            Dim IsActive_Text As String = ""
            ' Unlisted IsActive values fall through with an empty fragment, the same as ShowAll.
            Select Case IsActive_
                Case Enums.IsActive.ShowAll
                    IsActive_Text = ""
                Case Enums.IsActive.OnlyActives
                    IsActive_Text = "and (A.IsActive=1)"
                Case Enums.IsActive.OnlyInactives
                    IsActive_Text = "and (A.IsActive=0)"
            End Select

            Dim _select As String = ""
            _select &= "SELECT ROW_NUMBER() OVER(ORDER BY A.RowID ASC) AS RowNumber" & vbCrLf
            _select &= ", A.RowID " & vbCrLf
            _select &= "FROM FD_NationalCodeCity A " & vbCrLf
            ' The always-true condition gives the optional "and (A.IsActive=...)" fragment
            ' something to follow.
            _select &= "WHERE (1=1)" & vbCrLf
            _select &= IsActive_Text & vbCrLf

            Dim SqlStr As String = ""
            ' With READ UNCOMMITTED the query takes no shared locks on the rows it reads, so it
            ' can see writes still in progress in other transactions.
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT * FROM " & vbCrLf
            ' The numbered set is wrapped as Q because RowNumber cannot be filtered in the SELECT
            ' that creates it; with RowIDs 3, 7 and 9 active, Where_ = "AND RowNumber = 2" returns
            ' RowID 7.
            SqlStr &= "(" & _select & ")Q" & vbCrLf
            SqlStr &= "WHERE (1=1) " & vbCrLf
            ' Concatenated as SQL text, so it must be empty or start with AND and refer to
            ' RowNumber or RowID.
            SqlStr &= Where_ & vbCrLf
            SqlStr &= "ORDER BY RowNumber ASC" & vbCrLf

            _Connection.Open()
            _Command.Connection = _Connection
            _Command.CommandType = CommandType.Text
            _Command.CommandText = SqlStr
            ' No parameters are bound; the built text is run as is.
            _DataAdapter.SelectCommand = _Command
            _DataAdapter.Fill(_DataSet)
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_With_RowNumber"
            End With
            Throw
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_With_RowNumber"
            End With
            Throw
        Finally
            _Command.Dispose()
            _DataAdapter.Dispose()
            If _Connection.State = ConnectionState.Open Then _Connection.Close()
        End Try
        ' The first table is the SELECT's result, since the SET statement returns none.
        Return (_DataSet.Tables(0))
    End Function
#End Region
End Class
End Namespace
