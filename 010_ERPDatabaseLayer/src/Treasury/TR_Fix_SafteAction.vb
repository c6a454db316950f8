Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Treasury
Public Class TR_Fix_SafteAction
    ''' <summary>
    ''' Prefix written to PublicVariables.Err_.ErrRutine, with the failing method name appended.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Fix_SafteAction."

    Public Const TableName_ As String = "TR_Fix_SafteAction"

    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants for TR_Fix_SafteAction, for indexing the returned DataTable.
    ''' </summary>
    Public Const TR_Fix_SafteType_ID As String = "TR_Fix_SafteType_ID"
    Public Const RowName As String = "RowName"
    Public Const StatusName As String = "StatusName"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Private Transaction_ As Global.System.Data.SqlClient.SqlTransaction
    Private Connection_ As Global.System.Data.SqlClient.SqlConnection
    Public Property Transaction() As Global.System.Data.SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As Global.System.Data.SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Public Property Connection() As Global.System.Data.SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As Global.System.Data.SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property


    ''' <summary>
    ''' Stores the transaction and connection; Select_By_RowID does not use them and opens its own
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As Global.System.Data.SqlClient.SqlTransaction, ByVal _Connection As Global.System.Data.SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Fetches the rows with the given RowID on a fresh connection from PublicVariables.CnString
    ''' that is closed before returning.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Result_DS As New Data.DataSet
        Dim Result_DA As New Data.SqlClient.SqlDataAdapter
        Dim Cn_ As New Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Cmd_ As New Data.SqlClient.SqlCommand
        Try
            Cn_.Open()
            ' This replaces the command declared above with one built for TableName_ and the
            ' @RowID condition, before the connection and parameter are attached.
            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, " RowID = @RowID ")
            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)
            Result_DA.SelectCommand = Cmd_
            Result_DA.Fill(Result_DS)

        Catch SqlExp As SqlClient.SqlException
            PublicVariables.Err_.ErrDesc = SqlExp.Message
            ' The recorded number has the form "VB error number/SQL error code"; afterwards the
            ' original exception is rethrown.
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Catch Exp As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            Cmd_.Dispose()
            Result_DA.Dispose()
            ' The connection is closed only if it reached the Open state.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' Returns the first table filled by the adapter; an exception skips this line.
        Return Result_DS.Tables(0)
    End Function

End Class
End Namespace
