' Keeps a per-company stock quantity for each good and warehouse pair in the WH_Stock table and
' changes it by adding or subtracting amounts. INCREASE_Stock and DECREASE_Stock first read the
' stored value under an update lock in the caller's transaction, then either insert a new row or
' write back the adjusted total. All writes use the connection and transaction handed to the
' constructor, so the caller commits or rolls back the whole change. Get_Stock and IsExist_
' instead open their own connection and read without locks. Failures are written to
' PublicVariables.Err_ and reported as a False or zero result rather than thrown.
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Namespace Warehouse
Public Class WH_Stock

#Region " Constructors "
    ''' <summary>
    ''' Prefix for ErrRutine in every error handler below; the method name is appended to it.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_Stock."

    'Constants
    Public Const TableName_ As String = "WH_Stock"
    ''' <summary>
    ''' Column names of WH_Stock, passed to SQL_Builder as the column list for inserts and updates.
    ''' </summary>
    Public Const RowID As String = "RowID"
    '-----------------------------------------------------
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CM_Good_ID As String = "CM_Good_ID"
    Public Const WH_Warehouse_ID As String = "WH_Warehouse_ID"
    Public Const Stock As String = "Stock"
    '-----------------------------------------------------
    Public Const RowDesc As String = "RowDesc"
    '-----------------------------------------------------
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '-----------------------------------------------------
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Shared by Read_Stock_Locked_, Insert_ and Update_, so the read, its lock and the write all
    ''' belong to one transaction.
    ''' </summary>
    Public Property Transaction As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlConnection
    Public Property Connection As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property
    ''' <summary>
    ''' Use this constructor for INCREASE_Stock and DECREASE_Stock; both need an open connection
    ''' and, for the row lock to last, a transaction on it.
    ''' </summary>
    Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves both fields Nothing, which is enough only for Get_Stock and IsExist_, since they open
    ''' their own connection.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region " Methods "
    ''' <summary>
    ''' Adds Value_ to the stored stock, creating the row when none exists, and returns True only
    ''' when the write succeeded.
    ''' </summary>
    Public Function INCREASE_Stock(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long, Value_ As Decimal) As Boolean
        INCREASE_Stock = False

        Try

            Dim Stock_ As Decimal

            ' The locked read has to come before the write; it makes a concurrent call for the
            ' same good and warehouse wait until this transaction ends instead of reading the same
            ' old total.
            Dim Current_ As Object = Read_Stock_Locked_(CM_Good_ID_, WH_Warehouse_ID_)
            If Current_ Is Nothing Then
                ' With no row yet, Value_ itself becomes the starting stock.
                If Insert_(CM_Good_ID_, WH_Warehouse_ID_, Value_) = False Then Exit Function
            Else
                ' The read runs in the caller's transaction, so it sees that transaction's own
                ' changes and holds the row until the transaction ends.
                Stock_ = Validating.GetNumericValue(Current_, Decimal.Zero)
                ' For example, a stored 10 and Value_ 3 give 13.
                Stock_ = Stock_ + Value_
                If Update_(CM_Good_ID_, WH_Warehouse_ID_, Stock_) = False Then Exit Function
            End If


            ' Reached only when the insert or update returned True; a False from either exits
            ' early, leaving Err_ as that method set it.
            INCREASE_Stock = True
        Catch ex As SqlException
            ' Errors here include those raised by Read_Stock_Locked_, which does not catch its
            ' own; the caller sees only False and must roll back.
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "INCREASE_Stock"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "INCREASE_Stock"
        End Try
    End Function
    ''' <summary>
    ''' Subtracts Value_ from the stored stock in the same way; nothing stops the result from going
    ''' below zero.
    ''' </summary>
    Public Function DECREASE_Stock(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long, Value_ As Decimal) As Boolean
        DECREASE_Stock = False

        Try

            Dim Stock_ As Decimal

            Dim Current_ As Object = Read_Stock_Locked_(CM_Good_ID_, WH_Warehouse_ID_)
            If Current_ Is Nothing Then
                ' With no row, the stock starts at minus the amount, so Value_ 5 inserts -5.
                Value_ = -Value_
                If Insert_(CM_Good_ID_, WH_Warehouse_ID_, Value_) = False Then Exit Function
            Else
                Stock_ = Validating.GetNumericValue(Current_, Decimal.Zero)
                ' For example, a stored 10 and Value_ 4 write back 6.
                Stock_ = Stock_ - Value_
                If Update_(CM_Good_ID_, WH_Warehouse_ID_, Stock_) = False Then Exit Function
            End If

            DECREASE_Stock = True
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "DECREASE_Stock"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "DECREASE_Stock"
        End Try
    End Function
    ''' <summary>
    ''' Inserts a row for the current company with the given stock, inside the shared transaction.
    ''' </summary>
    Private Function Insert_(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long, Stock_ As Decimal) As Boolean
        Insert_ = False

        Dim Cmd_ As New SqlCommand
        Try
            ' The company comes from the global current company, so every read and write of this
            ' class is scoped to it.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID

            Dim Columns_() As Object = {GN_Company_ID, CM_Good_ID, WH_Warehouse_ID, Stock}
            Dim Values_() As Object = {GN_Company_ID_, CM_Good_ID_, WH_Warehouse_ID_, Stock_}

            ' The builder returns a new command, replacing the one created above; Finally disposes
            ' whichever Cmd_ then refers to.
            Cmd_ = SQL_Builder.Build_Insert_Command(TableName_, Columns_, Values_)
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            Cmd_.ExecuteNonQuery()

            Insert_ = True
        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Cmd_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the stock of the row matching the current company, good and warehouse with an
    ''' absolute value, not a difference.
    ''' </summary>
    Public Function Update_(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long, Stock_ As Decimal) As Boolean
        Update_ = False

        Dim Cmd_ As New SqlCommand
        Try

            Dim Columns_() As Object = {Stock}
            Dim Values_() As Object = {Stock_}

            ' The parameter names in this filter must match the three parameters added below.
            Cmd_ = SQL_Builder.Build_Update_Command(TableName_, Columns_, Values_, "(GN_Company_ID = @GN_Company_ID) and (CM_Good_ID = @CM_Good_ID) and (WH_Warehouse_ID = @WH_Warehouse_ID)")
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.CommandTimeout = 300
            With Cmd_
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With
            ' An update that matches no row still returns True, so callers rely on the locked read
            ' having found the row.
            Cmd_.ExecuteNonQuery()

            Update_ = True

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Cmd_.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Tells whether a row exists for the current company, good and warehouse, on a separate
    ''' connection outside any caller transaction.
    ''' </summary>
    Private Function IsExist_(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long) As Boolean
        IsExist_ = False

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim S_ As String = ""
            ' READ UNCOMMITTED lets the count see rows other transactions have not yet committed,
            ' and takes no shared locks.
            S_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            S_ += "SELECT COUNT(*) " & vbCrLf
            S_ += "FROM WH_Stock A" & vbCrLf
            S_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            S_ += "AND (A.CM_Good_ID =  @CM_Good_ID)" & vbCrLf
            S_ += "AND (A.WH_Warehouse_ID =  @WH_Warehouse_ID)" & vbCrLf
            S_ += vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = S_
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With
            ' COUNT(*) comes back as an integer; it goes through GetNumericValue with a zero
            ' default before the conversion.
            Dim RecCount_ As Long = CLng(Validating.GetNumericValue(cmd.ExecuteScalar, Decimal.Zero))

            If RecCount_ > 0 Then
                IsExist_ = True
            Else
                IsExist_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsExist_"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsExist_"
        Finally
            cmd = Nothing
            ' The connection is closed only if it got as far as opening.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored stock for the current company, good and warehouse, read on its own
    ''' connection; the result is 0 when an error occurs, since it is set to 0 before the query.
    ''' </summary>
    Public Function Get_Stock(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long) As Decimal
        Get_Stock = 0

        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim S_ As String = ""
            S_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            S_ += "SELECT A.Stock " & vbCrLf
            S_ += "FROM WH_Stock A" & vbCrLf
            S_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            S_ += "AND (A.CM_Good_ID =  @CM_Good_ID)" & vbCrLf
            S_ += "AND (A.WH_Warehouse_ID =  @WH_Warehouse_ID)" & vbCrLf
            S_ += vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = S_
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
                .Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            End With

            ' A missing row makes ExecuteScalar return Nothing, which is passed to GetNumericValue
            ' together with the zero default.
            Get_Stock = Validating.GetNumericValue(cmd.ExecuteScalar, Decimal.Zero)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Stock"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_Stock"
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads the stored stock inside the caller's transaction and locks the row, or the key range
    ''' when no row exists, until that transaction ends. Returns Nothing when there is no row.
    ''' Errors are passed on to the caller.
    ''' </summary>
    Private Function Read_Stock_Locked_(CM_Good_ID_ As Long, WH_Warehouse_ID_ As Long) As Object
        ' UPDLOCK keeps other writers off the row, and HOLDLOCK keeps the lock, including the key
        ' range when no row matches, until the transaction ends, so two callers cannot both insert
        ' the same key.
        Using cmd As New SqlCommand("SELECT A.Stock FROM WH_Stock A WITH (UPDLOCK, HOLDLOCK) " &
                                    "WHERE (A.GN_Company_ID = @GN_Company_ID) AND (A.CM_Good_ID = @CM_Good_ID) " &
                                    "AND (A.WH_Warehouse_ID = @WH_Warehouse_ID)", Connection_, Transaction_)
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            cmd.Parameters.AddWithValue("@CM_Good_ID", CM_Good_ID_)
            cmd.Parameters.AddWithValue("@WH_Warehouse_ID", WH_Warehouse_ID_)
            ' Returns the raw scalar so callers can tell a missing row (Nothing) apart from a
            ' stored zero.
            Return cmd.ExecuteScalar
        End Using
    End Function
#End Region

End Class
End Namespace
