Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace Banking
Public Class BN_Fix_AccountTransactionType3
    ''' <summary>
    ''' Joined with the method name into Err_.ErrRutine, so a recorded error identifies where it
    ''' came from.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_Fix_AccountTransactionType3."

    ''' <summary>
    ''' Only Select_By_RowID passes this name to SQL_Builder; Select_All and Get_Caption write the
    ''' table name into their SQL text.
    ''' </summary>
    Public Const TableName_ As String = "BN_Fix_AccountTransactionType3"

#Region " Fields "
    ''' <summary>
    ''' Column names of the table, matching what A.* returns in Select_All.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const Caption As String = "Caption"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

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
    ''' Each query method below opens its own connection from CnString, whichever constructor was
    ''' used.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    Sub New()
    End Sub

    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try

            cn.Open()

            sq1 = SQL_Builder.Build_SelectAll_Command(TableName_, _
                                                      "RowID = @RowID")

            sq1.Connection = cn
            sq1.CommandTimeout = 2000
            sq1.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = sq1
            da.Fill(ds)

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch Exce As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            sq1.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' If Fill never ran, the DataSet has no tables, so an empty DataTable is returned instead
        ' of indexing Tables(0) and failing.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns every row ordered by RowID, narrowed by Where_, which is appended after WHERE (1=1)
    ''' and so must be empty or start with AND. Because the inner query selects A.*, Where_ can
    ''' refer to any column of the table by its bare name.
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try
            Dim Sql_Select As String = ""
            Sql_Select += "SELECT A.*" & "" & ControlChars.NewLine
            Sql_Select += "FROM BN_Fix_AccountTransactionType3 A " & "" & ControlChars.NewLine
            Sql_Select += "WHERE (1 = 1)" & "" & ControlChars.NewLine
            Sql_Select += "" & ControlChars.NewLine

            Dim _SQL As String = ""
            _SQL += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            _SQL += "SELECT * FROM " & ControlChars.NewLine
            _SQL += "(" & Sql_Select & ")Q" & ControlChars.NewLine
            _SQL += "WHERE (1=1) " & ControlChars.NewLine
            _SQL += Where_ & ControlChars.NewLine
            _SQL += "ORDER BY RowID ASC" & ControlChars.NewLine
            _SQL += "" & ControlChars.NewLine

            cn.Open()
            sq1.Connection = cn
            sq1.CommandType = CommandType.Text
            sq1.CommandText = _SQL

            da.SelectCommand = sq1
            da.Fill(ds)
        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch Exce As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            sq1.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the Caption for one RowID. GetStringValue with an empty fallback gives "" when no
    ''' row matches, and result also stays "" after an exception, whose details are recorded in
    ''' Err_. Callers therefore cannot tell a missing row from a failed query by the return value
    ''' alone.
    ''' </summary>
    Public Function Get_Caption(ByVal RowID_ As Long) As String

        Dim result As String = ""
        Dim cn As New SqlClient.SqlConnection(CnString)
        Dim sq1 As New SqlClient.SqlCommand
        Try
            Dim sql_Select As String = ""
            sql_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
            sql_Select += "SELECT A.Caption " & ControlChars.NewLine
            sql_Select += "FROM BN_Fix_AccountTransactionType3 A" & ControlChars.NewLine
            sql_Select += "WHERE (A.RowID = @RowID)" & ControlChars.NewLine
            sql_Select += "" & ControlChars.NewLine
            cn.Open()
            sq1.Connection = cn
            sq1.CommandTimeout = 2000
            sq1.CommandType = CommandType.Text
            sq1.CommandText = sql_Select
            sq1.Parameters.AddWithValue("@RowID", RowID_)

            result = Validating.GetStringValue(sq1.ExecuteScalar, "")

        Catch SqlExp As SqlClient.SqlException
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_Caption"
        Finally
            sq1 = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return result
    End Function

End Class
End Namespace
