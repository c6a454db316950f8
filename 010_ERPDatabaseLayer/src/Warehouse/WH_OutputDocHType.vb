Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports ERP_Common

Namespace Warehouse
Public Class WH_OutputDocHType
    ''' <summary>
    ''' Prefix for the routine name stored in Err_.ErrRutine; each method appends its own name so an
    ''' error report shows which call failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Warehouse.WH_OutputDocHType."

    Public Const TableName_ As String = "WH_OutputDocHType"

    ''' <summary>
    ''' Column names of the table, used as the column lists handed to the SQL builder, so each
    ''' constant must match the database column exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns that record who changed a row, when, and how many times; Insert_ and Update_
    ''' fill these themselves rather than taking them from the caller.
    ''' </summary>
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
    '--------------------------------------------------------------------------------------------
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

    ''' <summary>
    ''' Attaches the caller's connection and transaction so that several writes can be committed or
    ''' rolled back together by the caller; under ADO.NET the transaction must belong to this same
    ''' connection.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing; the select and uniqueness methods still work
    ''' because they open their own connection from PublicVariables.CnString.
    ''' </summary>
    Public Sub New()

    End Sub
    '--------------------------------------------------------------------------------------------
    Public Function Insert_(ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Stays False unless ExecuteNonQuery returns without an exception, so the caller learns of
        ' a failure from the return value and from Err_, not from an exception.
        Dim Result As Boolean = False

        Dim cmd As New SqlCommand
        Try
            ' Company and user come from the current session, not from parameters, so a row is
            ' always stamped with whoever is logged in; IsActive, RowID and the update columns are
            ' not among the inserted columns.
            Dim GN_Company_ID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' Params and Values are parallel arrays: the column at each index takes the value at
            ' the same index, so a column added to one must be added to the other in the same
            ' position.
            Dim Params() As Object = { _
                                        GN_Company_ID, _
                                        RowName, _
                                        RowDesc, _
                                        UniqueIdentifierValue, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert}

            Dim Values() As Object = { _
                                        GN_Company_ID_, _
                                        RowName_, _
                                        RowDesc_, _
                                        UniqueIdentifierValue_, _
                                        InsertedBy_, _
                                        FDateInsert_, _
                                        FTimeInsert_}

            cmd = WelmeviaSQL.SQL_Builder.Build_Insert_Command(Insert_Into:=TableName_ _
                                                      , Select_Column_Names:=Params _
                                                      , New_Values:=Values)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Writes allow 300 seconds before timing out; the read methods below allow 2000.
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            Result = True

        Catch ex0 As SqlException
            ' For SQL errors the number stored is the VB error number and the SqlException error
            ' code joined by "/"; neither catch block rethrows, so the method falls through and
            ' returns False.
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = Err().Number & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' The command is disposed but the connection is not closed, because the connection
            ' belongs to the caller and may carry further commands in the same transaction.
            cmd.Dispose()
        End Try

        Return Result
    End Function
    '---------------------------------------------------------------------------------------------
    Public Function Update_(ByVal RowID_ As Long _
                            , ByVal RowName_ As String _
                            , ByVal RowDesc_ As String _
                            , ByVal IsActive_ As Boolean) As Boolean

        Dim Result As Boolean = False

        Dim cmd As New SqlCommand
        Try
            ' Only the editing user and update time are stamped here; InsertedBy and the insert
            ' date and time set by Insert_ are left as they are.
            Dim UpdatedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are SQL expressions rather than data, GETDATE() and
            ' RowUpdateVersion + 1, prefixed with the marker string passed to the builder, so the
            ' server clock and the stored counter give the result; a row at version 3 becomes
            ' version 4 after this call.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Params() As Object = { _
                                        RowName, _
                                        IsActive, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion}

            Dim Values() As Object = { _
                                        RowName_, _
                                        IsActive_, _
                                        RowDesc_, _
                                        UpdatedBy_, _
                                        FDateUpdate_, _
                                        FTimeUpdate_, _
                                        UpdateServerDateTime_, _
                                        RowUpdateVersion_}


            ' The WHERE clause uses a named parameter, so @RowID must be added to the command
            ' after the builder returns and before it executes.
            cmd = WelmeviaSQL.SQL_Builder.Build_Update_Command(UpdateTable_Name:=TableName_ _
                                                      , Select_Column_Names:=Params _
                                                      , New_Values:=Values _
                                                      , Where_Statement:="(RowID = @RowID)")
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.Parameters.AddWithValue("@RowID", CType(RowID_, System.Int64))
            ' The affected row count is not checked, so an update for a RowID that matches no row
            ' still returns True.
            cmd.ExecuteNonQuery()

            Result = True

        Catch ex0 As SqlException
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = Err().Number & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return Result
    End Function
    '---------------------------------------------------------------------------------------------
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Dim Result As Boolean = False

        Dim cmd As New SqlCommand
        Try
            ' Delete takes the key column and its value as one-element parallel arrays and passes
            ' no separate WHERE text; as in Update_, a RowID that matches no row still returns
            ' True.
            Dim Params() As Object = { _
                                        RowID}

            Dim Values() As Object = { _
                                        RowID_}

            cmd = WelmeviaSQL.SQL_Builder.Build_Delete_Command(DeleteFrom_Table:=TableName_ _
                                                      , Select_Column_Names:=Params _
                                                      , New_Values:=Values)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.CommandTimeout = 300
            cmd.ExecuteNonQuery()

            Result = True

        Catch ex0 As SqlException
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = Err().Number & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try

        Return Result
    End Function
    '---------------------------------------------------------------------------------------------
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        ' A fresh connection per call, independent of Connection_ and Transaction_, so this read
        ' does not run inside the caller's transaction.
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            cn.Open()
            cmd = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(Table_Name:=TableName_ _
                                                      , Where_Statement:="RowID = @RowID")
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.Parameters.AddWithValue("@RowID", CType(RowID_, System.Int64))
            da.SelectCommand = cmd

            ' Fill creates the first table even when no row matches, so an unknown RowID gives an
            ' empty table rather than an error.
            da.Fill(ds)


        Catch ex0 As SqlException
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = CStr(Err().Number) & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Unlike the write methods, the reads record the error and then rethrow, so the caller
            ' gets the exception and the return line is never reached.
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            ' The connection is closed only when it opened; if Open itself failed there is nothing
            ' to close.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)
    End Function
    '---------------------------------------------------------------------------------------------
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                                  , ByVal Where_ As String _
                                  , ByVal SortFileds_ As String) As DataTable
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim Includ_Active As String = ""
            ' NoneActive adds no filter, so both active and inactive rows are returned; the other
            ' two values restrict to IsActive 1 or 0.
            Select Case IsActive_
                Case Enums.IsActive.NoneActive
                    Includ_Active = ""
                Case Enums.IsActive.JustActives
                    Includ_Active = "and (A.IsActive=1)"
                Case Enums.IsActive.JustDeActives
                    Includ_Active = "and (A.IsActive=0)"
            End Select
            '---------------------------------------------------------------------------
            Dim QueryFrom As String = ""
            ' The inner query adds the names of the inserting and updating users from SC_UserInfo;
            ' LEFT JOIN keeps rows whose user IDs have no match, with the name columns left null.
            QueryFrom &= "SELECT A.*" & vbCrLf
            QueryFrom &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            QueryFrom &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            QueryFrom &= "FROM WH_OutputDocHType A " & vbCrLf
            QueryFrom &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            QueryFrom &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' Rows are limited to the current company before any filter from the caller, so Where_
            ' can only narrow within that company.
            QueryFrom &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            QueryFrom &= Includ_Active & vbCrLf
            '---------------------------------------------------------------------------
            Dim Query As String = ""
            ' READ UNCOMMITTED lets this read pass rows held by other open transactions, including
            ' rows written but not yet committed.
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as Q lets Where_ and SortFileds_ refer to the joined columns
            ' InsertedBy_N and UpdatedBy_N as well as the table's own columns.
            Query &= "(" & QueryFrom & ")Q" & vbCrLf
            Query &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended after WHERE (1=1), so it must begin with AND or OR, for example
            ' "AND (RowName LIKE 'A%')", or be empty to add no condition.
            Query &= Where_ & vbCrLf
            ' A blank or whitespace sort string adds no ORDER BY, leaving row order to the server.
            If SortFileds_.Trim.Length > 0 Then
                Query &= "ORDER BY " & SortFileds_ & vbCrLf
            End If
            Query &= vbCrLf
            '---------------------------------------------------------------------------
            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            ' The company ID is passed as a parameter; Where_ and SortFileds_ are placed into the
            ' text as given.
            cmd.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = cmd
            da.Fill(ds)

        Catch ex0 As SqlException
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = CStr(Err().Number) & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return ds.Tables(0)

    End Function
    '---------------------------------------------------------------------------------------------
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        ' Stays False when the query fails, so an error reads the same as "name already in use".
        Dim Result As Boolean = False
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try

            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT COUNT(*) " & vbCrLf
            Query &= "FROM WH_OutputDocHType A" & vbCrLf

            Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' A name counts as taken if the stored RowName equals the given text or either of its
            ' two converted spellings from GetFarsi and GetArabic, so names that differ only in
            ' those characters collide.
            Query &= "AND ((A.RowName = @RowName)" & vbCrLf
            Query &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            Query &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

            ' Excluding RowID_ lets an edited row keep its own name: pass the row's own RowID when
            ' editing, and for a new row pass a value that matches no existing row.
            Query &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query &= "" & vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            Dim DBCounts_ As Long
            ' GetNumericValue converts the COUNT result before CLng; a count of 0 gives True and
            ' any count of 1 or more gives False.
            DBCounts_ = CLng(WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar()))

            If DBCounts_ = 0 Then
                Result = True
            Else
                Result = False

            End If

        Catch ex0 As SqlException
            Err_.ErrDesc = ex0.Message
            Err_.ErrNumber = Err().Number & "/" & ex0.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch ex As Exception
            Err_.ErrDesc = Err().Description
            Err_.ErrNumber = Err().Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            ' The command is released by dropping the reference, and the connection is closed only
            ' if it is open, mirroring the select methods.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return Result

    End Function


End Class
End Namespace
