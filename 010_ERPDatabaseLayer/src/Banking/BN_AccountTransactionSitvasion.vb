Option Strict On
Option Explicit On

Imports ERP_Common

Namespace Banking
''' <summary>
''' Data-access class for the BN_AccountTransactionSitvasion table. Insert_ and both deletes run on
''' the Connection and Transaction the caller supplies, so they can join a larger unit of work. The
''' two selects open their own connection from PublicVariables.CnString and run outside that
''' transaction. No method throws: each failure is written to PublicVariables.Err_ and reported
''' through the return value.
''' </summary>
Public Class BN_AccountTransactionSitvasion

#Region " Class Implementation "

    ''' <summary>
    ''' Prefix joined to the method name to fill ErrRutine, so an insert failure reports
    ''' "ERP_DatabaseLayer.Banking.BN_AccountTransactionSitvasion.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Banking.BN_AccountTransactionSitvasion."

#End Region

#Region " Table Implementation "

    Public Const TableName_ As String = "BN_AccountTransactionSitvasion"

    ''' <summary>
    ''' Column names passed as field lists to the SQL builder and used when building query text, so
    ''' they must match the table's columns exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const BN_AccountTransaction_ID As String = "BN_AccountTransaction_ID"
    Public Const BN_Fix_MoneyType_ID As String = "BN_Fix_MoneyType_ID"
    Public Const MoneyTypeCount As String = "MoneyTypeCount"
    Public Const MoneyTypeCountPacket As String = "MoneyTypeCountPacket"
    Public Const Total As String = "Total"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    ''' <summary>
    ''' Left as Nothing by the parameterless constructor until set through the properties. A command
    ''' with no connection throws on execution, so the method returns False.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property
    ''' <summary>
    ''' The caller owns this connection and must open it before calling Insert_ or the deletes,
    ''' because none of them opens it. If the connection has a pending transaction, it must be
    ''' passed here too, or ADO.NET rejects the command.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Returns True once the insert executes. On any exception it returns False and leaves the
    ''' details in PublicVariables.Err_.
    ''' </summary>
    Public Function Insert_( _
                ByVal BN_AccountTransaction_ID_ As Long, _
                ByVal BN_Fix_MoneyType_ID_ As Integer, _
                ByVal MoneyTypeCount_ As Integer, _
                ByVal MoneyTypeCountPacket_ As Integer, _
                ByVal Total_ As Decimal, _
                ByVal RowDesc_ As String, _
                ByVal UniqueIdentifierValue_ As String _
                ) As Boolean

        Dim Result As Boolean = False
        ' Created up front so the Finally block always has an object to dispose, even if the
        ' builder throws before returning its own command.
        Dim Com As New SqlClient.SqlCommand
        Try
            ' Company and user are taken from the global session, not from parameters, so every
            ' insert is stamped with the current company and inserting user.
            Dim CurrentCompanyRowID As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim CurrentUserRowID As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' The value from the date helper fills FDateInsert, and the formatted time fills
            ' FTimeInsert, matching positions eight and nine of the Fields array.
            Dim CurrentPCName As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim CursentTime As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' Fields and Values are matched by position, so both arrays must keep the same order
            ' and length when a column is added.
            Dim Fields() As Object = {GN_Company_ID, BN_AccountTransaction_ID, BN_Fix_MoneyType_ID, _
                    MoneyTypeCount, MoneyTypeCountPacket, Total, RowDesc, InsertedBy, _
                    FDateInsert, FTimeInsert, UniqueIdentifierValue _
                   }
            Dim Values() As Object = {CurrentCompanyRowID, BN_AccountTransaction_ID_, BN_Fix_MoneyType_ID_, _
                        MoneyTypeCount_, MoneyTypeCountPacket_, Total_, RowDesc_, CurrentUserRowID, _
                        CurrentPCName, CursentTime, UniqueIdentifierValue_ _
                        }
            Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)

            Com.Connection = Connection_
            Com.Transaction = Transaction_
            ' 5 * 60 gives a 300-second command timeout.
            Com.CommandTimeout = 5 * 60
            Com.ExecuteNonQuery()
            Result = True
        Catch SqlExcept As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                ' Combines the VB error number with the SQL error code, separated by a slash.
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch Except As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Com.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Deletes by primary key within the caller's connection and transaction. It returns True even
    ''' when no row matched, because the affected-row count is not checked.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Com As New SqlClient.SqlCommand
        Try
            Dim Fields() As Object = {RowID}
            Dim Values() As Object = {RowID_}
            Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            Com.Connection = Connection_
            Com.Transaction = Transaction_
            Com.CommandTimeout = 5 * 60
            Com.ExecuteNonQuery()
            Result = True
        Catch SqlExcept As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch Except As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            Com.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Removes every row belonging to one account transaction in a single statement. The filter is
    ''' on BN_AccountTransaction_ID only, not on company.
    ''' </summary>
    Public Function Delete_By_BN_AccountTransaction_ID(ByVal BN_AccountTransaction_ID_ As Long) As Boolean
        Dim Result As Boolean = False
        Dim Com As New SqlClient.SqlCommand
        Try
            Dim Fields() As Object = {BN_AccountTransaction_ID}
            Dim Values() As Object = {BN_AccountTransaction_ID_}
            Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
            Com.Connection = Connection_
            Com.Transaction = Transaction_
            Com.CommandTimeout = 5 * 60
            Com.ExecuteNonQuery()
            Result = True
        Catch SqlExcept As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
                .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
            End With
        Catch Except As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Delete_By_BN_AccountTransaction_ID"
            End With
        Finally
            Com.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Uses its own short-lived connection, so it cannot see rows that the caller's open
    ''' transaction has not yet committed.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlClient.SqlCommand
        Try
            Cn.Open()
            Com = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

            Com.Connection = Cn
            ' 5 * 100 gives a 500-second timeout, longer than the 300 seconds used by the write
            ' methods.
            Com.CommandTimeout = 5 * 100
            Com.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = Com
            DA.Fill(DS)

        Catch SqlExcept As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch Except As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Com.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        ' After a failure, Fill never ran and DS has no tables. The caller then gets an empty,
        ' column-less DataTable named after the table instead of Nothing.
        If DS.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DS.Tables(0)
    End Function
    ''' <summary>
    ''' Rows are limited to the current company and one account transaction. They are then filtered
    ''' by active state, and finally by the caller's Where_ text, which is applied to the joined
    ''' result.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive _
                                , ByVal BN_AccountTransaction_ID_ As Long _
                                , ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim Com As New SqlClient.SqlCommand
        Try
            Dim W_IsActive As String = ""
            ' All adds no condition, ActiveRows appends "and (A.IsActive=1)" and InActives appends
            ' "and (A.IsActive=0)". Any other enum value leaves the string empty, so it behaves
            ' like All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    W_IsActive = ""
                Case ERP_Common.Enums.IsActive.ActiveRows
                    W_IsActive = "and (A." & IsActive & "=1)"
                Case ERP_Common.Enums.IsActive.InActives
                    W_IsActive = "and (A." & IsActive & "=0)"
            End Select
            Dim StrSql51 As String = ""
            StrSql51 &= "SELECT A.*" & vbCrLf
            ' The left joins add display names without dropping rows. A row whose money type or
            ' user is missing still appears, with Nothing in the matching _N column.
            StrSql51 &= ",FMT.Caption AS BN_Fix_MoneyType_ID_N" & vbCrLf
            StrSql51 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            StrSql51 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            StrSql51 &= "FROM BN_AccountTransactionSitvasion A " & vbCrLf
            StrSql51 &= "LEFT JOIN BN_Fix_MoneyType FMT ON A.BN_Fix_MoneyType_ID = FMT.RowID" & vbCrLf
            StrSql51 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            StrSql51 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            StrSql51 &= "WHERE (A." & GN_Company_ID & " = @GN_Company_ID)" & vbCrLf
            StrSql51 &= "AND (A." & BN_AccountTransaction_ID & " = @BN_AccountTransaction_ID)" & vbCrLf
            StrSql51 &= W_IsActive & vbCrLf
            Dim StrSql02 As String = ""
            ' READ UNCOMMITTED lets this read see rows that other transactions have not committed,
            ' and it avoids waiting on their locks.
            StrSql02 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            StrSql02 &= "SELECT * FROM " & vbCrLf
            ' The inner query is wrapped as Q so Where_ can refer to the computed columns, for
            ' example "AND BN_Fix_MoneyType_ID_N = 'x'".
            StrSql02 &= "(" & StrSql51 & ")Q" & vbCrLf
            ' (1=1) lets Where_ always begin with AND. An empty Where_ leaves "WHERE (1=1)", which
            ' keeps every row of Q.
            StrSql02 &= "WHERE (1=1) " & vbCrLf
            StrSql02 &= Where_ & vbCrLf
            StrSql02 &= "" & vbCrLf
            Cn.Open()
            Com.Connection = Cn
            Com.CommandType = CommandType.Text
            Com.CommandText = StrSql02
            With Com
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                ' Builds the name "@BN_AccountTransaction_ID", which must match the placeholder
                ' written into the inner WHERE clause.
                .Parameters.AddWithValue("@" & BN_AccountTransaction_ID, BN_AccountTransaction_ID_)
            End With
            DA.SelectCommand = Com
            DA.Fill(DS)
        Catch SqlExcept As SqlClient.SqlException
            With PublicVariables.Err_
                .ErrDesc = SqlExcept.Message
                .ErrNumber = CStr(Err.Number) & "/" & CStr(SqlExcept.ErrorCode)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch Except As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = CStr(Err.Number)
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Com.Dispose()
            DA.Dispose()
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try
        If DS.Tables.Count = 0 Then Return New DataTable(TableName_)
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Groups the five caller-supplied values that Insert_ takes as parameters, with the same
    ''' types.
    ''' </summary>
    Public Structure Fields
        Public BN_AccountTransaction_ID As Long
        Public BN_Fix_MoneyType_ID As Integer
        Public MoneyTypeCount As Integer
        Public MoneyTypeCountPacket As Integer
        Public Total As Decimal
    End Structure

#End Region

End Class
End Namespace
