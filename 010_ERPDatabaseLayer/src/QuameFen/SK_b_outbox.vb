Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace QuameFen
Public Class SK_b_outbox

    ''' <summary>
    ''' Concatenated with the method name into ErrRutine, for example
    ''' "ERP_DatabaseLayer.QuameFen.SK_b_outbox.Select_All".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.QuameFen.SK_b_outbox."

    ''' <summary>
    ''' Used by Select_By_RowID through SQL_Builder, while Select_All writes "FROM SK_b_outbox"
    ''' directly into its SQL text.
    ''' </summary>
    Public Const TableName_ As String = "SK_b_outbox"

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

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Public Sub New()
    End Sub

    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As SqlCommand = New SqlCommand
        Try
            Connection_.Open()
            Command_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "ID = @RowID")
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@RowID", RowID_)

            da.SelectCommand = Command_
            da.Fill(ds)
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Finally
            Command_.Dispose()
            da.Dispose()
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        ' Fill creates the table even with no matching row, so an unknown ID returns zero rows
        ' rather than an exception.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns every column of every row, with no company or other built-in filter. Where_ is
    ''' appended after the outer "WHERE (1=1)", so it should begin with AND or OR. A blank Where_
    ''' returns the whole table.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As SqlCommand = New SqlCommand
        Try
            Dim Sql1_ As String = ""
            ' SELECT A.* makes the returned columns follow whatever the table currently holds, so
            ' callers read them by name.
            Sql1_ += "SELECT A.*" & vbCrLf
            Sql1_ += "FROM SK_b_outbox A " & vbCrLf
            Sql1_ += "WHERE (1=1)" & vbCrLf
            Sql1_ += "" & vbCrLf

            Dim Sql2_ As String = ""
            ' READ UNCOMMITTED lets the read see uncommitted rows from other transactions without
            ' waiting on their locks.
            Sql2_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql2_ += "SELECT * FROM " & vbCrLf
            Sql2_ += "(" & Sql1_ & ")Q" & vbCrLf
            Sql2_ += "WHERE (1=1) " & vbCrLf
            Sql2_ += Where_ & vbCrLf
            Sql2_ += "" & vbCrLf

            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = Sql2_

            da.SelectCommand = Command_
            da.Fill(ds)
        Catch Ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = Ex.Message
                .ErrNumber = Err().Number & "/" & Ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch Ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err().Description
                .ErrNumber = Err().Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Finally
            Command_.Dispose()
            da.Dispose()
            ' A failed Open leaves the connection closed, so Close runs only after a successful
            ' open.
            If Connection_.State = ConnectionState.Open Then
                Connection_.Close()
            End If
        End Try
        Return ds.Tables(0)
    End Function

End Class
End Namespace
