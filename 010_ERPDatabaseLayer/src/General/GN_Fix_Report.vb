Imports ERP_Common
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports WelmeviaLibrary.Msg

Namespace General
Public Class GN_Fix_Report
    Public Const TableName_ As String = "GN_Fix_Report"

    'Columns
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const ReportFile As String = "ReportFile"
    Public Const RowDesc As String = "RowDesc"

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

    ''' <summary>
    ''' Writes the file bytes into ReportFile for RowID_ using the Connection and Transaction stored
    ''' on this instance, so an open connection must be supplied first, either through the
    ''' two-argument constructor or the properties. Returns True once the statement runs without
    ''' error, even if no row has that RowID. A SqlException is passed to ErrSql and the result
    ''' stays False. Other exceptions are not caught here.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Int64, ByVal ReportFile_ As MemoryStream) As Boolean

        Dim Updated_ As Boolean = False
        Dim cm As New SqlCommand
        Try
            Dim str_Query As String = ""
            str_Query &= "update [GN_Fix_Report] set [ReportFile] = @ReportFile where RowId = @RowID " & vbNewLine
            str_Query &= " " & vbNewLine
            cm.Connection = Connection_
            cm.Transaction = Transaction_
            cm.CommandType = CommandType.Text
            cm.CommandText = str_Query
            With cm
                .Parameters.AddWithValue("@RowID", RowID_)
                ' The Image parameter's size is the stream length, and ToArray copies the whole
                ' stream whatever its current Position. CInt throws for a stream longer than
                ' Int32.MaxValue bytes.
                .Parameters.Add("@ReportFile", SqlDbType.Image, CInt(ReportFile_.Length))
                .Parameters("@ReportFile").Value = ReportFile_.ToArray
                .ExecuteNonQuery()
                Updated_ = True
            End With
        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            cm.Dispose()
        End Try
        Return Updated_

    End Function
    ''' <summary>
    ''' Returns the stored file as a new MemoryStream. The stream is empty when the row is missing,
    ''' its ReportFile is NULL, or a SqlException occurs. Opens and closes its own connection.
    ''' </summary>
    Public Function Get_ReportLayout(ByVal RowID_ As Int64) As MemoryStream

        Dim File_ As New MemoryStream
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim dr As SqlDataReader
        Try
            Cn.Open()
            Dim cm As New SqlCommand("select [ReportFile] from [GN_Fix_Report] (nolock) where RowId = @RowID ", Cn)
            cm.Parameters.AddWithValue("@RowID", RowID_)
            dr = cm.ExecuteReader
            ' IsDBNull has to be checked before DirectCast, because a NULL column comes back as
            ' DBNull, which cannot be cast to Byte().
            If dr.Read() AndAlso Not IsDBNull(dr.Item(ReportFile)) Then
                File_ = New MemoryStream(DirectCast(dr.Item(ReportFile), Byte()))
            End If
        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return File_

    End Function
    ''' <summary>
    ''' Lists reports without the ReportFile column, so the rows carry no file bytes; the file is
    ''' read with Get_ReportLayout. Because Q exposes only RowID, RowName and RowDesc, Where_ can
    ''' filter only on those and must start with a connector, such as "AND RowName LIKE 'A%'".
    ''' </summary>
    Public Function Select_All(ByVal Where_ As String) As DataTable
        Dim Ds_Temp As New DataSet
        Dim Da_Temp As New SqlDataAdapter
        Dim Cn_Temp As New SqlConnection(PublicVariables.CnString)
        Dim Cm_Tmp As New SqlCommand
        Try
            Dim Str_ As String = ""
            Str_ &= "SELECT A.RowID" & vbNewLine
            Str_ &= ",A.RowName" & vbNewLine
            Str_ &= ",A.RowDesc" & vbNewLine
            Str_ &= "FROM GN_Fix_Report A" & vbNewLine
            Str_ &= "" & vbNewLine
            Dim Str_Query As String = ""
            Str_Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
            Str_Query &= "SELECT * FROM " & vbNewLine
            Str_Query &= "(" & Str_ & ")Q" & vbNewLine
            Str_Query &= "WHERE (1=1) " & vbNewLine
            Str_Query &= Where_ & vbNewLine
            Str_Query &= "" & vbNewLine
            Cn_Temp.Open()
            Cm_Tmp.Connection = Cn_Temp
            Cm_Tmp.CommandType = CommandType.Text
            Cm_Tmp.CommandText = Str_Query
            Da_Temp.SelectCommand = Cm_Tmp
            Da_Temp.Fill(Ds_Temp)
        Catch ex As SqlException
            ErrSql(GetFarsiException(ex))
        Finally
            Cm_Tmp.Dispose()
            Da_Temp.Dispose()
            If Cn_Temp.State = ConnectionState.Open Then Cn_Temp.Close()
        End Try
        ' A SqlException is handled without a rethrow and leaves the DataSet with no tables. In
        ' that case an empty DataTable is returned instead of indexing a table that does not
        ' exist.
        If Ds_Temp.Tables.Count = 0 Then Return New DataTable
        Return Ds_Temp.Tables(0)
    End Function

End Class
End Namespace
