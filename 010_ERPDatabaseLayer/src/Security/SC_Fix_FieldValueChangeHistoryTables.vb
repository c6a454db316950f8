Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Security
''' <summary>
''' Read access to the SC_Fix_FieldValueChangeHistoryTables lookup table, whose Caption and
''' SC_Fix_Systems_ID SC_FieldValueChangeHistoryH.Select_All joins in. Each select opens its own
''' connection from PublicVariables.CnString.
''' </summary>
Public Class SC_Fix_FieldValueChangeHistoryTables
    Private Const ClassFullName_ As String = "SR_DatabaseLayer\Namespace Security\Public Class SC_Fix_FieldValueChangeHistoryTables\"

    Public Const TableName_ As String = "SC_Fix_FieldValueChangeHistoryTables"
    Public Const RowID As String = "RowID"
    Public Const SC_Fix_Systems_ID As String = "SC_Fix_Systems_ID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const SortIndex As String = "SortIndex"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, _
            ByVal _Connection As SqlClient.SqlConnection)
        MyBase.New()
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Neither select method reads Transaction or Connection.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the header class, a SQL error is shown to the user through the library's Msg.ErrSql
    ''' and then swallowed. In that case the method returns the empty TB_ created at declaration.
    ''' Other exceptions are rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS_ As New DataSet
        Dim TB_ As New DataTable
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cn.Open()
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            ' CommandTimeout is in seconds, so 2000 allows about 33 minutes.
            cmd.CommandTimeout = 2000
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            DA_.SelectCommand = cmd
            DA_.Fill(DS_)

            TB_ = DS_.Tables(0)

        Catch ex As SqlClient.SqlException
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))
        Catch ex As Exception
            Throw
        Finally

            cmd.Dispose()
            ' TB_ keeps its reference to the filled table after DS_ is disposed, and that table is
            ' what gets returned.
            DS_.Dispose()
            DA_.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        Return TB_
    End Function


    ''' <summary>
    ''' Lists lookup rows with the system name joined in as SC_Fix_Systems_ID_N. A value of -1
    ''' disables the system filter, and Where_ is appended as raw SQL after "WHERE (1=1)". A blank
    ''' SortFileds_ falls back to SortIndex ascending.
    ''' </summary>
    Public Function Select_All(ByVal SC_Fix_Systems_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
        Dim DS_ As New DataSet
        Dim TB_ As New DataTable
        Dim DA_ As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try

            Dim SqlStr1 As String = ""
            SqlStr1 += "SELECT A.*" & vbCrLf
            SqlStr1 += ",FS.RowName AS SC_Fix_Systems_ID_N" & vbCrLf
            SqlStr1 += "FROM SC_Fix_FieldValueChangeHistoryTables A" & vbCrLf
            SqlStr1 += "LEFT JOIN SC_Fix_Systems FS ON A.SC_Fix_Systems_ID = FS.RowID" & vbCrLf
            SqlStr1 += "WHERE (1 = 1)" & vbCrLf
            If SC_Fix_Systems_ID_ <> -1 Then
                SqlStr1 += "AND (A.SC_Fix_Systems_ID = @SC_Fix_Systems_ID)" & vbCrLf
            End If
            SqlStr1 += vbCrLf

            Dim SqlStr As String = ""
            SqlStr += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr += "SELECT * FROM " & vbCrLf
            ' Derived table Q lets Where_ and SortFileds_ use the alias SC_Fix_Systems_ID_N.
            SqlStr += "(" & SqlStr1 & ")Q" & vbCrLf
            SqlStr += "WHERE (1=1) " & vbCrLf
            SqlStr += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                SqlStr += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlStr += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SqlStr += vbCrLf

            cn.Open()
            cmd.Connection = cn

            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 2000
            cmd.CommandText = SqlStr
            ' Added even when the -1 case omitted the filter, which SQL Server accepts.
            cmd.Parameters.AddWithValue("@SC_Fix_Systems_ID", SC_Fix_Systems_ID_)
            DA_.SelectCommand = cmd
            DA_.Fill(DS_)

            TB_ = DS_.Tables(0)


        Catch ex As SqlClient.SqlException
            ' Shown and swallowed, as in Select_By_RowID, so callers receive an empty DataTable
            ' rather than an exception.
            WelmeviaLibrary.Msg.ErrSql(WelmeviaLibrary.Msg.GetFarsiException(ex))
        Catch ex As Exception
            Throw
        Finally

            cmd.Dispose()
            DA_.Dispose()
            DS_.Dispose()

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        Return TB_
    End Function

End Class
End Namespace
