Option Explicit On

Imports System.Data.OleDb
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports ERP_Common
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CRM

''' <summary>
''' Reads and writes the CR_CommentTaskAssociation table, which links a CR_Comment row to a
''' CR_Task_ID and orders the links by SortIndex. The write methods (Insert_, Update_,
''' Update_SortIndex, Delete_) run on the Connection and Transaction given to the first constructor,
''' so the caller opens, commits and rolls back. The read methods open their own connection from
''' PublicVariables.CnString and close it in Finally. No method lets an exception escape: each
''' writes the message, a number and ClassFullName_ plus its own name into PublicVariables.Err_,
''' then returns a fallback such as False, an empty DataTable, 1 or -1. CanEdit and CanDelete first
''' check that the row exists through Select_By_RowID, then defer to CR_Comment's own check for the
''' linked comment.
''' </summary>
Public Class CR_CommentTaskAssociation
    ''' <summary>
    ''' Prefix for Err_.ErrRutine; each method appends its own name to it, e.g.
    ''' "ERP_DatabaseLayer.CRM.CR_CommentTaskAssociation.Delete_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_CommentTaskAssociation."

    ''' <summary>
    ''' SQL_Builder gets the table name from this constant, but the hand-written queries in
    ''' Select_All, Select_RowIDsFor_RenumberSortIndex and the Get_ methods spell the name out, so a
    ''' rename must change both.
    ''' </summary>
    Public Const TableName_ As String = "CR_CommentTaskAssociation"      ' Set Table Name

    ''' <summary>
    ''' Column-name constants. The write methods pair them by array position with a value array, so
    ''' a field array and its value array must keep the same length and order.
    ''' </summary>
    Public Const RowID As String = "RowID"    ' Set Basic Fields
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Comment_ID As String = "CR_Comment_ID"
    Public Const CR_Task_ID As String = "CR_Task_ID"
    Public Const SortIndex As String = "SortIndex"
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
    ''' Only the write methods use Transaction and Connection. If Connection is Nothing,
    ''' ExecuteNonQuery throws InvalidOperationException, which the general Catch records before the
    ''' method returns False.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
    Public Property Connection() As SqlConnection

    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction and Connection as Nothing. Such an instance suits the read methods and
    ''' CanEdit/CanDelete, which open their own connections, but not the write methods.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function Insert_(ByVal CR_Comment_ID_ As Long _
            , ByVal CR_Task_ID_ As Long _
            , ByVal SortIndex_ As Decimal _
            , ByVal RowDesc_ As String _
            , ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

        ' Starts as False so every exception path returns False. It only becomes True once
        ' ExecuteNonQuery has returned.
        Insert_ = False
        Const ThisMethodName_ As String = "Insert_"
        Dim Sqlc As New SqlCommand

        Try
            ' Company and inserting user come from the session-wide PublicVariables, not from
            ' parameters, so a new row always belongs to the current company and user.
            Dim MyCurrentCompanyID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim MyInsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are stored as client-side strings from FarsiDate.strFarsiDate
            ' and MyFormatTime, not as server time.
            Dim MyFDateInsert_ As String = FarsiDate.strFarsiDate
            Dim MyFTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' Only these nine columns are written. RowID, IsActive, the update columns,
            ' InsertServerDateTime and RowUpdateVersion are not supplied, so they get whatever the
            ' table assigns.
            Dim iFields_() As Object = {GN_Company_ID _
            , CR_Comment_ID _
            , CR_Task_ID _
            , SortIndex _
            , RowDesc _
            , InsertedBy _
            , FDateInsert _
            , FTimeInsert _
            , UniqueIdentifierValue _
            }
            Dim iValues_() As Object = {MyCurrentCompanyID_ _
            , CR_Comment_ID_ _
            , CR_Task_ID_ _
            , SortIndex_ _
            , RowDesc_ _
            , MyInsertedBy_ _
            , MyFDateInsert_ _
            , MyFTimeInsert_ _
            , UniqueIdentifierValue_ _
            }
            ' Only the connection and transaction are attached to the built command, so the insert
            ' runs inside the caller's transaction and is undone with it.
            Sqlc = SQL_Builder.Build_Insert_Command(TableName_, iFields_, iValues_)
            With Sqlc
                .Connection = Me.Connection
                .Transaction = Me.Transaction
                .ExecuteNonQuery()
            End With
            ' Returns True as soon as the statement runs, without checking how many rows it
            ' affected.
            Insert_ = True
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            ' Disposes the command on both success and failure; the connection stays open because
            ' the caller owns it.
            Sqlc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Changes IsActive, SortIndex, RowDesc and the audit columns of one row chosen by RowID;
    ''' CR_Comment_ID and CR_Task_ID cannot be changed here. Like Insert_, it returns True even when
    ''' no row matched.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long _
            , ByVal SortIndex_ As Decimal _
            , ByVal RowDesc_ As String _
            , ByVal IsActive_ As Boolean _
            ) As Boolean

        Update_ = False
        Const ThisMethodName_ As String = "Update_"
        Dim Sqlc As New SqlCommand

        Try
            Dim MyUpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim MyFDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim MyFTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values hold SQL expression text behind the <<Sql_Keyword>> marker, unlike
            ' the client-computed date and time strings above: GETDATE() for the server clock and
            ' (RowUpdateVersion + 1) built on the stored value.
            Dim MyUpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim MyRowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim iFields_() As Object = {IsActive _
            , SortIndex _
            , RowDesc _
            , UpdatedBy _
            , FDateUpdate _
            , FTimeUpdate _
            , UpdateServerDateTime _
            , RowUpdateVersion _
            }
            Dim iValues_() As Object = {IsActive_ _
            , SortIndex_ _
            , RowDesc_ _
            , MyUpdatedBy_ _
            , MyFDateUpdate_ _
            , MyFTimeUpdate_ _
            , MyUpdateServerDateTime_ _
            , MyRowUpdateVersion_ _
            }
            ' The filter text names @RowID, and the matching parameter is added below; the two
            ' names must stay identical.
            Sqlc = SQL_Builder.Build_Update_Command(TableName_, iFields_, iValues_, "(RowID = @RowID)")
            With Sqlc
                .Connection = Me.Connection
                .Transaction = Me.Transaction
                ' The RowID_ value is a Long, so AddWithValue sends it as bigint.
                .Parameters.AddWithValue("@RowID", RowID_)
                .ExecuteNonQuery()
            End With
            Update_ = True
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            Sqlc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes SortIndex only; the audit columns and RowUpdateVersion stay as they are. Returns True
    ''' only if at least one row changed, so an unknown RowID gives False with Err_ left untouched.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long _
            , ByVal SortIndex_ As Decimal _
            ) As Boolean

        Update_SortIndex = False
        Const ThisMethodName_ As String = "Update_SortIndex"
        Dim Sqlc As New SqlCommand

        Try

            Dim iFields_() As Object = {SortIndex _
            }
            Dim iValues_() As Object = {SortIndex_ _
            }
            Sqlc = SQL_Builder.Build_Update_Command(TableName_, iFields_, iValues_, "(RowID = @RowID)")
            With Sqlc
                .Connection = Me.Connection
                .Transaction = Me.Transaction
                .Parameters.AddWithValue("@RowID", RowID_)
                ' ExecuteNonQuery returns the number of affected rows, so 0 means no row carried
                ' this RowID.
                If .ExecuteNonQuery() > 0 Then
                    Update_SortIndex = True
                End If
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            Sqlc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by RowID through the builder, which gets the RowID column paired with the value.
    ''' Returns True even when no row was deleted.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False
        Const ThisMethodName_ As String = "Delete_"
        Dim Sqlc As New SqlCommand

        Try
            Dim iFields_() As Object = {RowID _
            }
            Dim iValues_() As Object = {RowID_ _
            }
            Sqlc = SQL_Builder.Build_Delete_Command(TableName_, iFields_, iValues_)
            With Sqlc
                .Connection = Me.Connection
                .Transaction = Me.Transaction
                .ExecuteNonQuery()
            End With
            Delete_ = True
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            Sqlc.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads on a fresh connection and ignores the Connection and Transaction properties. A failure
    ''' and a missing row both return an empty table; only Err_ tells them apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ThisMethodName_ As String = "Select_By_RowID"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            cn.Open()
            ' The builder produces a select of every column filtered by the given text; @RowID is
            ' supplied a few lines below.
            cmd = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            With cmd
                .Connection = cn
                .Parameters.AddWithValue("@RowID", RowID_)
                da.SelectCommand = cmd
                da.Fill(ds)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        ' The DataSet holds a table only after a successful Fill. If Open or Fill fails, a new
        ' empty DataTable is returned, so callers can read Rows.Count without a null check.
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)
    End Function
    ''' <summary>
    ''' Lists the current company's associations for one task, with comment text and user names,
    ''' filtered by IsActive_ and the caller's extra Where_ text, in the caller's order or by
    ''' SortIndex.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
            , ByVal CR_Task_ID_ As Long _
            , ByVal Where_ As String _
            , ByVal SortFileds_ As String _
            ) As DataTable

        Dim ThisMethodName_ As String = "Select_All"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            ' Each enum value maps to an extra predicate. None, or any value not listed, adds no
            ' filter.
            Dim MyIsActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.None : MyIsActiveWhere_ = ""
                Case Enums.IsActive.IsActive : MyIsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive : MyIsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            Dim MyMainSelectQuery_ As String = ""
            ' LEFT JOINs add the comment text and the names of the inserting and updating users. A
            ' row without a matching comment or user still appears, with NULL in those columns.
            MyMainSelectQuery_ += "SELECT A.*" & vbCrLf
            MyMainSelectQuery_ += ",C.Comment" & vbCrLf
            MyMainSelectQuery_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            MyMainSelectQuery_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf

            MyMainSelectQuery_ += "FROM CR_CommentTaskAssociation A " & vbCrLf
            MyMainSelectQuery_ += "LEFT JOIN CR_Comment C ON A.CR_Comment_ID = C.RowID" & vbCrLf
            MyMainSelectQuery_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            MyMainSelectQuery_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' The constant condition lets every further condition start with AND, including the
            ' IsActive fragment, which begins with "and".
            MyMainSelectQuery_ += "WHERE (1=1)" & vbCrLf
            MyMainSelectQuery_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MyMainSelectQuery_ += "AND (A.CR_Task_ID = @CR_Task_ID)" & vbCrLf
            MyMainSelectQuery_ += MyIsActiveWhere_ & vbCrLf

            Dim MySelectQuery_ As String = ""
            ' READ UNCOMMITTED applies to this session, so the read can return rows that other
            ' transactions have not committed and does not wait on their locks.
            MySelectQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            MySelectQuery_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets Where_ and SortFileds_ use its output column
            ' names, such as Comment or InsertedBy_N, without the A. prefix, which is not visible
            ' outside Q.
            MySelectQuery_ += "(" & MyMainSelectQuery_ & ")Q" & vbCrLf
            MySelectQuery_ += "WHERE (1=1) " & vbCrLf
            ' Where_ goes into the SQL text as given, after WHERE (1=1), so it must be empty or
            ' start with AND, e.g. "AND IsActive = 1".
            MySelectQuery_ += Where_ & vbCrLf
            ' A blank or whitespace-only SortFileds_ falls back to SortIndex ascending;
            ' "InsertedBy_N DESC" becomes ORDER BY InsertedBy_N DESC. A Nothing value throws here,
            ' and the Catch then leads to an empty table.
            If SortFileds_.Trim.Length > 0 Then
                MySelectQuery_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                MySelectQuery_ += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            MySelectQuery_ += vbCrLf
            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = MySelectQuery_
                With cmd
                    ' The company filter always uses the current session company; callers cannot
                    ' pass another one.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Task_ID", CR_Task_ID_)
                End With

                da.SelectCommand = cmd
                da.Fill(ds)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)

    End Function

    ''' <summary>
    ''' Same filters and ordering as Select_All, but Q exposes only RowID and SortIndex, so Where_
    ''' and SortFileds_ may refer to those two columns only. Each row's pair matches the parameters
    ''' of Update_SortIndex.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive _
            , ByVal CR_Task_ID_ As Long _
            , ByVal Where_ As String _
            , ByVal SortFileds_ As String _
            ) As DataTable

        Dim ThisMethodName_ As String = "Select_RowIDs"
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand

        Try
            Dim MyIsActiveWhere_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.None : MyIsActiveWhere_ = ""
                Case Enums.IsActive.IsActive : MyIsActiveWhere_ = "and (A.IsActive=1)"
                Case Enums.IsActive.IsNotActive : MyIsActiveWhere_ = "and (A.IsActive=0)"
            End Select

            Dim MyMainSelectQuery_ As String = ""
            MyMainSelectQuery_ += "SELECT A.RowID, A.SortIndex " & vbCrLf
            MyMainSelectQuery_ += "FROM CR_CommentTaskAssociation A " & vbCrLf
            MyMainSelectQuery_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            MyMainSelectQuery_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            MyMainSelectQuery_ += "WHERE (1=1)" & vbCrLf
            MyMainSelectQuery_ += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MyMainSelectQuery_ += "AND (A.CR_Task_ID = @CR_Task_ID)" & vbCrLf
            MyMainSelectQuery_ += MyIsActiveWhere_ & vbCrLf

            Dim MySelectQuery_ As String = ""
            MySelectQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            MySelectQuery_ += "SELECT * FROM " & vbCrLf
            MySelectQuery_ += "(" & MyMainSelectQuery_ & ")Q" & vbCrLf
            MySelectQuery_ += "WHERE (1=1) " & vbCrLf
            MySelectQuery_ += Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                MySelectQuery_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                MySelectQuery_ += "ORDER BY SortIndex ASC" & vbCrLf
            End If
            MySelectQuery_ += vbCrLf
            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = MySelectQuery_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Task_ID", CR_Task_ID_)
                End With

                da.SelectCommand = cmd
                da.Fill(ds)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return If(ds.Tables.Count > 0, ds.Tables(0), New DataTable)

    End Function

    ''' <summary>
    ''' Next SortIndex for a task: the highest existing value in the current company plus one,
    ''' counting inactive rows too. Values 1, 2 and 5 give 6; with no rows, ISNULL turns the NULL
    ''' MAX into 0 and the result is 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Task_ID_ As Long) As Decimal
        Dim ThisMethodName_ As String = "Get_New_SortIndex"
        ' Stays 1 if the query fails before assignment, the same value an empty task gets.
        Dim MyNewID_ As Long = 1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim MyQuery_ As String = ""
            MyQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            MyQuery_ += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            MyQuery_ += "FROM CR_CommentTaskAssociation A" & vbCrLf
            MyQuery_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            MyQuery_ += "AND (A.CR_Task_ID = @CR_Task_ID)" & vbCrLf
            MyQuery_ += vbCrLf
            cn.Open()
            With cmd
                .Connection = cn
                .CommandType = CommandType.Text
                .CommandText = MyQuery_
                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Task_ID", CR_Task_ID_)
                End With

                ' ExecuteScalar returns the single computed column, with 1 as the fallback passed
                ' to GetNumericValue.
                MyNewID_ = Validating.GetNumericValue(.ExecuteScalar, 1)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            ' Only the command reference is cleared; the connection is closed if it is still open.
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return MyNewID_
    End Function
    ''' <summary>
    ''' Looks up the comment linked to a RowID, without any company filter. Returns -1 if the query
    ''' fails, and -1 is also the fallback given to GetNumericValue when ExecuteScalar finds no row.
    ''' </summary>
    Public Function Get_CR_Comment_ID(ByVal RowID_ As Long) As Long
        Dim ThisMethodName_ As String = "Get_CR_Comment_ID"
        Dim CR_Comment_ID_ As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim MyQuery_ As String = ""
            MyQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            MyQuery_ += "SELECT A.CR_Comment_ID " & vbCrLf
            MyQuery_ += "FROM CR_CommentTaskAssociation A" & vbCrLf
            MyQuery_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            MyQuery_ += vbCrLf
            cn.Open()
            With cmd
                .Connection = cn
                ' CommandTimeout is in seconds, so this query may run far longer than the ADO.NET
                ' default of 30.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = MyQuery_
                .Parameters.AddWithValue("@RowID", RowID_)
                CR_Comment_ID_ = Validating.GetNumericValue(.ExecuteScalar, -1)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return CR_Comment_ID_
    End Function
    ''' <summary>
    ''' Same lookup pattern as Get_CR_Comment_ID, but returns the task column, again with -1 on
    ''' failure or when no row is found.
    ''' </summary>
    Public Function Get_CR_Task_ID(ByVal RowID_ As Long) As Long
        Dim ThisMethodName_ As String = "Get_CR_Task_ID"
        Dim CR_Task_ID_ As Long = -1
        Dim cn As New SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlCommand
        Try
            Dim MyQuery_ As String = ""
            MyQuery_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            MyQuery_ += "SELECT A.CR_Task_ID " & vbCrLf
            MyQuery_ += "FROM CR_CommentTaskAssociation A" & vbCrLf
            MyQuery_ += "WHERE (A.RowID = @RowID)" & vbCrLf
            MyQuery_ += vbCrLf
            cn.Open()
            With cmd
                .Connection = cn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = MyQuery_
                .Parameters.AddWithValue("@RowID", RowID_)
                CR_Task_ID_ = Validating.GetNumericValue(.ExecuteScalar, -1)
            End With
        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & ThisMethodName_
            End With
        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return CR_Task_ID_
    End Function


    ''' <summary>
    ''' Clears Err_ first so a message left by an earlier call cannot be shown for this check.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        PublicVariables.Err_.ClearErr()
        ' Select_By_RowID also returns an empty table on a database error, so that case gets the
        ' not-found description, which replaces the ErrDesc it wrote.
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            ' An existing association is editable exactly when CR_Comment.CanEdit allows editing
            ' its linked comment. Passing False keeps that inner check silent, so at most one
            ' message appears, below.
            Dim MyCR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)
            Dim MyCR_Comment_ As New CR_Comment
            If MyCR_Comment_.CanEdit(MyCR_Comment_ID_, False) Then
                CanEdit = True
            End If
        End If
        ' Shows whatever Err_ holds: either the not-found text set above or the reason
        ' CR_Comment.CanEdit recorded.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Mirrors CanEdit but asks CR_Comment.CanDelete, so the association can be deleted exactly
    ''' when its linked comment could be, and a missing row gets its own not-found text.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        PublicVariables.Err_.ClearErr()
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            Dim MyCR_Comment_ID_ As Long = Get_CR_Comment_ID(RowID_)
            Dim MyCR_Comment_ As New CR_Comment
            If MyCR_Comment_.CanDelete(MyCR_Comment_ID_, False) Then
                CanDelete = True
            End If
        End If
        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function


End Class

End Namespace
