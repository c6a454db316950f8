Imports System.Data.SqlClient
Imports ERP_Common


Namespace CRM
''' <summary>
''' Reads and writes rows of the CR_NoteTicketAssociation table, which links a note to a ticket
''' within the current company, with an ordering value and an active flag. Insert_, Update_,
''' Update_SortIndex and Delete_ run on the Connection and Transaction held by the instance, so the
''' caller must set both before calling them. The Select and Get methods each open and close their
''' own connection from PublicVariables.CnString and do not take part in that transaction. No method
''' throws: failures are written into PublicVariables.Err_ and the method returns False, an empty
''' table or its default value. CanEdit and CanDelete check that the row exists and then defer to
''' the linked CR_Note's own rules.
''' </summary>
Public Class CR_NoteTicketAssociation
    ''' <summary>
    ''' Prefix for the ErrRutine text, so each logged error names this class and the method that
    ''' failed.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_NoteTicketAssociation."
    ''' <summary>
    ''' Table name passed to the SQL builder, and used by the other constants below as its column
    ''' names.
    ''' </summary>
    Public Const TableName_ As String = "CR_NoteTicketAssociation"

    'Fields
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Scopes every row to a company; Insert_ fills it from the current company, and the select
    ''' queries filter on it.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
    Public Const CR_Note_ID As String = "CR_Note_ID"
    ''' <summary>
    ''' Decimal ordering value within a ticket; Get_New_SortIndex proposes the next one and the
    ''' select queries sort by it by default.
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    'InsertUpdateInfo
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


#Region "Constructor"
    ''' <summary>
    ''' Used only by the write methods; the selects open their own connection instead.
    ''' </summary>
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
    ''' Constructor for write work: pass the open connection and the transaction the inserts,
    ''' updates and deletes should join.
    ''' </summary>
    Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction_ = _Transaction
        Me.Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction empty, which is enough for the select, Get and Can
    ''' methods; a write method needs both properties set first.
    ''' </summary>
    Sub New()
    End Sub

#End Region

#Region "Insert"
    Public Function Insert_( _
                    ByVal CR_Ticket_ID_ As Long, _
                    ByVal CR_Note_ID_ As Long, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowDesc_ As String, _
                    ByVal UniqueIdentifierValue_ As String _
                    ) As Boolean

        ' Stays False unless ExecuteNonQuery returns without throwing.
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            ' Company and user come from the session-wide PublicVariables at call time, not from
            ' the caller.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Name and Val are parallel arrays: entry i of Name is the column that receives entry
            ' i of Val, so the two must keep the same order and length.
            Dim Name() As Object = {GN_Company_ID, CR_Ticket_ID, CR_Note_ID, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue} 'Name of the Fields
            Dim Val() As Object = {GN_Company_ID_, CR_Ticket_ID_, CR_Note_ID_, SortIndex_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}   'Value of the Fields
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Name, Val)

            ' The command runs on the instance's connection and transaction, so the insert commits
            ' or rolls back with the caller's other work.
            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            cmd.ExecuteNonQuery()

            ' Success means only that no exception occurred; the affected-row count is not checked
            ' here.
            RetVal = True

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                ' Joins the VB error number and the provider's ErrorCode with a slash, so
                ' ErrNumber is a string such as "5/-2146232060".
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            cmd.Dispose()

        End Try
        Return RetVal
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Rewrites the editable columns of one row and stamps the update audit columns; GN_Company_ID,
    ''' ticket and note are left as they are.
    ''' </summary>
    Public Function Update_( _
                    ByVal RowID_ As Long, _
                    ByVal SortIndex_ As Decimal, _
                    ByVal RowDesc_ As String, _
                    ByVal IsActive_ As Boolean _
                    ) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' These two values are a marker prefix followed by SQL expressions, not literal data,
            ' so the server time and an incremented RowUpdateVersion are computed in the database.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim Name() As Object = {IsActive, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion} 'Name of the Fields
            Dim Val() As Object = {IsActive_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}   'Value of the Fields
            ' The builder gets the WHERE text with a @RowID placeholder; the parameter is added to
            ' the returned command below.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Name, Val, "(RowID = @RowID)")

            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            ' Returns True only if a row was changed, so an unknown RowID gives False without any
            ' entry in Err_.
            If cmd.ExecuteNonQuery > 0 Then
                RetVal = True
            End If

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With

        Finally
            cmd.Dispose()

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Changes only SortIndex, for example when renumbering a ticket's notes; UpdatedBy, the update
    ''' date and time, and RowUpdateVersion stay untouched.
    ''' </summary>
    Public Function Update_SortIndex( _
                    ByVal RowID_ As Long, _
                    ByVal SortIndex_ As Decimal _
                    ) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Name() As Object = {SortIndex} 'Name of the Fields
            Dim Val() As Object = {SortIndex_}   'Value of the Fields
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Name, Val, "(RowID = @RowID)")

            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            If cmd.ExecuteNonQuery > 0 Then
                RetVal = True
            End If

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_SortIndex"
            End With

        Finally
            cmd.Dispose()

        End Try
        Return RetVal
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes the row whose RowID matches, on the instance's connection and transaction.
    ''' </summary>
    Public Function Delete_( _
                    ByVal RowID_ As Long _
                    ) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Name() As Object = {RowID} 'Name of the Fields
            Dim Val() As Object = {RowID_}   'Value of the Fields
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, Name, Val)
            cmd.Connection = Me.Connection
            cmd.Transaction = Me.Transaction
            ' False when no row matched, as in Update_.
            If cmd.ExecuteNonQuery > 0 Then
                RetVal = True
            End If

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            cmd.Dispose()

        End Try
        Return RetVal
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' Reads one row on a fresh connection, so it does not see rows written in an uncommitted
    ''' caller transaction, and it does not filter by company.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DT As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim where As String
        Try
            cn.Open()
            where = "RowID = @RowID"
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, where)
            cmd.Connection = cn
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            da.SelectCommand = cmd
            da.Fill(DT)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With

        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        ' If the fill never ran, for example because the open failed, the DataSet holds no table,
        ' and an empty DataTable is returned; callers can then tell an error from a missing row
        ' only through Err_.
        If DT.Tables.Count = 0 Then Return New DataTable
        Return DT.Tables(0)
    End Function

    ''' <summary>
    ''' Lists the note links of one ticket in the current company, with the note text, an
    ''' active-comment count and the names of the inserting and updating users.
    ''' </summary>
    Public Function Select_All( _
                    ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                    ByVal CR_Ticket_ID_ As Long, _
                    ByVal Where_ As String, _
                    ByVal SortFileds_ As String _
                    ) As DataTable

        Dim DT As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim WIsActive As String = ""
            ' Any enum value other than the three handled leaves WIsActive empty, which means no
            ' active filter, the same as All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    WIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    WIsActive = "and (A.IsActive=0)"
            End Select

            Dim Query1 As String = ""
            Query1 &= "SELECT A.*" & vbCrLf

            Query1 &= ",N.Note" & vbCrLf
            ' Counts only the active comment links of the same note, so a note with 3 comment
            ' links of which 1 is inactive shows CountComment = 2.
            Query1 &= ",CountComment = (SELECT COUNT(CNA.RowID) FROM CR_CommentNoteAssociation CNA WHERE (CNA.CR_Note_ID = A.CR_Note_ID) AND (CNA.IsActive = 1))" & vbCrLf

            Query1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            Query1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            Query1 &= "FROM CR_NoteTicketAssociation A " & vbCrLf
            ' LEFT JOIN keeps a link row even when its note or user row is missing; Note and the
            ' user names then come back as NULL.
            Query1 &= "LEFT JOIN CR_Note N ON A.CR_Note_ID = N.RowID" & vbCrLf

            Query1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Query1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' WHERE (1=1) lets every later condition, including WIsActive, be appended with a
            ' leading AND.
            Query1 &= "WHERE (1=1)" & vbCrLf
            Query1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query1 &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf

            Query1 &= WIsActive & vbCrLf


            Dim Qeury2 As String = ""

            ' READ UNCOMMITTED lets this read skip waiting on locks and return rows that other
            ' transactions have not yet committed.
            Qeury2 = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qeury2 &= "SELECT * FROM " & vbCrLf
            ' Wrapping the query as derived table Q lets Where_ and SortFileds_ use the computed
            ' columns such as Note, CountComment and InsertedBy_N, without the A. prefix.
            Qeury2 &= "(" & Query1 & ")Q" & vbCrLf
            Qeury2 &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended verbatim after WHERE (1=1), so it must be empty or begin with AND
            ' or OR, for example "AND (CountComment > 0)".
            Qeury2 &= Where_ & vbCrLf

            ' A blank sort falls back to SortIndex ascending; a Nothing SortFileds_ throws at
            ' Trim, and the general handler records it, giving an empty table.
            If SortFileds_.Trim.Length > 0 Then
                Qeury2 &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Qeury2 &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Qeury2 &= vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Qeury2
            With cmd
                ' The company always comes from the current session, so a caller cannot list
                ' another company's rows through this method.
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(DT)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With

        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        If DT.Tables.Count = 0 Then Return New DataTable
        Return DT.Tables(0)
    End Function

    ''' <summary>
    ''' Same filters as Select_All, but Q holds only RowID and SortIndex, so Where_ and SortFileds_
    ''' may reference only those two columns.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex( _
                    ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                    ByVal CR_Ticket_ID_ As Long, _
                    ByVal Where_ As String, _
                    ByVal SortFileds_ As String _
                    ) As DataTable

        Dim DT As New DataSet
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim WIsActive As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    WIsActive = ""
                Case ERP_Common.Enums.IsActive.Active
                    WIsActive = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.InActive
                    WIsActive = "and (A.IsActive=0)"
            End Select

            Dim Query1 As String = ""
            Query1 &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            Query1 &= "FROM CR_NoteTicketAssociation A " & vbCrLf

            Query1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Query1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Query1 &= "WHERE (1=1)" & vbCrLf
            Query1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query1 &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf

            Query1 &= WIsActive & vbCrLf


            Dim Qeury2 As String = ""

            Qeury2 = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Qeury2 &= "SELECT * FROM " & vbCrLf
            Qeury2 &= "(" & Query1 & ")Q" & vbCrLf
            Qeury2 &= "WHERE (1=1) " & vbCrLf
            Qeury2 &= Where_ & vbCrLf

            ' With no sort given, the rows come back in their current SortIndex order.
            If SortFileds_.Trim.Length > 0 Then
                Qeury2 &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Qeury2 &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            Qeury2 &= vbCrLf

            cn.Open()

            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Qeury2
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            da.SelectCommand = cmd
            da.Fill(DT)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_RowIDs"
            End With

        Finally
            cmd.Dispose()
            da.Dispose()
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        If DT.Tables.Count = 0 Then Return New DataTable
        Return DT.Tables(0)
    End Function

#End Region

#Region "Get_Single_UniqueInfo"
    ''' <summary>
    ''' Proposes the next SortIndex for a ticket as the current maximum plus one, counting active
    ''' and inactive rows of the current company.
    ''' </summary>
    Public Function Get_New_SortIndex( _
                    ByVal CR_Ticket_ID_ As Long _
                    ) As Decimal

        ' Returned unchanged if the query fails, so a failure also yields 1.
        Dim RetVal As Long = 1
        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNULL makes a ticket with no rows give 0 + 1 = 1; a ticket whose highest SortIndex
            ' is 3 gives 4.
            Query &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            Query &= "FROM CR_NoteTicketAssociation A" & vbCrLf
            Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query &= "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf
            Query &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query

            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
            End With

            ' RetVal is a Long, so the value is turned into a whole number before the Decimal
            ' result is returned; the 1 passed here matches the initial value.
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            End With

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up the ticket a link row belongs to, by RowID alone, with no company filter.
    ''' </summary>
    Public Function Get_CR_Ticket_ID( _
                    ByVal RowID_ As Long _
                    ) As Long


        ' -1 is the result both when no row matches and when the query fails.
        Dim RetVal As Long = -1

        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_Ticket_ID " & vbCrLf
            Query &= "FROM CR_NoteTicketAssociation A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            ' CommandTimeout is in seconds, so this lookup may wait up to 2000 seconds.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"
            End With

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up the note a link row points to; CanEdit and CanDelete use it to apply the note's own
    ''' rules.
    ''' </summary>
    Public Function Get_CR_Note_ID( _
                    ByVal RowID_ As Long _
                    ) As Long


        ' -1 is returned for a missing row or a failed query.
        Dim RetVal As Long = -1

        Dim cn As New SqlClient.SqlConnection(PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_Note_ID " & vbCrLf
            Query &= "FROM CR_NoteTicketAssociation A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cn.Open()
            cmd.Connection = cn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query

            cmd.Parameters.AddWithValue("@RowID", RowID_)

            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)

        Catch ex As SqlException
            With PublicVariables.Err_
                .ErrDesc = ex.Message
                .ErrNumber = Err.Number & "/" & ex.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"
            End With

        Catch ex As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_CR_Note_ID"
            End With

        Finally
            cmd = Nothing
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try
        Return RetVal
    End Function
#End Region

#Region "CanEdit_CanDelete"
    ''' <summary>
    ''' Decides whether a link row may be edited: it must exist, and its note must pass
    ''' CR_Note.CanEdit.
    ''' </summary>
    Public Function CanEdit( _
                    ByVal RowID_ As Long, _
                    ByVal IsShowErrMsg_ As Boolean _
                    ) As Boolean

        Dim RetVal As Boolean = False

        ' Clears any earlier error first, so the message shown at L_Exit comes from this check
        ' only.
        PublicVariables.Err_.ClearErr()

        ' A failed select also returns an empty table, so a database error is reported here as a
        ' missing record, replacing the error description.
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo L_Exit
        End If

        Dim CR_Note_ID_ As Long = Me.Get_CR_Note_ID(RowID_)

        Dim obj_CR_Note As New ERP_DatabaseLayer.CRM.CR_Note
        ' IsShowErrMsg is False for the note check, so any message it leaves in Err_ is shown only
        ' once, at L_Exit below.
        If obj_CR_Note.CanEdit(CR_Note_ID_, False) Then
        Else
            GoTo L_Exit
        End If

        RetVal = True
L_Exit:
        ' The message is shown only on refusal and only when the caller asks; Err_ keeps the
        ' reason either way for the caller to read.
        If RetVal = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Same steps as CanEdit, but the note must pass CR_Note.CanDelete, and the not-found text
    ''' speaks of deletion.
    ''' </summary>
    Public Function CanDelete( _
                    ByVal RowID_ As Long, _
                    ByVal IsShowErrMsg_ As Boolean _
                    ) As Boolean

        Dim RetVal As Boolean = False

        PublicVariables.Err_.ClearErr()

        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo L_Exit
        End If

        Dim CR_Note_ID_ As Long = Me.Get_CR_Note_ID(RowID_)

        Dim obj_CR_Note As New ERP_DatabaseLayer.CRM.CR_Note
        If obj_CR_Note.CanDelete(CR_Note_ID_, False) Then
        Else
            GoTo L_Exit
        End If

        RetVal = True
L_Exit:
        ' Shows the reason left in Err_ by the missing-row check or by CR_Note.CanDelete, when the
        ' caller asks for it.
        If RetVal = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Return RetVal
    End Function
#End Region

End Class

End Namespace
