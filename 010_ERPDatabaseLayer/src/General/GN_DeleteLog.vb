Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary
Namespace General
    ''' <summary>
    ''' Records and manages rows of a deletion log table, each holding a company id, a date, a table
    ''' caption, record info, a price, a description, a unique identifier value and the inserting
    ''' computer name. Insert_ and Delete_ build their commands through SQL_Builder and run them on
    ''' the caller's Connection and Transaction, so several writes can commit or roll back together.
    ''' Select_By_RowID and Select_All instead open their own connection from CnString and return a
    ''' DataTable, which is empty when nothing is read. CanEdit and CanDelete use Select_By_RowID to
    ''' check that a row exists. Every method reports failure through the shared Err_ object rather
    ''' than throwing.
    ''' </summary>
    Public Class GN_DeleteLog
#Region "Declares"
        ''' <summary>
        ''' Prefix for the method name stored in Err_.ErrRutine, so a logged error shows the full
        ''' class path followed by the method name.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_DeleteLog."
#Region "Table Name"
        ''' <summary>
        ''' Passed to SQL_Builder by Insert_, Delete_ and Select_By_RowID, while Select_All writes
        ''' the table name directly into its SQL text, so a rename must change both places.
        ''' </summary>
        Public Const TableName_ As String = "GN_DeleteLog"
        ''' <summary>
        ''' Column-name constants that must match the database columns; Insert_ and Delete_ pass
        ''' them as the column lists for the builder.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const FDate As String = "FDate"
        Public Const TableCaption As String = "TableCaption"
        Public Const RecordInfo As String = "RecordInfo"
        Public Const Price As String = "Price"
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
        Public Const ComputerNameInsert As String = "ComputerNameInsert"
#End Region
#End Region
#Region "Property"
        ''' <summary>
        ''' Insert_ and Delete_ both run under this transaction, so when the connection has a
        ''' pending transaction it must be set to that transaction, as ADO.NET requires.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' Must be open before Insert_ or Delete_ is called, because neither method opens or closes
        ''' it; the caller owns its lifetime.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region
#Region "Constructor"
        ''' <summary>
        ''' Sets the connection and transaction that Insert_ and Delete_ will run on.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction,
        ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, which is enough for the select and check
        ''' methods because they open their own connection.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region
#Region "Insert"
        ''' <summary>
        ''' Returns True only when the insert reports at least one affected row; on any exception it
        ''' returns False, and the details are left in Err_.
        ''' </summary>
        Public Function Insert_(
                            ByVal FDate_ As String,
                            ByVal TableCaption_ As String,
                            ByVal RecordInfo_ As String,
                            ByVal Price_ As Decimal,
                            ByVal RowDesc_ As String,
                            ByVal UniqueIdentifierValue_ As String,
                            ByVal ComputerNameInsert_ As String
                            ) As Boolean
            Dim RetVal_ As Boolean = False
            Dim SelectCommand_ As New SqlClient.SqlCommand
            Try
#Region "Initialize"
                ' The company and user come from the current session, not from parameters, so each
                ' row is stamped with whoever is logged in when it is written.
                Dim CompanyID_ As Integer = CurrentCompanyInfo_.RowID
                Dim UserID_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' The name and value arrays are matched by position, so a column added to one must
                ' go at the same index in the other. RowID, IsActive, the Updated fields, the
                ' server date-times and RowUpdateVersion are not part of the insert.
                Dim ColName_() As Object = {
                    GN_Company_ID,
                    FDate,
                    TableCaption,
                    RecordInfo,
                    Price,
                    RowDesc,
                    UniqueIdentifierValue,
                    InsertedBy,
                    FDateInsert,
                    FTimeInsert,
                    ComputerNameInsert
                    }
                Dim ColValue_() As Object = {
                    CompanyID_,
                    FDate_,
                    TableCaption_,
                    RecordInfo_,
                    Price_,
                    RowDesc_,
                    UniqueIdentifierValue_,
                    UserID_,
                    FDateInsert_,
                    FTimeInsert_,
                    ComputerNameInsert_
                            }
#End Region
                SelectCommand_ = SQL_Builder.Build_Insert_Command(TableName_, ColName_, ColValue_)
#Region "Set Transaction"
                ' The builder returns a command without a connection, so the caller's connection
                ' and transaction are attached here, before the command runs.
                SelectCommand_.Connection = Connection_
                SelectCommand_.Transaction = Transaction_
#End Region
                If SelectCommand_.ExecuteNonQuery() > 0 Then RetVal_ = True
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    ' Joins the VB error number and the SqlException error code with a slash, so
                    ' ErrNumber becomes text here.
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs whether or not the command succeeded, so the command is disposed on both
                ' paths.
                SelectCommand_.Dispose()
            End Try

            Return RetVal_
        End Function
#End Region
#Region "Update"

#End Region
#Region "Delete"
        ''' <summary>
        ''' Deletes the row whose RowID matches and returns True only when at least one row was
        ''' removed. A missing row gives False with no error recorded.
        ''' </summary>
        Public Function Delete_(
                ByVal RowID_ As Long
                ) As Boolean
            Dim RetVal_ As Boolean = False
            Dim SelectCommand_ As New SqlClient.SqlCommand
            Try
#Region "Initialize"
                Dim SearchColName_() As Object = {
                    RowID
                    }
                Dim SearchColValue_() As Object = {
                    RowID_
                }
#End Region
                ' The single name and value pair becomes the delete condition on RowID.
                SelectCommand_ = SQL_Builder.Build_Delete_Command(TableName_, SearchColName_, SearchColValue_)
#Region "Set Transaction"
                SelectCommand_.Connection = Connection_
                SelectCommand_.Transaction = Transaction_
#End Region
                If SelectCommand_.ExecuteNonQuery() > 0 Then RetVal_ = True
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                SelectCommand_.Dispose()
            End Try

            Return RetVal_
        End Function
#End Region
#Region "Select"
        ''' <summary>
        ''' Opens a separate connection from CnString, so it does not take part in the caller's
        ''' Transaction.
        ''' </summary>
        Public Function Select_By_RowID(
                     ByVal RowID_ As Long
                 ) As DataTable
            Dim RetDt_ As New DataTable
            Dim RetDs_ As New DataSet
            Dim SqlDA_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim SelectCommand_ As New SqlClient.SqlCommand
            Try
                Cn_.Open()
#Region "Initialize"
                ' The filter is passed as a parameter rather than written into the SQL text, and
                ' the value is supplied just below.
                SelectCommand_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                SelectCommand_.Connection = Cn_
#End Region
                SelectCommand_.Parameters.AddWithValue("@RowID", RowID_)
                SqlDA_.SelectCommand = SelectCommand_
                SqlDA_.Fill(RetDs_)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                SelectCommand_.Dispose()
                SqlDA_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' If Fill failed or returned no result set, the caller gets an empty DataTable rather
            ' than Nothing.
            If RetDs_.Tables.Count > 0 Then RetDt_ = RetDs_.Tables(0)
            Return RetDt_
        End Function
        ''' <summary>
        ''' Where_ is appended after "WHERE (1=1)" on the outer query, so it must start with AND, or
        ''' be empty, and it can refer to the joined name columns.
        ''' </summary>
        Public Function Select_All(
                            ByVal IsActive_ As Enums.IsActive,
                            ByVal IsFilterTopN_ As Boolean,
                            ByVal TopN_ As Integer,
                            ByVal OrderByField_ As String,
                            ByVal Where_ As String
                                ) As DataTable
            Dim RetDt_ As New DataTable
            Dim RetDs_ As New DataSet
            Dim SqlDA_ As New SqlClient.SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim SelectCommand_ As New SqlClient.SqlCommand
            Try
                Dim IsActive_Where_ As String = ""
                ' Any IsActive value other than these three adds no active filter, the same as
                ' All.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActive_Where_ = ""
                    Case Enums.IsActive.OnlyActive
                        IsActive_Where_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyNonActive
                        IsActive_Where_ = "and (A.IsActive=0)"
                End Select

                Dim FromText_ As String = ""
                Dim SqlText_ As String = ""

                FromText_ = ""
                FromText_ += "SELECT A.*" & vbCrLf
                FromText_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
                FromText_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
                FromText_ += "FROM GN_DeleteLog A " & vbCrLf
                ' LEFT JOINs keep log rows whose user id has no match, and in that case
                ' InsertedBy_N or UpdatedBy_N is NULL.
                FromText_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                FromText_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                FromText_ += "WHERE (1=1)" & vbCrLf
                ' Results are always limited to the current company, whatever Where_ contains.
                FromText_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                FromText_ += IsActive_Where_ & vbCrLf

                SqlText_ = ""
                ' The query runs at read-uncommitted isolation, so it can return rows that other
                ' transactions have not yet committed.
                SqlText_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlText_ += "SELECT  " & vbCrLf
                ' With IsFilterTopN_ True, TopN_ 50 and OrderByField_ "RowID", the outer query
                ' becomes SELECT TOP(50) * FROM (...)Q WHERE (1=1) followed by Where_ and ORDER BY
                ' RowID DESC.
                If IsFilterTopN_ Then _
                    SqlText_ += "TOP(" & TopN_.ToString() & ")" & vbCrLf
                SqlText_ += " * FROM " & vbCrLf
                SqlText_ += "(" & FromText_ & ")Q" & vbCrLf
                SqlText_ += "WHERE (1=1) " & vbCrLf
                SqlText_ += Where_ & vbCrLf
                ' Ordering is added only together with TOP, and it is always descending. Without
                ' TOP, or with a blank field name, the row order is not fixed.
                If IsFilterTopN_ AndAlso OrderByField_.Trim.Length > 0 Then _
                    SqlText_ += "ORDER BY " & OrderByField_ & " DESC" & vbCrLf

                SqlText_ += vbCrLf


                Cn_.Open()

                With SelectCommand_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = SqlText_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With

                SqlDA_.SelectCommand = SelectCommand_
                SqlDA_.Fill(RetDs_)
            Catch SqlExp As SqlException
                With Err_
                    .ErrDesc = SqlExp.Message
                    .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch Exp As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                SelectCommand_.Dispose()
                SqlDA_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' The same empty-table fallback as Select_By_RowID applies when Fill failed.
            If RetDs_.Tables.Count > 0 Then RetDt_ = RetDs_.Tables(0)
            Return RetDt_
        End Function
#End Region
#Region "CanEdit,CanDelete"
        ''' <summary>
        ''' Clears Err_ first so that any message seen afterwards comes from this check.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long,
                       ByVal IsShowErrMsg_ As Boolean
                       ) As Boolean
            Dim RetVal_ As Boolean = False

            Err_.ClearErr()
            ' Zero rows can mean the row is missing or that the select failed. A message already
            ' set by the select is kept, and otherwise a fixed message for the missing row is
            ' stored.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                RetVal_ = True
            End If

            ' The error is shown only when the check fails and the caller asked for it, and in
            ' both cases Err_ still holds the message.
            If Not RetVal_ And IsShowErrMsg_ Then
                Err_.MsgErr()
            End If

            Return RetVal_
        End Function
        ''' <summary>
        ''' Works the same way as CanEdit, only checking that the row exists, with its own message
        ''' for the delete case.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long,
                       ByVal IsShowErrMsg_ As Boolean
            ) As Boolean
            Dim RetVal_ As Boolean = False

            Err_.ClearErr()
            ' When Select_By_RowID fails, its recorded error is kept rather than replaced by the
            ' not-found text.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                RetVal_ = True
            End If
            If Not RetVal_ And IsShowErrMsg_ Then
                Err_.MsgErr()
            End If

            Return RetVal_
        End Function
#End Region
#Region "CommandText"

#End Region
    End Class

End Namespace
