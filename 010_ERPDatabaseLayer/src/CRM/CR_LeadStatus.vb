Option Strict On
Option Explicit On

Imports ERP_Common.PublicVariables

Imports System.Data
Imports System.Data.SqlClient

Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation


Namespace CRM

''' <summary>
''' Data-access class for the CR_LeadStatus table. The write methods (Insert_, Update_,
''' Update_SortIndex, Delete_) run their commands on the Connection and Transaction held by the
''' instance. The read methods open and close their own connection from CnString. Each method that
''' touches the database catches every exception, records it in the shared Err_ object with
''' ErrRutine set to ClassFullName_ plus a method label, and returns False, a fallback value or an
''' empty table instead of throwing. Callers must therefore inspect Err_ to tell a failure from an
''' ordinary negative result.
''' </summary>
Public Class CR_LeadStatus
    ''' <summary>
    ''' Prefix joined to a method label to form Err_.ErrRutine, for example
    ''' "ERP_DatabaseLayer.CRM.CR_LeadStatus.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_LeadStatus."

    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const TableName_ As String = "CR_LeadStatus"
    ''' <summary>
    ''' Column-name constants are placed into the ColumnName arrays handed to SQL_Builder, so each
    ''' must match the physical column name exactly.
    ''' </summary>
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Insert_ fills this from CurrentCompanyInfo_.RowID, and every query below except
    ''' Select_By_RowID, Update_, Update_SortIndex and Delete_ filters on it.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
    Public Const SortIndex As String = "SortIndex"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const IsActive As String = "IsActive"
    ''' <summary>
    ''' RowDesc is written by Insert_ and Update_ exactly as the caller supplies it.
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const InsertedBy As String = "InsertedBy"
    ''' <summary>
    ''' InsertedBy is set once by Insert_ and UpdatedBy on each Update_, both from
    ''' CurrentUserInfo_.RowID. Select_All resolves them to user names through SC_UserInfo.
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const FDateInsert As String = "FDateInsert"
    ''' <summary>
    ''' These date columns receive the text returned by FarsiDate.strFarsiDate, not a DateTime
    ''' value.
    ''' </summary>
    Public Const FDateUpdate As String = "FDateUpdate"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const FTimeInsert As String = "FTimeInsert"
    ''' <summary>
    ''' These time columns receive the text returned by MyFormatTime, taken at the moment the
    ''' command is built.
    ''' </summary>
    Public Const FTimeUpdate As String = "FTimeUpdate"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    ''' <summary>
    ''' Only Update_ writes UpdateServerDateTime, and it uses the server's GETDATE() rather than the
    ''' client clock. No method in this class writes InsertServerDateTime.
    ''' </summary>
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' RowUpdateVersion is incremented by Update_ but not by Update_SortIndex.
    ''' UniqueIdentifierValue is written only at insert, using the value the caller passes in.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
    '----------------------------=-=-=-=-=-=-=--------------------------------------------------------'

    'psedo constructor
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        ' The stored pair is attached to every write command, so writes join the caller's
        ' transaction. Committing or rolling back that transaction is left to the caller.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' After this constructor, Connection and Transaction are Nothing and must be assigned through
    ''' the properties before any write method runs. Read methods do not use them.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "constructor Variable"
    ''' <summary>
    ''' These fields are read only by the four write methods. The read methods always use a fresh
    ''' connection built from CnString.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Setting Transaction after construction redirects later write calls into that transaction.
    ''' Commands that have already run are not affected.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection must already be open when a write method executes, because no method here
    ''' opens Connection_.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Inserts one row for the current company, filling the audit columns automatically. Returns
    ''' True whenever ExecuteNonQuery finishes without an exception; the affected-row count is not
    ''' checked. On failure Err_ is filled and the method returns False.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String,
                              ByVal RowNameEn_ As String,
                              ByVal SortIndex_ As Decimal,
                              ByVal RowDesc_ As String,
                              ByVal UniqueIdentifierValue_ As String) As Boolean
        ' InsertOK_ stays False unless execution reaches the end of the Try block.
        Dim InsertOK_ As Boolean = False
        ' This placeholder command is replaced by the builder's command before use, and Finally
        ' disposes whichever command the variable holds at that point.
        Dim SQLCom As New SqlCommand

        Try

            ' Company and user ids are converted with CInt. If the conversion fails, the general
            ' Catch below records it and the method returns False.
            Dim CurrentCompanyRowID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
            Dim CurrentUserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)
            '---------------------------------
            Dim strFarsiDate_ As String = FarsiDate.strFarsiDate
            ' Date and time are captured once here, so FDateInsert and FTimeInsert describe the
            ' same instant.
            Dim strTimeOfDay_ As String = MyFormatTime()
            '---------------------------------
            Dim ColumnName() As Object = {GN_Company_ID, RowName, RowNameEn, SortIndex,
                                          RowDesc, InsertedBy, FDateInsert, FTimeInsert,
                                          UniqueIdentifierValue}
            ' Values must line up with ColumnName by position. For example, index 5 pairs
            ' InsertedBy with CurrentUserRowID_ and index 8 pairs UniqueIdentifierValue with the
            ' caller's value; both arrays hold nine entries.
            Dim ColumnValue() As Object = {CurrentCompanyRowID_, RowName_, RowNameEn_, SortIndex_,
                                           RowDesc_, CurrentUserRowID_, strFarsiDate_, strTimeOfDay_,
                                           UniqueIdentifierValue_}
            '---------------------------------
            SQLCom = SQL_Builder.Build_Insert_Command(TableName_,
                                                      ColumnName,
                                                      ColumnValue)
            '---------------------------------
            SQLCom.Connection = Connection_
            ' The command uses the instance connection and transaction. If Transaction_ is Nothing
            ' while Connection_ is open, the insert runs outside any transaction.
            SQLCom.Transaction = Transaction_
            '---------------------------------
            SQLCom.ExecuteNonQuery()
            '---------------------------------
            InsertOK_ = True
            '---------------------------------
        Catch ex As SqlException
            '---------------------------------
            With Err_
                ' SqlException path: ErrDesc takes the exception message, and ErrNumber joins the
                ' VB Err number and the exception ErrorCode as "number/code".
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            '---------------------------------
        Catch ex As Exception
            '---------------------------------
            With Err_
                ' All other exceptions are described through the VB Err object, so ErrNumber holds
                ' a single number.
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
            '---------------------------------
        Finally
            ' Disposal runs whether or not the insert succeeded.
            SQLCom.Dispose()
        End Try
        '-------------------------------------------------------------
        Return InsertOK_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Rewrites the editable columns and the audit columns of the row with RowID_. Returns True
    ''' only when at least one row is affected, so an unknown RowID_ yields False without any entry
    ''' in Err_. The WHERE clause filters only on RowID and does not compare RowUpdateVersion.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long,
                              ByVal RowName_ As String,
                              ByVal RowNameEn_ As String,
                              ByVal SortIndex_ As Decimal,
                              ByVal RowDesc_ As String,
                              ByVal IsActive_ As Boolean) As Boolean
        Dim UpdateOK_ As Boolean = False
        Dim SQLCom As New SqlCommand

        Try

            ' Only the user id is needed here, because the company column is not changed by an
            ' update.
            Dim CurrentUserRowID_ As Integer = CInt(CurrentUserInfo_.RowID)
            '---------------------------------
            Dim strFarsiDate_ As String = FarsiDate.strFarsiDate
            Dim strTimeOfDay_ As String = MyFormatTime()
            ' The marker prefix passes this value to SQL_Builder as SQL text rather than a string
            ' literal; GETDATE() is evaluated on the database server.
            Dim MyServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Marked the same way. The expression is evaluated against the stored value, so a row
            ' at version 3 ends at version 4.
            Dim MyRowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            '---------------------------------
            Dim ColumnName() As Object = {IsActive, RowName, RowNameEn, SortIndex,
                                          RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate,
                                          UpdateServerDateTime, RowUpdateVersion}
            ' The ten values align with the ten names by position. IsActive_ comes first because
            ' IsActive is first in ColumnName.
            Dim ColumnValue() As Object = {IsActive_, RowName_, RowNameEn_, SortIndex_,
                                           RowDesc_, CurrentUserRowID_, strFarsiDate_, strTimeOfDay_,
                                           MyServerDateTime_, MyRowUpdateVersion_}
            '---------------------------------
            SQLCom = SQL_Builder.Build_Update_Command(TableName_,
                                                      ColumnName,
                                                      ColumnValue,
                                                      "(RowID = @RowID)")
            '---------------------------------
            SQLCom.Connection = Connection_
            ' The command joins the instance transaction, so this update is rolled back together
            ' with the caller's other writes.
            SQLCom.Transaction = Transaction_
            '---------------------------------
            SQLCom.Parameters.AddWithValue("@RowID", RowID_)
            '---------------------------------
            If SQLCom.ExecuteNonQuery() > 0 Then
                ' ExecuteNonQuery returns the number of rows changed; zero means no row had this
                ' RowID.
                UpdateOK_ = True
            End If
            '---------------------------------
        Catch ex As SqlException
            '---------------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                ' Error handling matches Insert_, except that the label names this method.
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            '---------------------------------
        Catch ex As Exception
            '---------------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Update_"
            End With
            '---------------------------------
        Finally
            ' The command is disposed on both the success path and the error path.
            SQLCom.Dispose()
        End Try
        '-------------------------------------------------------------
        Return UpdateOK_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Changes only SortIndex for one row. It does not touch the audit columns or RowUpdateVersion,
    ''' so a reorder does not count as an edit in the version column. Returns True when a row was
    ''' affected.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long,
                                     ByVal SortIndex_ As Decimal) As Boolean
        Dim UpdateOK_ As Boolean = False
        Dim SQLCom As New SqlCommand

        Try
            '---------------------------------
            Dim ColumnName() As Object = {SortIndex}
            ' Single-entry arrays produce an update that sets SortIndex alone.
            Dim ColumnValue() As Object = {SortIndex_}
            '---------------------------------
            SQLCom = SQL_Builder.Build_Update_Command(TableName_,
                                                      ColumnName,
                                                      ColumnValue,
                                                      "(RowID = @RowID)")
            '---------------------------------
            SQLCom.Connection = Connection_
            ' This write also runs on the instance connection and transaction, so a batch of
            ' renumbering calls can share one transaction.
            SQLCom.Transaction = Transaction_
            '---------------------------------
            SQLCom.Parameters.AddWithValue("@RowID", RowID_)
            '---------------------------------
            If SQLCom.ExecuteNonQuery() > 0 Then
                ' False with an empty Err_ means RowID_ did not match any row.
                UpdateOK_ = True
            End If
            '---------------------------------
        Catch ex As SqlException
            '---------------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
            '---------------------------------
        Catch ex As Exception
            '---------------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With
            '---------------------------------
        Finally
            SQLCom.Dispose()
        End Try
        '-------------------------------------------------------------
        Return UpdateOK_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Deletes the row whose RowID equals RowID_. The match is handed to Build_Delete_Command as a
    ''' column/value pair instead of a separate WHERE text and parameter. Returns True only when a
    ''' row was removed.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim DeleteOK_ As Boolean = False
        Dim SQLCom As New SqlCommand

        Try
            '---------------------------------
            Dim ColumnName() As Object = {RowID}
            ' RowID_ is boxed into the value array; its position matches RowID in ColumnName.
            Dim ColumnValue() As Object = {RowID_}
            '---------------------------------
            SQLCom = SQL_Builder.Build_Delete_Command(TableName_,
                                                      ColumnName,
                                                      ColumnValue)
            '---------------------------------
            SQLCom.Connection = Connection_
            SQLCom.Transaction = Transaction_
            '---------------------------------
            If SQLCom.ExecuteNonQuery() > 0 Then
                ' Zero affected rows, for example on a second delete of the same id, returns
                ' False.
                DeleteOK_ = True
            End If
            '---------------------------------
        Catch ex As SqlException
            '---------------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            '---------------------------------
        Catch ex As Exception
            '---------------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
            '---------------------------------
        Finally
            SQLCom.Dispose()
        End Try
        '-------------------------------------------------------------
        Return DeleteOK_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Reads one row by RowID on its own short-lived connection, outside the instance transaction.
    ''' The lookup is not filtered by company. Every caller receives a DataTable, even on error.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim MyDataSet_ As New DataSet
        Dim SQLAdapter1 As New SqlDataAdapter
        Dim SQLConnect1 As New SqlConnection(CnString)
        Dim SQLCom1 As New SqlCommand
        '----InnerVars-----------------------------
        '-------------------------------------------------------------
        Try
            '----------------------------
            SQLConnect1.Open()
            '----------------------------
            SQLCom1 = SQL_Builder.Build_SelectAll_Command(TableName_,
                                                          "RowID = @RowID")
            '----------------------------
            SQLCom1.Connection = SQLConnect1
            ' @RowID is bound here, after the builder produced the command text that refers to it.
            SQLCom1.Parameters.AddWithValue("@RowID", RowID_)
            '----------------------------
            SQLAdapter1.SelectCommand = SQLCom1
            ' The connection is already open, so Fill leaves it open; the Finally block closes it.
            SQLAdapter1.Fill(MyDataSet_)
            '----------------------------
        Catch ex As SqlException
            '----------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            '----------------------------
        Catch ex As Exception
            '----------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            '----------------------------
        Finally
            SQLCom1.Dispose()
            SQLAdapter1.Dispose()
            ' The connection is closed only if Open succeeded. If Fill never ran, the DataSet has
            ' no tables and the method returns an empty table named after TableName_. CanEdit and
            ' CanDelete rely on this and treat any failure as "row not found".
            If SQLConnect1.State = ConnectionState.Open Then
                SQLConnect1.Close()
            End If
        End Try
        '-------------------------------------------------------------
        Return If(MyDataSet_.Tables.Count > 0, MyDataSet_.Tables(0), New DataTable(TableName_))
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Lists the current company's rows in two layers. The inner query, aliased Q, adds the insert
    ''' and update user names and applies the company and IsActive filters. The outer query appends
    ''' Where_ and the sort. Because Where_ and SortFileds_ refer to Q's columns, they can use
    ''' InsertedBy_N and UpdatedBy_N. Where_ is inserted verbatim after "WHERE (1=1)", so a
    ''' non-empty filter must start with AND. A Nothing SortFileds_ fails at .Trim, and the method
    ''' then returns an empty table with Err_ set.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                               ByVal Where_ As String,
                               ByVal SortFileds_ As String) As DataTable
        Dim MyDataSet_ As New DataSet
        Dim SQLAdapter1 As New SqlDataAdapter
        Dim SQLConnect1 As New SqlConnection(CnString)
        Dim SQLCom1 As New SqlCommand
        '----InnerVars-----------------------------
        '------------------------------------------
        Try
            '----------------------------
            Dim StrIsActive_ As String = ""
            ' Both adds no condition. Yes and No add an AND clause on A.IsActive, which the
            ' "(1=1)" base condition allows to be appended directly.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.Both : StrIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Yes : StrIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No : StrIsActive_ = "and (A.IsActive=0)"
            End Select
            '----------------------------
            Dim Qsql_ As String = ""
            ' A.* returns every table column, and the two aliased names give display text for the
            ' audit user ids.
            Qsql_ &= "SELECT A.*" & vbCrLf
            Qsql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Qsql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Qsql_ &= "FROM CR_LeadStatus A " & vbCrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user; the name
            ' column is then NULL.
            Qsql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Qsql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Qsql_ &= "WHERE (1=1)" & vbCrLf
            Qsql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qsql_ &= StrIsActive_ & vbCrLf
            '----------------------------
            Dim SQL_ As String = ""
            ' READ UNCOMMITTED applies to this connection's session, so the query neither waits on
            ' other transactions' locks nor is limited to committed data. The connection is closed
            ' afterwards.
            SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ &= "SELECT * FROM " & vbCrLf
            ' Wrapping the inner query as Q lets the outer WHERE and ORDER BY use the computed
            ' columns by name.
            SQL_ &= "(" & Qsql_ & ")Q" & vbCrLf
            SQL_ &= "WHERE (1=1) " & vbCrLf
            SQL_ &= Where_ & vbCrLf
            '----------------------------
            If SortFileds_.Trim.Length > 0 Then
                ' SortFileds_ is used verbatim, for example "RowName DESC". An empty or all-blank
                ' value falls back to SortIndex ascending.
                SQL_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SQL_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SQL_ &= vbCrLf
            '----------------------------
            SQLConnect1.Open()
            '----------------------------
            SQLCom1.Connection = SQLConnect1
            SQLCom1.CommandType = CommandType.Text
            SQLCom1.CommandText = SQL_
            ' The company id is the only parameter; Where_ contributes text only.
            SQLCom1.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            '----------------------------
            SQLAdapter1.SelectCommand = SQLCom1
            ' Fill creates Tables(0) holding the rows, or an empty result table when nothing
            ' matches.
            SQLAdapter1.Fill(MyDataSet_)
            '----------------------------
        Catch ex As SqlException
            '----------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            '----------------------------
        Catch ex As Exception
            '----------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            '----------------------------
        Finally
            ' Cleanup is the same as in Select_By_RowID: dispose the command and adapter, then
            ' close the connection only if it opened.
            SQLCom1.Dispose()
            SQLAdapter1.Dispose()
            If SQLConnect1.State = ConnectionState.Open Then
                SQLConnect1.Close()
            End If
        End Try
        '-------------------------------------------------------------
        Return If(MyDataSet_.Tables.Count > 0, MyDataSet_.Tables(0), New DataTable(TableName_))
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Same filtering, wrapping and sorting rules as Select_All, but only RowID and SortIndex are
    ''' projected. Where_ can therefore refer only to those two columns. The joins to SC_UserInfo
    ''' remain in the query but add no columns. Errors are recorded under the label "Select_RowIDs",
    ''' not under the full method name.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive,
                                                       ByVal Where_ As String,
                                                       ByVal SortFileds_ As String) As DataTable
        Dim MyDataSet_ As New DataSet
        Dim SQLAdapter1 As New SqlDataAdapter
        Dim SQLConnect1 As New SqlConnection(CnString)
        Dim SQLCom1 As New SqlCommand
        '----InnerVars-----------------------------
        '------------------------------------------
        Try
            '----------------------------
            Dim StrIsActive_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.Both : StrIsActive_ = ""
                Case ERP_Common.Enums.IsActive.Yes : StrIsActive_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.No : StrIsActive_ = "and (A.IsActive=0)"
            End Select
            '----------------------------
            Dim Qsql_ As String = ""
            ' Only these two columns reach Q, so a SortFileds_ naming any other column makes the
            ' query fail and returns an empty table.
            Qsql_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            Qsql_ &= "FROM CR_LeadStatus A " & vbCrLf
            Qsql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Qsql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Qsql_ &= "WHERE (1=1)" & vbCrLf
            Qsql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Qsql_ &= StrIsActive_ & vbCrLf
            '----------------------------
            Dim SQL_ As String = ""
            SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ &= "SELECT * FROM " & vbCrLf
            SQL_ &= "(" & Qsql_ & ")Q" & vbCrLf
            SQL_ &= "WHERE (1=1) " & vbCrLf
            SQL_ &= Where_ & vbCrLf
            '----------------------------
            If SortFileds_.Trim.Length > 0 Then
                ' With the default order, walking the result gives rows by current SortIndex; the
                ' rows can then be renumbered through Update_SortIndex.
                SQL_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SQL_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SQL_ &= vbCrLf
            '----------------------------
            SQLConnect1.Open()
            '----------------------------
            SQLCom1.Connection = SQLConnect1
            SQLCom1.CommandType = CommandType.Text
            SQLCom1.CommandText = SQL_
            ' The company filter is the same as in Select_All, so both methods see the same set of
            ' rows.
            SQLCom1.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
            '----------------------------
            SQLAdapter1.SelectCommand = SQLCom1
            SQLAdapter1.Fill(MyDataSet_)
            '----------------------------
        Catch ex As SqlException
            '----------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
            '----------------------------
        Catch ex As Exception
            '----------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With
            '----------------------------
        Finally
            SQLCom1.Dispose()
            SQLAdapter1.Dispose()
            If SQLConnect1.State = ConnectionState.Open Then
                SQLConnect1.Close()
            End If
        End Try
        '-------------------------------------------------------------
        Return If(MyDataSet_.Tables.Count > 0, MyDataSet_.Tables(0), New DataTable(TableName_))
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Computes the next sort position for the current company as the largest SortIndex plus one.
    ''' For example, existing values 1, 2 and 5 give 6, and a company with no rows gets 0 + 1 = 1.
    ''' The result is read on a separate connection and is not stored. It is returned as Decimal
    ''' although it is computed as a Long.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Starting at 1 means any failure returns 1, with the error recorded in Err_.
        Dim intNewSortIndex_ As Long = 1
        Dim SQLConnect1 As New SqlConnection(CnString)
        Dim SQLCom1 As New SqlCommand


        Try

            Dim SQL_ As String = ""

            SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL turns the NULL that MAX returns for no rows into 0, so the expression yields
            ' 1 for an empty company.
            SQL_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            SQL_ &= "FROM CR_LeadStatus A" & vbCrLf
            SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SQL_ &= vbCrLf

            SQLConnect1.Open()

            SQLCom1.Connection = SQLConnect1
            SQLCom1.CommandType = CommandType.Text
            SQLCom1.CommandText = SQL_
            SQLCom1.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' GetNumericValue receives 1 as its fallback. CLng then rounds a fractional result to
            ' a whole number.
            intNewSortIndex_ = CLng(GetNumericValue(SQLCom1.ExecuteScalar(), 1))


        Catch ex As SqlException

            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Finally
            SQLCom1 = Nothing

            If SQLConnect1.State = ConnectionState.Open Then
                SQLConnect1.Close()
            End If

        End Try
        '-------------------------------------------------------------
        Return intNewSortIndex_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company has RowName equal to RowName_ or to
    ''' either of its two converted forms. The row RowID_ is excluded, so re-saving an edited row
    ''' with an unchanged name still counts as unique. An error returns False, which makes a failed
    ''' check look like a duplicate.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String,
                                     ByVal RowID_ As Long) As Boolean
        Dim IsUnique_ As Boolean = False
        Dim SQLConnect1 As New SqlConnection(CnString)
        Dim SQLCom1 As New SqlCommand
        '-------------------------------------------------------------
        Try
            Dim SQL_ As String = ""
            SQL_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ &= "SELECT COUNT(*) " & vbCrLf
            SQL_ &= "FROM CR_LeadStatus A" & vbCrLf
            SQL_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The outer parentheses group the three name tests, so the company and RowID
            ' conditions apply to each of them.
            SQL_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            SQL_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SQL_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            ' For a row that has not been inserted yet, pass any RowID that no row uses; this
            ' condition then excludes nothing.
            SQL_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SQL_ &= vbCrLf

            SQLConnect1.Open()

            SQLCom1.Connection = SQLConnect1
            ' CommandTimeout is in seconds, so this check may wait up to 2000 seconds before
            ' timing out.
            SQLCom1.CommandTimeout = 2000
            SQLCom1.CommandType = CommandType.Text
            SQLCom1.CommandText = SQL_
            With SQLCom1
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' GetFarsi and GetArabic each supply another form of the name to compare. A match
                ' on any of the three forms counts as a duplicate.
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' COUNT(*) is zero when no clash exists and is then reported as unique; any positive
            ' count, or the fallback path, returns False.
            Select Case CLng(GetNumericValue(SQLCom1.ExecuteScalar, 0))
                Case 0
                    IsUnique_ = True
                Case Else
                    IsUnique_ = False
            End Select

        Catch ex As SqlException
            '-------------------------------------------------------------
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number.ToString & "/" & ex.ErrorCode.ToString
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
            '-------------------------------------------------------------
        Catch ex As Exception
            '-------------------------------------------------------------
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ & "IsUnique_RowName"
            End With
            '-------------------------------------------------------------
        Finally
            SQLCom1 = Nothing
            '-------------------------------------------------------------
            If SQLConnect1.State = ConnectionState.Open Then
                SQLConnect1.Close()
            End If
            '-------------------------------------------------------------
        End Try
        '-------------------------------------------------------------
        Return IsUnique_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Clears Err_, then allows editing only if Select_By_RowID still finds the row. When the row
    ''' is missing, ErrDesc receives a fixed message. If IsShowErrMsg_ is True, the message is shown
    ''' through Err_.MsgErr. A database error inside Select_By_RowID also yields an empty table, so
    ''' it reaches the same branch and the fixed message replaces the recorded description.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long,
                            ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim CanEdit_ As Boolean = False
        '-------------------------------------------------------------
        Err_.ClearErr()
        '-------------------------------------------------------------
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            With Err_
                ' Only ErrDesc is set here; ErrNumber and ErrRutine keep whatever values ClearErr
                ' or Select_By_RowID left.
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            End With
        Else
            ' Existence is the only condition checked before an edit.
            CanEdit_ = True
        End If
        '-------------------------------------------------------------
        If (CanEdit_ = False) And IsShowErrMsg_ = True Then
            ' The message is shown only on refusal and only when the caller asks for it. Otherwise
            ' the caller reads Err_ itself.
            Err_.MsgErr()
        End If
        '-------------------------------------------------------------
        Return CanEdit_
        '-------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Same pattern as CanEdit, with a delete-specific message. Only the row's presence is checked;
    ''' references from other tables are not consulted.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long,
                              ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim CanDelete_ As Boolean = False
        '-------------------------------------------------------------
        Err_.ClearErr()
        '-------------------------------------------------------------
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            With Err_
                ' The message is stored so the caller can show it later, or so MsgErr can show it
                ' below.
                .ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            End With
        Else
            ' A found row is enough for Delete_ to be allowed.
            CanDelete_ = True
        End If
        '-------------------------------------------------------------
        If (CanDelete_ = False) And IsShowErrMsg_ = True Then
            ' With IsShowErrMsg_ False, the refusal is silent apart from the state left in Err_.
            Err_.MsgErr()
        End If
        '-------------------------------------------------------------
        Return CanDelete_
        '-------------------------------------------------------------
    End Function

End Class

End Namespace
