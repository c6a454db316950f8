Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.Common

Namespace CRM
''' <summary>
''' Data access for the CR_Team table. Insert_, Update_, Update_SortIndex and Delete_ run on the
''' Connection and Transaction held by the instance and return a Boolean. The read and check methods
''' each open a short-lived connection from PublicVariables.CnString, so they run outside that
''' transaction. Every method catches its own exceptions and records them in PublicVariables.Err_
''' instead of throwing, so callers learn of a failure from a False or empty result and then read
''' Err_.
''' </summary>
Public Class CR_Team
#Region " >>> DECLARE CLASSES & CONST & VARIABLE"

    '::::::::::::::::::::::::::::::::::::::::
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Team."
    '::::::::::::::::::::::::::::::::::::::::

#End Region

#Region " <<<<< Table & Fields "

    ''' <summary>
    ''' Table that will be usefull to work with it when we want to select , delete or update... data'a.
    ''' </summary>
    Public Const TableName_ As String = "CR_Team"

    ''' <summary>
    ''' RowID (long) Enum Field for [CR_Team]
    ''' </summary>
    Public Const RowID As String = "RowID"

    ''' <summary>
    ''' GN_Company_ID (long) Enum Field for [CR_Team]
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"

    ''' <summary>
    ''' RowName (nvarchar(250)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const RowName As String = "RowName"

    ''' <summary>
    ''' RowNameEn (nvarchar(250)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const RowNameEn As String = "RowNameEn"

    ''' <summary>
    ''' SortIndex (int) Enum Field for [CR_Team]
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"

    ''' <summary>
    ''' IsActive (bit) Enum Field for [CR_Team]
    ''' </summary>
    Public Const IsActive As String = "IsActive"

    ''' <summary>
    ''' RowDesc (nvarchar(300)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' InsertedBy (nvarchar(50)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"

    ''' <summary>
    ''' UpdatedBy (nvarchar(50)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const UpdatedBy As String = "UpdatedBy"

    ''' <summary>
    ''' FDateInsert (char(10)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"

    ''' <summary>
    ''' FDateUpdate (char(10)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const FDateUpdate As String = "FDateUpdate"

    ''' <summary>
    ''' FTimeInsert (char(8)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const FTimeInsert As String = "FTimeInsert"

    ''' <summary>
    ''' FTimeUpdate (char(8)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const FTimeUpdate As String = "FTimeUpdate"

    ''' <summary>
    ''' InsertServerDateTime (datetime) Enum Field for [CR_Team]
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"

    ''' <summary>
    ''' UpdateServerDateTime (datetime) Enum Field for [CR_Team]
    ''' </summary>
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"

    ''' <summary>
    ''' RowUpdateVersion (int) Enum Field for [CR_Team]
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"

    ''' <summary>
    ''' UniqueIdentifierValue (nvarchar(100)) Enum Field for [CR_Team]
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region " ::::: Public Members & Properties :::::"
    ''' <summary>
    ''' Attached to every write command just before it executes. It is Nothing under the
    ''' parameterless constructor, in which case a write runs with no transaction if a connection
    ''' has been set.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' The connection every write command runs on. Write methods never open or close it, so it must
    ''' already be open when they are called. When Transaction_ is also set, it must be the
    ''' connection that transaction belongs to, or ADO.NET rejects the command.
    ''' </summary>
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Can be reassigned between calls, so one instance can issue several writes inside one
    ''' transaction and later be pointed at another.
    ''' </summary>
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
#End Region

#Region " <<<<<<<<< New "
    ''' <summary>
    ''' Usual setup for writes: pass the caller's open connection and its transaction so that
    ''' several writes commit or roll back together. The caller keeps ownership of both and must
    ''' commit or roll back and then close them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Enough for the read and check methods, which build their own connection. Write methods on
    ''' such an instance fail, and the failure is caught and reported as False, until Connection is
    ''' set.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region " <<<<< Insert_ >>>>> "
    ''' <summary>
    ''' Inserts one row for the current company and user. RowID is not supplied, and IsActive,
    ''' UpdatedBy and the server-time columns are left out of the column list. Returns True only
    ''' after ExecuteNonQuery completes; any exception leaves it False and fills
    ''' PublicVariables.Err_. Get_New_SortIndex gives the next free value for SortIndex_.
    ''' </summary>
    Public Function Insert_(ByVal RowName_ As String, _
                            ByVal RowNameEn_ As String, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Set first so that every exception path returns False.
        Insert_ = False

        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            ' Read from process-wide state at call time, so the row's company and inserting user
            ' are whoever is current in PublicVariables, never a parameter.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            ' Insert date and time are stored as text produced by these helpers, not taken from
            ' the database server's clock.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()

            ' Column names and values are two arrays matched by position. Adding a column means
            ' adding its constant and its value at the same index in both arrays, or values land
            ' in the wrong columns.
            Dim Fields_ = New Object() {GN_Company_ID, _
                                        RowName, _
                                        RowNameEn, _
                                        SortIndex, _
                                        RowDesc, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert, _
                                        UniqueIdentifierValue}

            Dim Values_ = New Object() {GN_Company_ID_, _
                                        RowName_, _
                                        RowNameEn_, _
                                        SortIndex_, _
                                        RowDesc_, _
                                        InsertedBy_, _
                                        FDateInsert_, _
                                        FTimeInsert_, _
                                        UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created above. Connection
            ' and Transaction are attached afterwards because the builder is given only the table,
            ' columns and values.
            SqlComm_ = Build_Insert_Command(TableName_, Fields_, Values_)
            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            SqlComm_.ExecuteNonQuery()

            Insert_ = True

        Catch sqlerror_ As SqlException
            ' SQL errors record the server message and the VB Err number joined by a slash to the
            ' SqlException error code. The routine name takes the class prefix, e.g.
            ' "ERP_DatabaseLayer.CRM.CR_Team.Insert_".
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Insert_"
            End With

        Catch ex As Exception
            ' Any other exception, such as running the command with no connection set, is reported
            ' through the VB Err object.
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Insert_"
            End With
        Finally
            ' Runs on success and failure alike and disposes whatever command SqlComm_ refers to
            ' at that point.
            SqlComm_.Dispose()
        End Try
    End Function
#End Region

#Region " <<<<< Update_ >>>>> "
    ''' <summary>
    ''' Rewrites the editable columns of one row, matched by RowID alone with no company check. It
    ''' also stamps the current user, the date and time strings, the server time and the row
    ''' version. Returns True once ExecuteNonQuery completes, even when RowID_ matches no row,
    ''' because the affected-row count is not read.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal RowName_ As String, _
                            ByVal RowNameEn_ As String, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Update_ = False

        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()

            ' Unlike the other values, these two hold SQL expression text marked with the
            ' <<Sql_Keyword>> prefix rather than data. GETDATE() is the server clock, and
            ' (RowUpdateVersion + 1) is based on the row's current version.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> " + "GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> " + "(RowUpdateVersion + 1) "

            ' Same positional pairing as in Insert_. IsActive is first here, so its value must
            ' stay first in Values_ too.
            Dim Fields_ = New Object() {IsActive, _
                                        RowName, _
                                        RowNameEn, _
                                        SortIndex, _
                                        RowDesc, _
                                        UpdatedBy, _
                                        FDateUpdate, _
                                        FTimeUpdate, _
                                        UpdateServerDateTime, _
                                        RowUpdateVersion}

            Dim Values_ = New Object() {IsActive_, _
                                        RowName_, _
                                        RowNameEn_, _
                                        SortIndex_, _
                                        RowDesc_, _
                                        UpdatedBy_, _
                                        FDateUpdate_, _
                                        FTimeUpdate_, _
                                        UpdateServerDateTime_, _
                                        RowUpdateVersion_}


            ' The WHERE text uses the RowID constant twice, giving "(RowID = @RowID)". The
            ' parameter it names is added to the command below, after the builder returns.
            SqlComm_ = Build_Update_Command(TableName_, Fields_, Values_, _
                                                   "(" + RowID + " = @" + RowID + ")")

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            ' Must be added before ExecuteNonQuery, or the server rejects the statement for an
            ' undeclared @RowID.
            SqlComm_.Parameters.AddWithValue("@" + RowID, RowID_)
            SqlComm_.ExecuteNonQuery()

            Update_ = True

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Update_"
            End With
        Finally
            SqlComm_.Dispose()
        End Try
    End Function
#End Region

#Region " <<<<< Update_SortIndex >>>>> "
    ''' <summary>
    ''' Changes only the SortIndex of one row. Unlike Update_, it leaves UpdatedBy, the update date
    ''' and time, and RowUpdateVersion untouched, so reordering leaves no trace in those columns.
    ''' Each row returned by Select_RowIDsFor_RenumberSortIndex carries the RowID and current
    ''' SortIndex this call needs.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean

        Update_SortIndex = False

        Dim SqlComm_ As New SqlClient.SqlCommand

        Try
            Dim Fields_ = New Object() {SortIndex}
            Dim Values_ = New Object() {SortIndex_}

            SqlComm_ = Build_Update_Command(TableName_, Fields_, Values_, _
                                                   "(" + RowID + " = @" + RowID + ")")

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            SqlComm_.Parameters.AddWithValue("@" + RowID, RowID_)
            SqlComm_.ExecuteNonQuery()

            Update_SortIndex = True

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Update_SortIndex"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Update_SortIndex"
            End With
        Finally
            SqlComm_.Dispose()
        End Try
    End Function
#End Region

#Region " <<<<< Delete_ >>>>> "
    ''' <summary>
    ''' Removes one row by RowID, with no company check. The RowID column and value go to the
    ''' builder as its match, and no separate parameter is added here. Returns True even when no row
    ''' was deleted; CanDelete can confirm the row exists first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False

        Dim SqlComm_ As New SqlClient.SqlCommand

        Try

            Dim Fields_ = New Object() {RowID}
            Dim Values_ = New Object() {RowID_}


            SqlComm_ = Build_Delete_Command(TableName_, Fields_, Values_)

            SqlComm_.Connection = Connection_
            SqlComm_.Transaction = Transaction_
            SqlComm_.ExecuteNonQuery()

            Delete_ = True

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Delete_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Delete_"
            End With

        Finally
            SqlComm_.Dispose()
        End Try
    End Function
#End Region

#Region " <<<<< Select_By_RowID >>>>> "
    ''' <summary>
    ''' Reads one row by RowID on its own connection, outside any transaction held by the instance,
    ''' and without a company filter. On any failure the DataSet has no table and an empty DataTable
    ''' is returned. A caller therefore sees zero rows both when the row is missing and when the
    ''' query failed; Err_ tells the two apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Cn.Open()
            ' The builder's result replaces the blank command created above. Its filter text is
            ' "RowID = @RowID", which the parameter added next satisfies.
            Cm = Build_SelectAll_Command(TableName_, RowID + " = @" + RowID)

            Cm.Connection = Cn
            Cm.Parameters.AddWithValue("@" + RowID, RowID_)

            da.SelectCommand = Cm
            ' Fill finds the connection already open, leaves it open, and the Finally block closes
            ' it.
            da.Fill(ds)

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Select_By_RowID"
            End With

        Finally
            Cm.Dispose()
            da.Dispose()
            ' Closes only if Open succeeded, so a failed Open does not cause a second exception
            ' inside Finally.
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        ' When Fill never ran, Tables is empty. Returning a new DataTable keeps callers from
        ' indexing a table that does not exist.
        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function
#End Region

#Region " <<<<< Select_All >>>>> "
    ''' <remarks>For LookUp Use Where_ = " IsActive = 1 " and SortFileds_ = " SortIndex ASC" </remarks>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable

        ' Lists the current company's rows together with the names of the inserting and updating
        ' users, using a two-level query. The inner SELECT fixes the company and active status.
        ' The outer one wraps it as Q and applies the caller's Where_ and SortFileds_, so those
        ' may name any column of A plus InsertedBy_N and UpdatedBy_N.
        Dim ds As New DataSet
        Dim da As New SqlDataAdapter

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try

            '----------------
            Dim strWhere_1 As String = ""
            ' Any enum value other than these three leaves strWhere_1 empty, which behaves like
            ' showing all rows.
            Select Case IsActive_
                Case Enums.IsActive.Show_All_IsActive_And_UnActive
                    strWhere_1 = ""
                Case Enums.IsActive.Show_Only_IsActive_Records
                    strWhere_1 = "and (A.IsActive=1)"
                Case Enums.IsActive.Show_Only_UnActive_Records
                    strWhere_1 = "and (A.IsActive=0)"
            End Select
            '----------------
            Dim Str_Select_All_Rows As String = ""
            Str_Select_All_Rows += "SELECT A.*" & ControlChars.CrLf
            Str_Select_All_Rows += ",U1.RowName AS InsertedBy_N" + ControlChars.CrLf
            Str_Select_All_Rows += ",U2.RowName AS UpdatedBy_N" + ControlChars.CrLf
            Str_Select_All_Rows += "FROM CR_Team A " + ControlChars.CrLf
            ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no match in SC_UserInfo; the
            ' name columns are then NULL.
            Str_Select_All_Rows += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.CrLf
            Str_Select_All_Rows += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.CrLf
            Str_Select_All_Rows += "WHERE (1=1)" + ControlChars.CrLf
            Str_Select_All_Rows += "AND (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.CrLf
            Str_Select_All_Rows += strWhere_1 & ControlChars.CrLf
            '----------------
            Dim strSelect_ As String = ""
            ' The leading SET makes this batch read at READ UNCOMMITTED on the new connection, so
            ' rows written by other open transactions can appear in the result.
            strSelect_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.CrLf
            strSelect_ += "SELECT * FROM " + ControlChars.CrLf
            strSelect_ += "(" + Str_Select_All_Rows + ")Q" & ControlChars.CrLf
            strSelect_ += "WHERE (1=1) " + ControlChars.CrLf
            ' Appended directly after WHERE (1=1) as raw text, so Where_ must be empty or start
            ' with AND. For example, " AND IsActive = 1 " gives "WHERE (1=1) AND IsActive = 1".
            strSelect_ += Where_ & ControlChars.CrLf

            ' An empty or whitespace-only SortFileds_ falls back to SortIndex ascending. Passing
            ' Nothing makes Trim throw, which the generic Catch turns into an empty table.
            If SortFileds_.Trim.Length > 0 Then
                strSelect_ += "ORDER BY " & SortFileds_ & ControlChars.CrLf
            Else
                strSelect_ += "ORDER BY SortIndex ASC" & ControlChars.CrLf
            End If
            strSelect_ += ControlChars.CrLf

            '----------------
            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strSelect_
            ' Only the company filter is a parameter; Where_ and SortFileds_ are pasted into the
            ' command text as given.
            Cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = Cm
            da.Fill(ds)

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Select_All"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Select_All"
            End With
        Finally
            Cm.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function

#Region " <<<<< Select_RowIDsFor_RenumberSortIndex >>>>> "
    ''' <summary>
    ''' Same query shape as Select_All, but the inner SELECT returns only RowID and SortIndex. The
    ''' outer Where_ and SortFileds_ can therefore use only those two columns, so a filter that
    ''' works for Select_All, such as one on IsActive or InsertedBy_N, fails here. The active-status
    ''' choice still applies because it sits in the inner query.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, _
                                                       ByVal Where_ As String, _
                                                       ByVal SortFileds_ As String) As DataTable

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try

            '----------------
            Dim strWhere_1 As String = ""
            Select Case IsActive_
                Case Enums.IsActive.Show_All_IsActive_And_UnActive
                    strWhere_1 = ""
                Case Enums.IsActive.Show_Only_IsActive_Records
                    strWhere_1 = "and (A.IsActive=1)"
                Case Enums.IsActive.Show_Only_UnActive_Records
                    strWhere_1 = "and (A.IsActive=0)"
            End Select
            '----------------
            Dim Str_Select_All_Rows As String = ""
            Str_Select_All_Rows += "SELECT A.RowID, A.SortIndex " & ControlChars.CrLf
            Str_Select_All_Rows += "FROM CR_Team A " + ControlChars.CrLf
            Str_Select_All_Rows += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" + ControlChars.CrLf
            Str_Select_All_Rows += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" + ControlChars.CrLf
            Str_Select_All_Rows += "WHERE (1=1)" + ControlChars.CrLf
            Str_Select_All_Rows += "AND (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.CrLf
            Str_Select_All_Rows += strWhere_1 & ControlChars.CrLf
            '----------------
            Dim strSelect_ As String = ""
            strSelect_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.CrLf
            strSelect_ += "SELECT * FROM " + ControlChars.CrLf
            strSelect_ += "(" + Str_Select_All_Rows + ")Q" & ControlChars.CrLf
            strSelect_ += "WHERE (1=1) " + ControlChars.CrLf
            strSelect_ += Where_ & ControlChars.CrLf

            If SortFileds_.Trim.Length > 0 Then
                strSelect_ += "ORDER BY " & SortFileds_ & ControlChars.CrLf
            Else
                strSelect_ += "ORDER BY SortIndex ASC" & ControlChars.CrLf
            End If
            strSelect_ += ControlChars.CrLf

            '----------------
            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strSelect_
            Cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

            da.SelectCommand = Cm
            da.Fill(ds)

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                ' Errors from this method are recorded under the routine name "Select_RowIDs"
                ' rather than the method's full name.
                .ErrRutine = ClassFullName_ + "Select_RowIDs"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Select_RowIDs"
            End With
        Finally
            Cm.Dispose()
            da.Dispose()
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try

        If ds.Tables.Count = 0 Then Return New DataTable
        Return ds.Tables(0)
    End Function


#End Region

#End Region

#Region " <<<<< Get_New_SortIndex >>>>> "
    ''' <summary>
    ''' Returns one more than the largest SortIndex in the current company. Indexes 1, 2 and 5 give
    ''' 6, and a company with no rows gives 1 through ISNULL(MAX, 0) + 1.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        ' Starts at 1, so a failed query still returns 1.
        Dim Result_Count As Long = 1

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand

        Try
            Dim strSelect_ As String = ""
            strSelect_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.CrLf
            strSelect_ += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" + ControlChars.CrLf
            strSelect_ += "FROM CR_Team A" + ControlChars.CrLf
            strSelect_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.CrLf
            strSelect_ += ControlChars.CrLf

            Cn.Open()
            Cm.Connection = Cn
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strSelect_
            Cm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
            ' The scalar goes through GetNumericValue with 1 as its second argument and is
            ' converted to Long. It is then returned as Decimal to match the SortIndex_ parameters
            ' of Insert_ and Update_SortIndex.
            Result_Count = CType(GetNumericValue(Cm.ExecuteScalar, 1), Long)
        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "Get_New_SortIndex"
            End With
        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "Get_New_SortIndex"
            End With
        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then Cn.Close()
        End Try
        Return CDec(Result_Count)
    End Function
#End Region

#Region "Is RowName Unique?"
    ''' <summary>
    ''' Returns True when no other row of the current company has a RowName equal to RowName_ or to
    ''' its GetFarsi or GetArabic form. The row RowID_ is excluded so a record being edited does not
    ''' clash with itself; for a new record, a RowID_ that matches no row makes every row count.
    ''' Starts False, so a failed query reads as not unique.
    ''' </summary>
    Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
        IsUnique_RowName = False
        Dim Result_Count_ As Long

        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim Cm As New SqlClient.SqlCommand
        Try

            Dim strSelect_ As String = ""
            strSelect_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " + ControlChars.CrLf
            strSelect_ += "SELECT COUNT(*) " + ControlChars.CrLf
            strSelect_ += "FROM CR_Team A" + ControlChars.CrLf
            strSelect_ += "WHERE (A.GN_Company_ID = @GN_Company_ID)" + ControlChars.CrLf
            ' Parentheses group the three name tests so that the company and RowID conditions
            ' apply to all of them.
            strSelect_ += "AND ((A.RowName = @RowName)" + ControlChars.CrLf
            strSelect_ += "OR (A.RowName = @RowName_Farsi)" + ControlChars.CrLf
            strSelect_ += "OR (A.RowName = @RowName_Arabic))" + ControlChars.CrLf
            strSelect_ += "AND (A.RowID <> @RowID)" + ControlChars.CrLf
            strSelect_ += ControlChars.CrLf

            Cn.Open()
            Cm.Connection = Cn
            ' Measured in seconds, so 2000 is over 33 minutes, far above SqlCommand's 30-second
            ' default.
            Cm.CommandTimeout = 2000
            Cm.CommandType = CommandType.Text
            Cm.CommandText = strSelect_
            With Cm
                .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With

            ' Any count above zero, such as one other row with the same name, makes the name not
            ' unique.
            Result_Count_ = CType(GetNumericValue(Cm.ExecuteScalar, 0), Long)

            If Result_Count_ = 0 Then
                IsUnique_RowName = True
            Else
                IsUnique_RowName = False
            End If

        Catch sqlerror_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = sqlerror_.Message
                .ErrNumber = Err.Number.ToString + "/" + sqlerror_.ErrorCode.ToString
                .ErrRutine = ClassFullName_ + "IsUnique_RowName"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number.ToString
                .ErrRutine = ClassFullName_ + "IsUnique_RowName"
            End With

        Finally
            Cm = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

    End Function
#End Region

#Region " <<<<< CanEdit >>>>> "
    ''' <summary>
    ''' Checks only that the row exists, via Select_By_RowID; it does not look at company, active
    ''' status or version. Err_ is cleared first, so after a False result it holds this method's
    ''' fixed message. If the lookup itself failed, ErrNumber and ErrRutine keep the SQL failure
    ''' while ErrDesc is replaced by that message.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim SearchResultCount As Integer

        CanEdit = False
        PublicVariables.Err_.ClearErr()

        SearchResultCount = Select_By_RowID(RowID_).Rows.Count
        ' Zero rows covers both a missing row and a failed lookup.
        If SearchResultCount = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            CanEdit = True
        End If

        ' The message is shown only when the check fails and the caller asked for it; otherwise
        ' the caller reads Err_ itself.
        If CanEdit = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function
#End Region

#Region " <<<<< CanDelete >>>>> "
    ''' <summary>
    ''' Same existence check as CanEdit, with its own fixed message. It checks nothing else, such as
    ''' rows elsewhere that refer to this one.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim SearchResultCount As Integer

        CanDelete = False
        PublicVariables.Err_.ClearErr()

        SearchResultCount = Select_By_RowID(RowID_).Rows.Count
        If SearchResultCount = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            CanDelete = True
        End If

        If CanDelete = False And IsShowErrMsg_ = True Then
            PublicVariables.Err_.MsgErr()
        End If
    End Function


#End Region


End Class
End Namespace
