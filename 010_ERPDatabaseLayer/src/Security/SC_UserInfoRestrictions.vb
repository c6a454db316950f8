Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common.PublicVariables
Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary


Namespace Security
''' <summary>
''' Stores, removes and reads the rows that link a user record to a fixed restriction, and exposes
''' the table's column names as constants. Insert_ and Delete_ run on the caller's Connection and
''' Transaction, so one of those must be set, through the constructor or the properties, before they
''' are called. The read methods each open their own connection from CnString and close it in
''' Finally. Select_All, IsUnique_UserInfo_ID and Get_RowID read under READ UNCOMMITTED, so they can
''' see rows from transactions not yet committed. No method throws: each failure is caught and
''' recorded in the shared Err_ with message, number and routine name, and the method returns its
''' default of False, an empty table or -1.
''' </summary>
Public Class SC_UserInfoRestrictions


    ''' <summary>
    ''' Joined with a method name to fill ErrRutine, for example
    ''' "ERP_DatabaseLayer.Security.SC_UserInfoRestrictions.Insert_".
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Security.SC_UserInfoRestrictions."
    '
    Public Const TableName_ As String = "SC_UserInfoRestrictions"
    '
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column names in the table, passed to SQL_Builder as column lists and matching the names in
    ''' the hand-written SQL below.
    ''' </summary>
    Public Const SC_UserInfo_ID As String = "SC_UserInfo_ID"
    Public Const SC_Fix_Restriction_ID As String = "SC_Fix_Restriction_ID"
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
    ''' Only Insert_ and Delete_ use these; the read methods open separate connections.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

    Public Property Transaction As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    Public Property Connection As SqlConnection
        Get
            Return Connection_
        End Get
        Set(value As SqlConnection)
            Connection_ = value
        End Set
    End Property


    Public Sub New(_Transaction As SqlTransaction, _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub


    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing, so they must be assigned before Insert_ or
    ''' Delete_ runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes only the user, the restriction and the insert audit columns, so UpdatedBy, the update
    ''' dates, RowUpdateVersion and the other columns get whatever the table supplies. Returns True
    ''' as soon as ExecuteNonQuery completes, without checking the number of rows affected.
    ''' </summary>
    Public Function Insert_(SC_Fix_Restriction_ID_ As Long, SC_UserInfo_ID_ As Long) As Boolean
        Dim Out_ As Boolean = False
        Dim Cmd_ As SqlClient.SqlCommand = Nothing

        Try
            ' CInt throws OverflowException if the current user's RowID is outside the Integer
            ' range, and the general Catch records it.
            Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' The column-name array and the value array list the same five columns in the same
            ' order, so a column added to one must be added to the other at the same position.
            Cmd_ = _
                SQL_Builder.Build_Insert_Command( _
                    TableName_, _
                    New Object() {SC_UserInfo_ID, _
                                  SC_Fix_Restriction_ID, _
                                  InsertedBy, _
                                  FDateInsert, _
                                  FTimeInsert}, _
                                                   New Object() {SC_UserInfo_ID_, _
                                                                 SC_Fix_Restriction_ID_, _
                                                                 InsertedBy_, _
                                                                 FDateInsert_, _
                                                                 FTimeInsert_})

            ' If Connection_ is Nothing, ExecuteNonQuery throws InvalidOperationException, which
            ' the general Catch below records.
            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.ExecuteNonQuery()
            Out_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                ' Joins the VB error number and SqlException.ErrorCode with " / ", while the other
                ' methods use "/" with no spaces.
                .ErrNumber = Err.Number & " / " & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Cmd_ is still Nothing if an exception occurs before the builder returns, hence the
            ' check.
            If Cmd_ IsNot Nothing Then Cmd_.Dispose()
        End Try

        Return Out_
    End Function

    ''' <summary>
    ''' Deletes by RowID alone and returns True even when no row matched.
    ''' </summary>
    Public Function Delete_(RowID_ As Long) As Boolean
        Dim Out_ As Boolean = False
        Dim Cmd_ As New SqlClient.SqlCommand
        Try

            Cmd_ = _
                SQL_Builder.Build_Delete_Command(TableName_, _
                                                      New Object() {RowID}, _
                                                      New Object() {RowID_})

            Cmd_.Connection = Connection_
            Cmd_.Transaction = Transaction_
            Cmd_.ExecuteNonQuery()
            Out_ = True

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            ' Cmd_ starts as a new SqlCommand, so it is never Nothing here.
            Cmd_.Dispose()
        End Try
        Return Out_
    End Function

    ''' <summary>
    ''' Returns every column of the row with this RowID, or an empty table when there is no match or
    ''' an error occurs.
    ''' </summary>
    Public Function Select_By_RowID(RowID_ As Long) As DataTable
        Dim Out_ As New DataTable
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Cn_.Open()

            ' The filter text holds the @RowID placeholder, and the next lines bind its value to
            ' it.
            Cmd_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Cmd_.Connection = Cn_
            Cmd_.Parameters.AddWithValue("@RowID", RowID_)

            Da_.SelectCommand = Cmd_
            Da_.Fill(Out_)


        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            ' Open may have failed, so the connection is closed only if it is actually open.
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Out_
    End Function

    ''' <summary>
    ''' The inner query adds display names for the user, the restriction and both audit users, and
    ''' is wrapped as Q. Because of this, Where_ must refer to Q's column names, including the
    ''' aliases such as SC_Fix_Restriction_ID_N, and must begin with AND, since it follows WHERE
    ''' (1=1). For example, Where_ = "AND SC_Fix_Restriction_ID = 5" keeps one restriction, and an
    ''' empty string returns every row for the user.
    ''' </summary>
    Public Function Select_All(SC_UserInfo_ID_ As Long, ByVal Where_ As String) As DataTable
        Dim Out_ As New DataTable
        Dim Da_ As New SqlDataAdapter
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlClient.SqlCommand

        Try
            Dim Sql_ As String = ""

            Sql_ &= "SELECT A.*" & vbCrLf
            Sql_ &= ",UI.RowName AS SC_UserInfo_ID_N" & vbCrLf
            Sql_ &= ",UI.UserLoginName" & vbCrLf
            Sql_ &= ",FR.RowName AS SC_Fix_Restriction_ID_N" & vbCrLf
            Sql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Sql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            Sql_ &= "FROM SC_UserInfoRestrictions A " & vbCrLf
            ' LEFT JOINs keep a link row even when the user or restriction it points to is
            ' missing; the matching _N columns are then NULL.
            Sql_ &= "LEFT JOIN SC_UserInfo UI ON A.SC_UserInfo_ID = UI.RowID" & vbCrLf
            Sql_ &= "LEFT JOIN SC_Fix_Restriction FR ON A.SC_Fix_Restriction_ID = FR.RowID" & vbCrLf
            Sql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Sql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            Sql_ &= "WHERE (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf

            Dim Sql1_ As String = ""
            ' Sent as part of the same batch, so the SELECT reads without waiting on locks and may
            ' return rows that are not yet committed.
            Sql1_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql1_ &= "SELECT * FROM " & vbCrLf
            Sql1_ &= "(" & Sql_ & ")Q" & vbCrLf
            Sql1_ &= "WHERE (1=1) " & vbCrLf
            Sql1_ &= Where_ & vbCrLf
            Sql1_ &= "" & vbCrLf

            Cn_.Open()

            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Sql1_
                ' Only the user ID is a parameter; the text of Where_ goes into the SQL exactly as
                ' given.
                .Parameters.AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
            End With

            Da_.SelectCommand = Cmd_
            Da_.Fill(Out_)

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            Cmd_.Dispose()
            Da_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return Out_
    End Function

    ''' <summary>
    ''' Counts rows with the same user and restriction pair, leaving out the row whose RowID is
    ''' RowID_, and returns True only when that count is zero. For example, if rows 7 and 9 both
    ''' hold user 3 with restriction 5, a check with RowID 7 counts row 9 and returns False. An
    ''' error also returns False, the same result as a duplicate.
    ''' </summary>
    Public Function IsUnique_UserInfo_ID(RowID_ As Long, SC_Fix_Restriction_ID_ As Long, SC_UserInfo_ID_ As Long) As Boolean
        Dim Out_ As Boolean = False
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT COUNT(*) " & vbCrLf
            Sql_ &= "FROM SC_UserInfoRestrictions A" & vbCrLf
            Sql_ &= "WHERE (A.RowID <> @RowID)" & vbCrLf
            Sql_ &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            Sql_ &= "AND (A.SC_Fix_Restriction_ID = @SC_Fix_Restriction_ID)" & vbCrLf
            Sql_ &= "" & vbCrLf

            Cn_.Open()
            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                ' CommandTimeout is measured in seconds.
                .CommandTimeout = 2000
                .CommandText = Sql_
                With .Parameters
                    .AddWithValue("@SC_Fix_Restriction_ID", SC_Fix_Restriction_ID_)
                    .AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                    .AddWithValue("@RowID", RowID_)
                End With

                ' The scalar count is read through GetNumericValue with 0 as its fallback, and
                ' only a value of zero counts as unique.
                If CLng(Validating.GetNumericValue(.ExecuteScalar(), 0)) = 0 Then
                    Out_ = True
                Else
                    Out_ = False
                End If
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_UserInfo_ID"
            End With
        Finally
            Cmd_.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Out_
    End Function
    ''' <summary>
    ''' Returns the RowID of a row holding this user and restriction pair, or -1. With TOP 1 and no
    ''' ORDER BY, which row is returned is not defined when the pair occurs more than once.
    ''' </summary>
    Public Function Get_RowID(SC_Fix_Restriction_ID_ As Long, SC_UserInfo_ID_ As Long) As Long
        Dim Out_ As Long = -1
        Dim Cn_ As New SqlConnection(CnString)
        Dim Cmd_ As New SqlCommand

        Try
            Dim Sql_ As String = ""
            Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ &= "SELECT TOP 1 A.RowID " & vbCrLf
            Sql_ &= "FROM SC_UserInfoRestrictions A" & vbCrLf
            Sql_ &= "WHERE (1 = 1)" & vbCrLf
            Sql_ &= "AND (A.SC_UserInfo_ID = @SC_UserInfo_ID)" & vbCrLf
            Sql_ &= "AND (A.SC_Fix_Restriction_ID = @SC_Fix_Restriction_ID)" & vbCrLf
            Sql_ &= "" & vbCrLf

            Cn_.Open()
            With Cmd_
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandTimeout = 2000
                .CommandText = Sql_
                With .Parameters
                    .AddWithValue("@SC_Fix_Restriction_ID", SC_Fix_Restriction_ID_)
                    .AddWithValue("@SC_UserInfo_ID", SC_UserInfo_ID_)
                End With

                ' ExecuteScalar returns Nothing when no row matches, and -1 is passed to
                ' GetNumericValue as the fallback for that case.
                Out_ = Validating.GetNumericValue(.ExecuteScalar(), -1)
            End With

        Catch ex As SqlException
            With Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With

        Catch ex As Exception
            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowID"
            End With
        Finally
            Cmd_ = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try
        Return Out_
    End Function

End Class
End Namespace
