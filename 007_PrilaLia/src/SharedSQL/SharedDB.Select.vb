Imports System.Data.SqlClient
Imports WelmeviaLibrary


Namespace SharedSQL
''' <summary>
''' Holds a caller-supplied connection and transaction, as GeneralOperations does, but
''' Select_As_DataTable opens its own connection instead of using them.
''' </summary>
Public Class SharedSQL
    Dim Transaction_ As SqlTransaction
    Dim Connection_ As SqlConnection

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction = _Transaction
        Connection = _Connection
    End Sub
    Public Sub New()
    End Sub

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
    ''' Wraps SELECT_Statement_ as the derived table Q and appends Where_ after WHERE (1=1), so
    ''' Where_ must be empty or start with AND, e.g. "AND Q.RowID &gt; 10". The inner statement must
    ''' be valid as a derived table: every column named, and no ORDER BY without TOP. On any failure
    ''' the error text goes to LastErrorDesc_, and the DataTable created at the start is returned
    ''' rather than Nothing.
    ''' </summary>
    Public Function Select_As_DataTable(ByVal SELECT_Statement_ As String, _
                                ByVal Where_ As String _
                                ) As DataTable

        Dim Adp_ As New SqlClient.SqlDataAdapter
        Dim Result_ As New DataTable

        ' This local Connection_ hides the class field. The read therefore runs on a new
        ' connection from PublicVariables.CnString, outside any transaction set on this instance,
        ' and under READ UNCOMMITTED it can see other sessions' uncommitted rows.
        Dim Connection_ As New System.Data.SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Command_ As New System.Data.SqlClient.SqlCommand
        Try
            Dim SelectSTR_ As String = ""
            SelectSTR_ = SelectSTR_ & SELECT_Statement_ & vbCrLf

            Dim SelectSuperSTR_ As String = ""
            SelectSuperSTR_ = SelectSuperSTR_ & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectSuperSTR_ = SelectSuperSTR_ & "SELECT * FROM " & vbCrLf
            SelectSuperSTR_ = SelectSuperSTR_ & "(" & SelectSTR_ & ")Q" & vbCrLf
            SelectSuperSTR_ = SelectSuperSTR_ & "WHERE (1=1) " & vbCrLf
            SelectSuperSTR_ = SelectSuperSTR_ & Where_ & vbCrLf
            SelectSuperSTR_ = SelectSuperSTR_ & "" & vbCrLf


            ' The connection is opened before Fill, so the adapter leaves it open; the Finally
            ' block closes it.
            Connection_.Open()

            With Command_
                .Connection = Connection_
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = SelectSuperSTR_
            End With

            Adp_.SelectCommand = Command_
            Adp_.Fill(Result_)

        Catch ex As System.Data.SqlClient.SqlException
            PublicVariables.LastErrorDesc_ = Msg.GetFarsiException(ex)
        Catch ex As System.Exception
            PublicVariables.LastErrorDesc_ = Err.Description
        Finally
            Command_.Dispose()
            Adp_.Dispose()

            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return Result_
    End Function

End Class
End Namespace
