Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary

Namespace Treasury
''' <summary>
''' Provides data access for cheque book rows of the TR_ChequeBook table: insert, update, delete,
''' two reads and a name-uniqueness check. The write methods run on the Connection and Transaction
''' held by the instance, so these must be set through the constructor or properties before any
''' write. The reads and the uniqueness check open their own connection from CnString and ignore
''' that transaction. Company and user stamps come from CurrentCompanyInfo_ and CurrentUserInfo_
''' rather than from callers. On a SqlException each method reports it through Msg and returns its
''' default instead of rethrowing.
''' </summary>
Public Class TR_ChequeBook

#Region "Class Members Definition"

#Region "Table Name"
    ''' <summary>
    ''' Table name passed to the SQL builder calls; Select_All and IsUnique_RowName write the same
    ''' name into their SQL text themselves.
    ''' </summary>
    Public Const TableName_ As String = "TR_ChequeBook"
#End Region

#Region "Columns Name"
    ''' <summary>
    ''' Column-name constants that pair with values by position in the ColumnName/ValueOfColumns
    ''' arrays below.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"
    Public Const RowName As String = "RowName"
    Public Const FirstSerial As String = "FirstSerial"
    Public Const SerialFixPart As String = "SerialFixPart"
    Public Const SerialCount As String = "SerialCount"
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

#End Region

#Region "Property"

    Private Transaction_ As SqlClient.SqlTransaction
    ''' <summary>
    ''' Set on each command built by Insert_, Update_ and Delete_; the select methods do not use it.
    ''' </summary>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlClient.SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>
    ''' Used only by the write methods; the reads open a fresh connection each call.
    ''' </summary>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlClient.SqlConnection)
            Connection_ = value
        End Set
    End Property

#End Region

#Region "Constrauctor"

    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so both must be assigned before calling
    ''' Insert_, Update_ or Delete_.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#End Region

#Region "Database Command"


    Public Function Insert_(ByVal TR_BankAccount_ID_ As Long, ByVal RowName_ As String, ByVal FirstSerial_ As Double, ByVal SerialFixPart_ As String, ByVal SerialCount_ As Integer, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        ' The 0 converts to False, which is the result whenever no row is affected or a
        ' SqlException is caught.
        Insert_ = 0
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            ' Company, user, Farsi date and formatted time are taken from the current session, so
            ' callers cannot supply them.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Both arrays must keep the same order and length, because the builder matches each
            ' column to the value at the same index.
            Dim ColumnName() As Object = {GN_Company_ID, TR_BankAccount_ID, RowName, FirstSerial, SerialFixPart, SerialCount, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
            Dim ValueOfColumns() As Object = {GN_Company_ID_, TR_BankAccount_ID_, RowName_, FirstSerial_, SerialFixPart_, SerialCount_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

            SqlCom = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnName, ValueOfColumns)
            SqlCom.Connection = Connection_
            SqlCom.Transaction = Transaction_
            ' Succeeds when at least one row was inserted.
            If SqlCom.ExecuteNonQuery > 0 Then
                Insert_ = True
            End If
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
        Finally
            SqlCom.Dispose()
        End Try
    End Function

    Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal FirstSerial_ As Double, ByVal SerialFixPart_ As String, ByVal SerialCount_ As Integer, ByVal RowDesc_ As String) As Boolean
        ' As in Insert_, 0 means False; a failed or unmatched update returns False.
        Update_ = 0
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two are strings starting with a marker rather than literal data, and
            ' Build_Update_Command receives them with the other values; they set
            ' UpdateServerDateTime and increment RowUpdateVersion.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' GN_Company_ID, TR_BankAccount_ID, InsertedBy and the insert stamps are not listed,
            ' so an update keeps the original owner, account and creation data.
            Dim ColumnName() As Object = {RowName, FirstSerial, SerialFixPart, SerialCount, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
            Dim ValueOfColumns() As Object = {RowName_, FirstSerial_, SerialFixPart_, SerialCount_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

            SqlCom = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnName, ValueOfColumns, "(RowID = @RowID)")
            SqlCom.Connection = Connection_
            SqlCom.Transaction = Transaction_
            ' The filter text passed to the builder uses @RowID, so the parameter is added here
            ' after building; only the row with that ID is changed.
            SqlCom.Parameters.AddWithValue("@RowID", RowID_)
            ' Returns True when a row with RowID_ existed and was updated; with an unknown ID zero
            ' rows change and the result stays False.
            If SqlCom.ExecuteNonQuery > 0 Then
                Update_ = True
            End If
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
            Exit Function
        Finally
            SqlCom.Dispose()
        End Try
    End Function

    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            ' Deletion is keyed by RowID alone, with no company or bank account condition.
            Dim ColumnName() As Object = {RowID}
            Dim ValueOfColumns() As Object = {RowID_}
            SqlCom = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnName, ValueOfColumns)
            SqlCom.Connection = Connection_
            SqlCom.Transaction = Transaction_
            If SqlCom.ExecuteNonQuery > 0 Then
                Delete_ = True
            End If
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
            Exit Function
        Finally
            SqlCom.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one row by ID on its own connection, with no company filter; the result table is empty
    ''' when no row matches.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Con As New SqlClient.SqlConnection(CnString)
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            Con.Open()

            Dim Where_ As String = "RowID = @RowID"
            SqlCom = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, Where_)
            SqlCom.Connection = Con

            SqlCom.Parameters.AddWithValue("@RowID", RowID_)

            DA.SelectCommand = SqlCom
            DA.Fill(DS)
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
            ' Exit Function still runs Finally, and the caller then receives Nothing instead of a
            ' table.
            Exit Function
        Finally
            SqlCom.Dispose()
            DA.Dispose()
            If Con.State = ConnectionState.Open Then Con.Close()
        End Try
        ' Reached only without an exception; DA.Fill always creates at least one table in DS for a
        ' SELECT.
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' Returns cheque books of the current company with bank account code and name and the names of
    ''' the inserting and updating users joined in.
    ''' </summary>
    Public Function Select_All(ByVal TR_BankAccount_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim DS As New DataSet
        Dim DA As New SqlClient.SqlDataAdapter
        Dim Con As New SqlClient.SqlConnection(CnString)
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            Dim SqlStr1_Body As String = ""
            SqlStr1_Body &= "SELECT A.*" & vbCrLf
            SqlStr1_Body &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
            SqlStr1_Body &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf
            SqlStr1_Body &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlStr1_Body &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SqlStr1_Body &= "FROM TR_ChequeBook A " & vbCrLf
            ' LEFT JOINs keep cheque books whose user or bank account reference has no match,
            ' leaving the joined _N/_C columns null.
            SqlStr1_Body &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SqlStr1_Body &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SqlStr1_Body &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
            SqlStr1_Body &= "WHERE (1=1)" & vbCrLf
            SqlStr1_Body &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Passing -1 or lower skips the account filter and returns every account's cheque
            ' books.
            If TR_BankAccount_ID_ > -1 Then SqlStr1_Body &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            SqlStr1_Body &= vbCrLf

            Dim SqlStr_ As String = ""
            ' READ UNCOMMITTED lets this read see rows that other open transactions have not
            ' committed yet, without waiting for their locks.
            SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr_ &= "SELECT * FROM " & vbCrLf
            ' The joined query is wrapped as Q so the caller's Where_ can filter on the aliased
            ' columns such as TR_BankAccount_ID_N or InsertedBy_N.
            SqlStr_ &= "(" & SqlStr1_Body & ")Q" & vbCrLf
            SqlStr_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw text after "WHERE (1=1)", so it must be empty or begin
            ' with AND/OR, e.g. "AND Q.SerialCount > 10".
            SqlStr_ &= Where_ & vbCrLf
            SqlStr_ &= vbCrLf

            Con.Open()
            SqlCom.Connection = Con

            SqlCom.CommandType = CommandType.Text
            SqlCom.CommandText = SqlStr_

            With SqlCom
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' Added even when the account filter was skipped; an unused parameter does not
                ' affect the query.
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
            End With

            DA.SelectCommand = SqlCom
            DA.Fill(DS)
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
            Exit Function
        Finally
            SqlCom.Dispose()
            DA.Dispose()
            If Con.State = ConnectionState.Open Then Con.Close()
        End Try
        Return DS.Tables(0)
    End Function

    ''' <summary>
    ''' True when no other cheque book of the same company and bank account already has this name;
    ''' pass the row's own ID when editing so it is not counted against itself.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal TR_BankAccount_ID_ As Long, ByVal RowID_ As Long) As Boolean
        IsUnique_RowName = False
        Dim Con As New SqlClient.SqlConnection(CnString)
        Dim SqlCom As New SqlClient.SqlCommand
        Try
            Dim Sqlstr_ As String = ""
            Sqlstr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sqlstr_ &= "SELECT COUNT(*) " & vbCrLf
            Sqlstr_ &= "FROM TR_ChequeBook A" & vbCrLf
            Sqlstr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The stored name is compared with the given text and with the forms returned by
            ' GetFarsi and GetArabic, so any of the three matching counts as a duplicate.
            Sqlstr_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            Sqlstr_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Sqlstr_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            Sqlstr_ &= "AND (A.TR_BankAccount_ID = @TR_BankAccount_ID)" & vbCrLf
            ' For a new row, pass an ID no existing row has, so that every same-named row is
            ' counted.
            Sqlstr_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            Sqlstr_ &= vbCrLf

            Con.Open()
            SqlCom.Connection = Con

            SqlCom.CommandType = CommandType.Text
            SqlCom.CommandText = Sqlstr_
            With SqlCom
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
                .Parameters.AddWithValue("@TR_BankAccount_ID", TR_BankAccount_ID_)
            End With

            ' GetNumericValue is given 0D as a default, so a missing scalar is read as a count of
            ' 0, which makes the name unique.
            Dim Count_ As Long = WelmeviaValidation.Validating.GetNumericValue(SqlCom.ExecuteScalar, 0D)

            If Count_ = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If
        Catch Sql_Exp As SqlException
            Msg.ErrSql(Msg.GetFarsiException(Sql_Exp))
            ' A SqlException leaves the result False, so a failed check reads as "not unique".
            Exit Function
        Finally
            SqlCom = Nothing
            If Con.State = ConnectionState.Open Then Con.Close()
        End Try
    End Function

#End Region


End Class
End Namespace
