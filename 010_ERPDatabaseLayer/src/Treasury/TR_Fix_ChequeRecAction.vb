Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Treasury
Public Class TR_Fix_ChequeRecAction
#Region " Class Members Declarations "
    ''' <summary>
    ''' Prefix for the routine name stored in ERP_Common.PublicVariables.Err_ on failure; the method
    ''' name is appended after the dot.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_Fix_ChequeRecAction."
    Public Const TableName_ As String = "TR_Fix_ChequeRecAction"
    Public Const RowID As String = "RowID"
    Public Const RowName As String = "RowName"
    Public Const StatusName As String = "StatusName"
    Public Const RowDesc As String = "RowDesc"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

#End Region

#Region " Class Public Properties "

    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property

  
#End Region

#Region " Class Builders "
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    Public Sub New()
    End Sub
#End Region

#Region " Select Functions "

    ''' <summary>
    ''' Looks up rows by RowID on a connection of its own, opened from
    ''' ERP_Common.PublicVariables.CnString and closed in Finally. An unknown RowID yields an empty
    ''' table, not an exception.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim ds_ As New DataSet
        Dim da_ As New SqlDataAdapter
        Dim cn_ As New SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd_ As New SqlCommand


        Try
            cn_.Open()
            ' The builder supplies the SELECT for TableName_ with the given filter, and this
            ' command replaces the one declared above. RowID_ is passed as the @RowID parameter,
            ' not concatenated into the text.
            cmd_ = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            cmd_.Connection = cn_
            cmd_.Parameters.AddWithValue("@RowID", RowID_)

            da_.SelectCommand = cmd_
            da_.Fill(ds_)

        Catch SqlExp As SqlException

            With ERP_Common.PublicVariables.Err_
                .ErrDesc = SqlExp.Message
                ' SqlException numbers are stored as "ErrNumber/ErrorCode" text, for example
                ' "5/-2146232060", so both codes survive in one field.
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' The exception is rethrown unchanged after Err_ records it, so Err_ holds only the
            ' latest failure's details.
            Throw


        Catch Exp As Exception
            With ERP_Common.PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally
            cmd_.Dispose()
            da_.Dispose()
            ' The state check skips Close when Open itself failed.
            If cn_.State = ConnectionState.Open Then cn_.Close()
        End Try

        ' Reached only on success; the single table filled by the adapter is returned.
        Return ds_.Tables(0)

    End Function


#End Region

End Class
End Namespace
