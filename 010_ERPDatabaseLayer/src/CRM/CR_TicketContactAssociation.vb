Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports System.Data
Imports WelmeviaLibrary.WelmeviaValidation
Imports ERP_Common
Imports WelmeviaLibrary.Common.Common

Namespace CRM
''' <summary>
''' Reads and writes rows of CR_TicketContactAssociation, each of which links one contact to one
''' ticket for the current company and carries two sort positions and audit stamps. Writes run
''' through SQL_Builder commands on the caller-supplied Connection_ and Transaction_, so they join
''' whatever transaction the caller has open; reads open their own connection from
''' PublicVariables.CnString under READ UNCOMMITTED. Most methods record failures in the shared Err_
''' object; writes and scalar lookups then return False or a sentinel, while the list queries
''' rethrow. CanEdit and CanDelete first confirm the row exists, then defer to the matching
''' CR_Ticket check for the linked ticket.
''' </summary>
Public Class CR_TicketContactAssociation
    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a logged routine reads as this class's full name followed by
    ''' the method name.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketContactAssociation."

    ''' <summary>
    ''' Used in FROM clauses and builder calls, and as the name of the empty DataTable that
    ''' Select_By_RowID returns when nothing could be loaded.
    ''' </summary>
    Public Const TableName_ As String = "CR_TicketContactAssociation"

    ''' <summary>
    ''' These constants serve both as SQL column identifiers and, prefixed with "@", as parameter
    ''' names, so renaming one changes the command text and its parameter together.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Contact_ID As String = "CR_Contact_ID"
    Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
    ''' <summary>
    ''' SortIndex orders the associations of one contact (Get_New_SortIndex scopes by
    ''' CR_Contact_ID), while SortIndex_2 orders those of one ticket (Get_New_SortIndex_2 scopes by
    ''' CR_Ticket_ID).
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    Public Const SortIndex_2 As String = "SortIndex_2"
    Public Const IsActive As String = "IsActive"

    ''' <summary>
    ''' Audit columns: Insert_ fills the insert stamps, Update_ and Update_2_ fill the update
    ''' stamps, and the sort-only updates touch none of them.
    ''' </summary>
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

    ''' <summary>
    ''' Written only by Insert_; no update method changes it.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"


    ''' <summary>
    ''' Used only by the write methods. Each select opens its own connection and never uses these
    ''' two fields.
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
    ''' Use this constructor when the writes must join an existing connection and transaction; the
    ''' transaction has to belong to that connection, or SqlClient rejects the command.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection_ and Transaction_ as Nothing. Set Connection before calling any write
    ''' method; otherwise ExecuteNonQuery throws, the Catch stores the error, and the method returns
    ''' False.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds one link between a contact and a ticket. It returns True once ExecuteNonQuery
    ''' completes; on any exception it fills Err_ and returns False without rethrowing, so callers
    ''' must test the result.
    ''' </summary>
    Public Function Insert_ _
            ( _
            ByVal CR_Contact_ID_ As Long, _
            ByVal CR_Ticket_ID_ As Long, _
            ByVal SortIndex_ As Decimal, _
            ByVal SortIndex_2_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal UniqueIdentifierValue_ As String _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            ' InsertedBy_ takes the current company's RowID and UpdatedBy_ the current user's
            ' RowID. The value array below pairs them by position with GN_Company_ID and
            ' InsertedBy respectively.
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            ' Insert and update dates are stored as formatted strings (strFarsiDate and
            ' MyFormatTime) rather than as date types.
            Dim FDate_ As String = strFarsiDate
            Dim FTime_ As String = MyFormatTime()

            ' The column array and value array are matched index by index, so adding a column
            ' means adding its value at the same position. IsActive, RowUpdateVersion and the
            ' server date columns are not listed, so the table decides their values on insert.
            Sqlcmd = SQL_Builder.Build_Insert_Command( _
            TableName_, _
            New Object() {GN_Company_ID, CR_Contact_ID, CR_Ticket_ID, SortIndex, SortIndex_2, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
            New Object() {InsertedBy_, CR_Contact_ID_, CR_Ticket_ID_, SortIndex_, SortIndex_2_, RowDesc_, UpdatedBy_, FDate_, FTime_, UniqueIdentifierValue_} _
            )


            ' Binding to Connection_ and Transaction_ makes the insert commit or roll back with
            ' the caller's other work.
            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            ' Errors go into the shared Err_ object and are not rethrown; ErrNumber joins the VB
            ' Err.Number and the SqlException ErrorCode with "/", for example "5/-2146232060".
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on both success and failure, so the command built by SQL_Builder is released
            ' either way.
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Changes the editable fields of one row found by RowID and stamps who changed it and when;
    ''' the contact and ticket IDs stay as they are (Update_2_ can change them).
    ''' </summary>
    Public Function Update_ _
            ( _
            ByVal RowID_ As Long, _
            ByVal SortIndex_ As Decimal, _
            ByVal SortIndex_2_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDate_ As String = strFarsiDate
            Dim FTime_ As String = MyFormatTime()
            ' These two values are SQL text tagged with <<Sql_Keyword>> rather than plain client
            ' values. Their expressions take the server clock and the row's current
            ' RowUpdateVersion plus one, so the version rises by one on each call.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The WHERE text only names @RowID; its value is added below, after the builder has
            ' produced the command.
            Sqlcmd = SQL_Builder.Build_Update_Command( _
            TableName_, _
            New Object() {IsActive, SortIndex, SortIndex_2, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
            New Object() {IsActive_, SortIndex_, SortIndex_2_, RowDesc_, UpdatedBy_, FDate_, FTime_, UpdateServerDateTime_, RowUpdateVersion_}, _
            "(" & RowID & " = @" & RowID & ")" _
            )

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_
            ' The parameter name must match the "@RowID" written into the condition above, since
            ' both are built from the same RowID constant.
            Sqlcmd.Parameters.AddWithValue("@" & RowID, RowID_)

            ' The affected-row count is not checked, so a RowID that matches nothing still yields
            ' True.
            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function


    ''' <summary>
    ''' Same as Update_, but it also rewrites CR_Contact_ID and CR_Ticket_ID, moving the link to
    ''' another pair. SortIndex and SortIndex_2 are written exactly as given and are not recomputed
    ''' for the new contact or ticket.
    ''' </summary>
    Public Function Update_2_ _
            ( _
            ByVal RowID_ As Long, _
            ByVal CR_Contact_ID_ As Long, _
            ByVal CR_Ticket_ID_ As Long, _
            ByVal SortIndex_ As Decimal, _
            ByVal SortIndex_2_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDate_ As String = strFarsiDate
            Dim FTime_ As String = MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Sqlcmd = SQL_Builder.Build_Update_Command( _
            TableName_, _
            New Object() {IsActive, CR_Contact_ID, CR_Ticket_ID, SortIndex, SortIndex_2, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
            New Object() {IsActive_, CR_Contact_ID_, CR_Ticket_ID_, SortIndex_, SortIndex_2_, RowDesc_, UpdatedBy_, FDate_, FTime_, UpdateServerDateTime_, RowUpdateVersion_}, _
            "(" & RowID & " = @" & RowID & ")" _
            )

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_
            Sqlcmd.Parameters.AddWithValue("@" & RowID, RowID_)

            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Sets only SortIndex. The audit stamps and RowUpdateVersion are left as they were, so
    ''' reordering leaves no trace in UpdatedBy or the version.
    ''' </summary>
    Public Function Update_SortIndex( _
            ByVal RowID_ As Long, _
            ByVal SortIndex_ As Decimal _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            Sqlcmd = SQL_Builder.Build_Update_Command( _
            TableName_, _
            New Object() {SortIndex}, _
            New Object() {SortIndex_}, _
            "(" & RowID & " = @" & RowID & ")" _
            )

            ' Runs inside the caller's transaction, so a renumbering loop over several rows can be
            ' committed or rolled back as one unit.
            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_
            Sqlcmd.Parameters.AddWithValue("@" & RowID, RowID_)

            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Finally
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function
    ''' <summary>
    ''' Counterpart of Update_SortIndex for the per-ticket order column SortIndex_2; it likewise
    ''' leaves the audit stamps and version untouched.
    ''' </summary>
    Public Function Update_SortIndex_2( _
            ByVal RowID_ As Long, _
            ByVal SortIndex_2_ As Decimal _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            Sqlcmd = SQL_Builder.Build_Update_Command( _
            TableName_, _
            New Object() {SortIndex_2}, _
            New Object() {SortIndex_2_}, _
            "(" & RowID & " = @" & RowID & ")" _
            )

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_
            Sqlcmd.Parameters.AddWithValue("@" & RowID, RowID_)

            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"

        Finally
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Removes the row physically, not by clearing IsActive. Deactivation is done through Update_
    ''' with IsActive_ = False.
    ''' </summary>
    Public Function Delete_ _
            ( _
            ByVal RowID_ As Long _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Sqlcmd As New SqlCommand

        Try
            ' The key is passed as a column/value pair, so the builder supplies the RowID value
            ' itself and no parameter is added afterwards, unlike in the update methods.
            Sqlcmd = SQL_Builder.Build_Delete_Command( _
            TableName_, _
            New Object() {RowID}, _
            New Object() {RowID_} _
            )

            Sqlcmd.Connection = Connection_
            Sqlcmd.Transaction = Transaction_

            Sqlcmd.ExecuteNonQuery()

            Result_ = True

        Catch ex As SqlException
            Err_.ErrDesc = ex.Message
            Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Sqlcmd.Dispose()
        End Try

        Return Result_

    End Function


    ''' <summary>
    ''' Returns all columns of the row with this RowID, or an empty table. No company filter is
    ''' applied here; CanEdit and CanDelete treat zero rows as "not found".
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        ' A fresh connection from CnString, independent of Connection_, so this read does not see
        ' the caller's transaction except through the database's own visibility rules.
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try
            Cn.Open()

            SqlCmd = SQL_Builder.Build_SelectAll_Command( _
            TableName_, _
            "RowID = @RowID" _
            )

            SqlCmd.Connection = Cn
            SqlCmd.Parameters.AddWithValue("@RowID", RowID_)

            DataAdapter_.SelectCommand = SqlCmd
            ' Fill opens nothing itself here because Cn is already open; the Finally below closes
            ' it only if it is still open.
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            SqlCmd.Dispose()
            DataAdapter_.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        ' When an exception prevented Fill, the DataSet has no tables, so an empty DataTable named
        ' after the table is returned instead of failing on Tables(0).
        If DataSet_.Tables.Count = 0 Then
            Return New DataTable(TableName_)
        End If
        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Lists the tickets linked to one contact, with ticket details, lookup names and an active
    ''' comment count for each. Where_ and SortFileds_ are pasted into the outer query as SQL text:
    ''' Where_ must be empty or begin with AND, and both may use any output column name, such as
    ''' CR_TicketStatusType_ID_N.
    ''' </summary>
    Public Function Select_All _
            ( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal CR_IsTicketClosed_ As Enums.CR_IsTicketClosed, _
            ByVal CR_Contact_ID_ As Long, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String _
            ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim StrIsActive_ As String = ""
            ' An IsActive_ value outside the three cases leaves the fragment empty, which behaves
            ' like All.
            Select Case IsActive_
                Case Enums.IsActive.All
                    StrIsActive_ = ""
                Case Enums.IsActive.OnlyActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=1)"
                Case Enums.IsActive.OnlyInActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=0)"
            End Select

            Dim StrIsTicketClosed_ As String = ""
            ' The filter targets the joined ticket T. Because T is LEFT JOINed, a link whose
            ' ticket row is missing has a NULL IsTicketClosed that matches neither =1 nor =0, so
            ' it appears only when All is chosen.
            Select Case CR_IsTicketClosed_
                Case Enums.CR_IsTicketClosed.All
                    StrIsTicketClosed_ = ""
                Case Enums.CR_IsTicketClosed.OnlyClosed
                    StrIsTicketClosed_ = "and (" & "T" & "." & "IsTicketClosed" & "=1)"
                Case Enums.CR_IsTicketClosed.OnlyNotClosed
                    StrIsTicketClosed_ = "and (" & "T" & "." & "IsTicketClosed" & "=0)"
            End Select

            Dim SQLSelect_ As String
            SQLSelect_ = ""
            ' A.* returns every association column, including SortIndex, which the default ORDER
            ' BY in the outer query relies on.
            SQLSelect_ += "SELECT A.*" & vbCrLf
            SQLSelect_ += ",T.RowCode" & vbCrLf
            SQLSelect_ += ",T.TicketName" & vbCrLf
            SQLSelect_ += ",T.TicketDescribe" & vbCrLf
            SQLSelect_ += ",T.CreateFDate" & vbCrLf
            SQLSelect_ += ",T.CloseFDate" & vbCrLf
            SQLSelect_ += ",T.IsTicketClosed" & vbCrLf
            SQLSelect_ += ",TST.RowName AS CR_TicketStatusType_ID_N" & vbCrLf
            SQLSelect_ += ",TS.RowName AS CR_TicketSource_ID_N" & vbCrLf
            SQLSelect_ += ",UIO.RowName AS SC_UserInfo_ID_TicketOwner_N" & vbCrLf
            SQLSelect_ += ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf
            SQLSelect_ += ",TRT.RowName AS CR_TicketResolutionType_ID_N" & vbCrLf
            SQLSelect_ += ",TCT.RowName AS CR_TicketCategoryType_ID_N" & vbCrLf

            ' A correlated subquery: for each link it counts the active rows in
            ' CR_CommentTicketAssociation for the same ticket, for example 3 active and 1 inactive
            ' comment gives CountComment = 3.
            SQLSelect_ += ",CountComment = " & "(SELECT COUNT(CTA.RowID) FROM CR_CommentTicketAssociation CTA WHERE (CTA.CR_Ticket_ID = A.CR_Ticket_ID) AND (CTA.IsActive = 1))" & vbCrLf

            SQLSelect_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLSelect_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLSelect_ += "FROM CR_TicketContactAssociation A " & vbCrLf
            ' LEFT JOINs keep every association row even when the ticket or a lookup row is
            ' missing; the corresponding name columns then come back as NULL.
            SQLSelect_ += "LEFT JOIN CR_Ticket T ON A.CR_Ticket_ID = T.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_TicketStatusType TST ON T.CR_TicketStatusType_ID = TST.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_TicketSource TS ON T.CR_TicketSource_ID = TS.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo UIO ON T.SC_UserInfo_ID_TicketOwner = UIO.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_Fix_PriorityType FPT ON T.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_TicketResolutionType TRT ON T.CR_TicketResolutionType_ID = TRT.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_TicketCategoryType TCT ON T.CR_TicketCategoryType_ID = TCT.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            '---------------------------- Wheres 
            SQLSelect_ += "WHERE (1=1)" & vbCrLf
            ' Restricts the list to the current company, using CurrentCompanyInfo_.RowID bound
            ' below.
            SQLSelect_ += "AND (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & vbCrLf
            ' Each fragment is either empty or starts with "and", so it can follow the preceding
            ' AND clause directly.
            SQLSelect_ += StrIsTicketClosed_ & vbCrLf
            SQLSelect_ += StrIsActive_ & vbCrLf

            Dim SQL_ As String = ""
            ' READ UNCOMMITTED lets this query read without waiting on other transactions' locks,
            ' at the cost of possibly seeing rows that are later rolled back.
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            ' Wrapping the select as derived table Q lets Where_ and SortFileds_ refer to computed
            ' aliases such as CountComment, which are not usable in the inner WHERE.
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            ' An empty Where_ adds only a blank line, leaving just the (1=1) condition.
            SQL_ += Where_ & vbCrLf
            ' SortFileds_ must not be Nothing: .Trim would throw, and the Catch below would log
            ' the error and rethrow it. An empty or blank value falls back to SortIndex ascending.
            If SortFileds_.Trim.Length > 0 Then
                SQL_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SQL_ += "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            SQL_ += vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                ' Parameter names are built from the same constants as the "@GN_Company_ID" and
                ' "@CR_Contact_ID" placeholders in the text, so both must change together.
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
            End With

            DataAdapter_.SelectCommand = SqlCmd
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            ' Unlike the write and lookup methods, the list queries rethrow after logging to Err_,
            ' so callers receive the exception rather than an empty table.
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Finally
            SqlCmd.Dispose()
            DataAdapter_.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        ' Reached only after a successful Fill, which always leaves one table here, even when it
        ' has no rows.
        Return DataSet_.Tables(0)

    End Function
    ''' <summary>
    ''' Mirror of Select_All seen from the ticket side: it lists the contacts linked to one ticket
    ''' with contact details and lookup names, and orders by SortIndex_2 unless SortFileds_ is
    ''' given. It has no ticket-closed filter.
    ''' </summary>
    Public Function Select_All_2 _
            ( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal CR_Ticket_ID_ As Long, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String _
            ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim StrIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    StrIsActive_ = ""
                Case Enums.IsActive.OnlyActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=1)"
                Case Enums.IsActive.OnlyInActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=0)"
            End Select

            Dim SQLSelect_ As String
            SQLSelect_ = ""
            SQLSelect_ += "SELECT A.*" & vbCrLf
            SQLSelect_ += ",C.RowCode" & vbCrLf
            SQLSelect_ += ",C.RowName" & vbCrLf
            SQLSelect_ += ",FPOC.RowName AS GN_Fix_PersonOrCompany_ID_N" & vbCrLf
            SQLSelect_ += ",UIO.RowName AS SC_UserInfo_ID_ContactOwner_N" & vbCrLf
            SQLSelect_ += ",LCS.RowName AS CR_LifecycleStage_ID_N" & vbCrLf
            SQLSelect_ += ",LS.RowName AS CR_LeadStatus_ID_N" & vbCrLf
            SQLSelect_ += ",OS.RowName AS CR_OriginalSource_ID_N" & vbCrLf
            SQLSelect_ += ",FAT.Caption AS CR_Fix_AttractionType_ID_N" & vbCrLf

            ' Here CountComment counts the active comments of the linked contact in
            ' CR_CommentContactAssociation, not the ticket's comments.
            SQLSelect_ += ",CountComment = " & "(SELECT COUNT(CCA.RowID) FROM CR_CommentContactAssociation CCA WHERE (CCA.CR_Contact_ID = A.CR_Contact_ID) AND (CCA.IsActive = 1))" & vbCrLf

            SQLSelect_ += ",U1.RowName AS InsertedBy_N" & vbCrLf
            SQLSelect_ += ",U2.RowName AS UpdatedBy_N" & vbCrLf
            SQLSelect_ += "FROM CR_TicketContactAssociation A " & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_Contact C ON A.CR_Contact_ID = C.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN GN_Fix_PersonOrCompany FPOC ON C.GN_Fix_PersonOrCompany_ID = FPOC.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo UIO ON C.SC_UserInfo_ID_ContactOwner = UIO.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_LifecycleStage LCS ON C.CR_LifecycleStage_ID = LCS.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_LeadStatus LS ON C.CR_LeadStatus_ID = LS.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_OriginalSource OS ON C.CR_OriginalSource_ID = OS.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN CR_Fix_AttractionType FAT ON C.CR_Fix_AttractionType_ID = FAT.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            '---------------------------- Wheres 
            SQLSelect_ += "WHERE (1=1)" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & CR_Ticket_ID & " = @" & CR_Ticket_ID & ")" & vbCrLf
            SQLSelect_ += StrIsActive_ & vbCrLf

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            SQL_ += Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SQL_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                ' The default order is the per-ticket position SortIndex_2, matching the
                ' CR_Ticket_ID filter above.
                SQL_ += "ORDER BY " & SortIndex_2 & " ASC" & vbCrLf
            End If
            SQL_ += vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Ticket_ID, CR_Ticket_ID_)
            End With

            DataAdapter_.SelectCommand = SqlCmd
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw

        Finally
            SqlCmd.Dispose()
            DataAdapter_.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for one contact's links, in display order. Together with
    ''' Update_SortIndex, this is enough for a caller to rewrite the positions as a fresh sequence.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal CR_Contact_ID_ As Long, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String _
            ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim StrIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    StrIsActive_ = ""
                Case Enums.IsActive.OnlyActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=1)"
                Case Enums.IsActive.OnlyInActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=0)"
            End Select

            Dim SQLSelect_ As String
            SQLSelect_ = ""
            ' Only the two columns are selected, so Where_ and SortFileds_ can refer only to RowID
            ' and SortIndex in the outer query.
            SQLSelect_ += "SELECT A.RowID, A.SortIndex " & vbCrLf
            SQLSelect_ += "FROM CR_TicketContactAssociation A " & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            '---------------------------- Wheres 
            SQLSelect_ += "WHERE (1=1)" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & vbCrLf
            SQLSelect_ += StrIsActive_ & vbCrLf

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            SQL_ += Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SQL_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SQL_ += "ORDER BY " & SortIndex & " ASC" & vbCrLf
            End If
            SQL_ += vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
            End With

            DataAdapter_.SelectCommand = SqlCmd
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw

        Finally
            SqlCmd.Dispose()
            DataAdapter_.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Per-ticket counterpart of Select_RowIDsFor_RenumberSortIndex: it returns RowID and
    ''' SortIndex_2 for one ticket's links, to pair with Update_SortIndex_2.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex_2( _
            ByVal IsActive_ As Enums.IsActive, _
            ByVal CR_Ticket_ID_ As Long, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String _
            ) As DataTable

        Dim DataSet_ As New DataSet
        Dim DataAdapter_ As New SqlDataAdapter
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim StrIsActive_ As String = ""
            Select Case IsActive_
                Case Enums.IsActive.All
                    StrIsActive_ = ""
                Case Enums.IsActive.OnlyActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=1)"
                Case Enums.IsActive.OnlyInActives
                    StrIsActive_ = "and (" & "A" & "." & IsActive & "=0)"
            End Select

            Dim SQLSelect_ As String
            SQLSelect_ = ""
            ' As above, the outer Where_ and SortFileds_ can use only RowID and SortIndex_2.
            SQLSelect_ += "SELECT A.RowID, A.SortIndex_2 " & vbCrLf
            SQLSelect_ += "FROM CR_TicketContactAssociation A " & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SQLSelect_ += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            '---------------------------- Wheres 
            SQLSelect_ += "WHERE (1=1)" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQLSelect_ += "AND (" & "A" & "." & CR_Ticket_ID & " = @" & CR_Ticket_ID & ")" & vbCrLf
            SQLSelect_ += StrIsActive_ & vbCrLf

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT * FROM " & vbCrLf
            SQL_ += "(" & SQLSelect_ & ")Q" & vbCrLf
            SQL_ += "WHERE (1=1) " & vbCrLf
            SQL_ += Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SQL_ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SQL_ += "ORDER BY " & SortIndex_2 & " ASC" & vbCrLf
            End If
            SQL_ += vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Ticket_ID, CR_Ticket_ID_)
            End With

            DataAdapter_.SelectCommand = SqlCmd
            DataAdapter_.Fill(DataSet_)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw

        Finally
            SqlCmd.Dispose()
            DataAdapter_.Dispose()

            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        Return DataSet_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True when no other row of the current company links the same ticket and contact.
    ''' RowID_ excludes the row being edited: with an existing row (ticket 5, contact 9, RowID 12),
    ''' passing RowID 12 counts 0 and gives True, while any other RowID counts 1 and gives False.
    ''' </summary>
    Public Function IsUnique_CR_Ticket_ID _
            ( _
            ByVal CR_Ticket_ID_ As Long, _
            ByVal CR_Contact_ID_ As Long, _
            ByVal RowID_ As Long _
            ) As Boolean

        Dim Result_ As Boolean = False
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT COUNT(*) " & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQL_ += "AND (" & "A" & "." & CR_Ticket_ID & " = @" & CR_Ticket_ID & ")" & vbCrLf
            SQL_ += "AND (" & "A" & "." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & vbCrLf
            ' This exclusion is why an edit of a row does not collide with itself.
            SQL_ += "AND (" & "A" & "." & RowID & " <> @" & RowID & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            ' A timeout of 2000 seconds, far above the SqlCommand default of 30.
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Ticket_ID, CR_Ticket_ID_)
                .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            ' COUNT(*) always returns one value, so the result is True only for a count of 0.
            If Convert.ToInt64(GetNumericValue(SqlCmd.ExecuteScalar, 0)) = 0 Then
                Result_ = True
            Else
                Result_ = False
            End If

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            ' On failure Result_ stays False, so an error reads the same as "not unique".
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Ticket_ID"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Ticket_ID"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result_

    End Function


    ''' <summary>
    ''' Proposes the next per-contact position as the highest SortIndex among that contact's links
    ''' plus one. Existing positions 1, 2 and 5 give 6; no links give ISNULL(NULL,0)+1 = 1. It runs
    ''' on its own connection, outside the caller's transaction.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal

        ' Held as Long although the function returns Decimal, so the proposed position is always a
        ' whole number.
        Dim Result_ As Long = 1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The MAX covers inactive links too, because there is no IsActive filter.
            SQL_ += "SELECT ISNULL(MAX(" & "A" & "." & SortIndex & "),0) + 1" & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQL_ += "AND (" & "A" & "." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
            End With

            ' Convert.ToInt64 rounds a fractional result to the nearest integer (halves go to
            ' even), for example a maximum of 2.5 gives 3.5 and then 4.
            Result_ = Convert.ToInt64(GetNumericValue(SqlCmd.ExecuteScalar, 1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        ' If the query failed, the initial 1 is returned after Err_ has been filled.
        Return Result_

    End Function
    ''' <summary>
    ''' Per-ticket version of Get_New_SortIndex: MAX(SortIndex_2) over the ticket's links plus one,
    ''' or 1 for a ticket with no links, rounded to a whole number in the same way.
    ''' </summary>
    Public Function Get_New_SortIndex_2(ByVal CR_Ticket_ID_ As Long) As Decimal

        Dim Result_ As Long = 1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT ISNULL(MAX(" & "A" & "." & SortIndex_2 & "),0) + 1" & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "GN_Company_ID = @" & "GN_Company_ID" & ")" & vbCrLf
            SQL_ += "AND (" & "A" & "." & CR_Ticket_ID & " = @" & CR_Ticket_ID & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@" & CR_Ticket_ID, CR_Ticket_ID_)
            End With

            Result_ = Convert.ToInt64(GetNumericValue(SqlCmd.ExecuteScalar, 1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If

        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Reads the SortIndex of one row. -1 is left in Result_ when the query fails, and
    ''' GetNumericValue is handed -1 for the value it returns in its own fallback case.
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal

        Dim Result_ As Decimal = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT A." & SortIndex & " " & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "RowID = @" & "RowID" & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            ' No Convert.ToInt64 here, so a fractional position is returned with its fraction
            ' intact, unlike Get_New_SortIndex.
            Result_ = GetNumericValue(SqlCmd.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Same as Get_SortIndex but for SortIndex_2, with the same -1 value when the query fails.
    ''' </summary>
    Public Function Get_SortIndex_2(ByVal RowID_ As Long) As Decimal

        Dim Result_ As Decimal = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT A." & SortIndex_2 & " " & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "RowID = @" & "RowID" & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            Result_ = GetNumericValue(SqlCmd.ExecuteScalar, -1)

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Returns the contact ID stored on the row. Result_ starts at -1, so a failed query returns
    ''' -1.
    ''' </summary>
    Public Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT A." & CR_Contact_ID & " " & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "RowID = @" & "RowID" & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            Result_ = Convert.ToInt64(GetNumericValue(SqlCmd.ExecuteScalar, -1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' Returns the ticket ID stored on the row, or -1 when the query fails. CanEdit and CanDelete
    ''' use it to reach the ticket's own checks.
    ''' </summary>
    Public Function Get_CR_Ticket_ID(ByVal RowID_ As Long) As Long

        Dim Result_ As Long = -1
        Dim Cn As New SqlConnection(PublicVariables.CnString)
        Dim SqlCmd As New SqlCommand

        Try

            Dim SQL_ As String = ""
            SQL_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SQL_ += "SELECT A." & CR_Ticket_ID & " " & vbCrLf
            SQL_ += "FROM CR_TicketContactAssociation " & "A" & vbCrLf
            SQL_ += "WHERE (" & "A" & "." & "RowID = @" & "RowID" & ")" & vbCrLf
            SQL_ += "" & vbCrLf

            Cn.Open()

            SqlCmd.Connection = Cn
            SqlCmd.CommandTimeout = 2000
            SqlCmd.CommandType = CommandType.Text
            SqlCmd.CommandText = SQL_
            With SqlCmd
                .Parameters.AddWithValue("@" & RowID, RowID_)
            End With

            Result_ = Convert.ToInt64(GetNumericValue(SqlCmd.ExecuteScalar, -1))

        Catch ex As SqlException
            PublicVariables.Err_.ErrDesc = ex.Message
            PublicVariables.Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

        Catch ex As Exception
            PublicVariables.Err_.ErrDesc = Err.Description
            PublicVariables.Err_.ErrNumber = Err.Number
            PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

        Finally
            SqlCmd = Nothing
            If Cn.State = ConnectionState.Open Then
                Cn.Close()
            End If
        End Try

        Return Result_

    End Function

    ''' <summary>
    ''' A link may be edited only if it exists and its ticket may be edited. When IsShowErrMsg_ is
    ''' True and the answer is False, Err_.MsgErr is called once at the end.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False
        ' Clears leftover errors so the message shown at the end belongs to this check.
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then  'وجود رکورد و یکتا بودن
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

        Else
            ' Each of the two lookups opens its own connection, so a row deleted between them
            ' gives -1 here, and that value is then handed to CR_Ticket.
            Dim CR_Ticket_ID_ As Long = Get_CR_Ticket_ID(RowID_)
            Dim Ticket_ As New CR_Ticket
            ' False is passed for the ticket's own message flag, so message display stays with the
            ' IsShowErrMsg_ check below; the ticket's answer becomes this method's answer.
            If Ticket_.CanEdit(CR_Ticket_ID_, False) Then
                Result_ = True

            End If
        End If

        ' Not Result_ And IsShowErrMsg_ evaluates both sides with a Boolean And, so the message
        ' appears only for a refused check when showing is requested.
        If Not Result_ And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

    ''' <summary>
    ''' Same flow as CanEdit, but the missing-row message speaks of deletion and the decision comes
    ''' from CR_Ticket.CanDelete for the linked ticket.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim Result_ As Boolean = False
        Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then  'وجود رکورد و یکتا بودن
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

        Else
            Dim CR_Ticket_ID_ As Long = Get_CR_Ticket_ID(RowID_)
            Dim Ticket_ As New CR_Ticket
            ' As in CanEdit, the ticket check is asked not to show its own message; any display
            ' happens once, below.
            If Ticket_.CanDelete(CR_Ticket_ID_, False) Then
                Result_ = True

            End If
        End If

        If Not Result_ And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If

        Return Result_

    End Function

End Class
End Namespace
