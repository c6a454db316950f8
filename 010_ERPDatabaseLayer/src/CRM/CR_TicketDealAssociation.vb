Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaValidation

Imports System.Data.SqlClient

Namespace CRM '======================================

''' <summary>
''' Reads and writes rows of the CR_TicketDealAssociation table, where each row links one ticket to
''' one deal inside the current company and carries two sort positions. SortIndex orders the tickets
''' of a deal, and SortIndex_2 orders the deals of a ticket. The insert, update and delete methods
''' run on the Connection and Transaction given to the instance, so a caller can group several
''' writes in one transaction it owns; every read opens and closes its own connection from
''' PublicVariables.CnString. The data methods catch their own exceptions, record the error in the
''' shared PublicVariables.Err_, and return a default result, which CanEdit and CanDelete can turn
''' into a shown message.
''' </summary>
Public Class CR_TicketDealAssociation '==============================

    ''' <summary>
    ''' Prefix written into Err_.ErrRutine by every catch block; the method name is appended to it,
    ''' so a logged routine reads as this full class path followed by a member name.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_TicketDealAssociation."

    ' Begin Table Constants

    Public Const TableName_ As String = "CR_TicketDealAssociation"
    ''' <summary>
    ''' Column-name constants used to build the column lists passed to SQL_Builder, so each write
    ''' method refers to the schema through these names. The WHERE clauses and joins in the
    ''' hand-written select queries below spell the same names out as literal text.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const CR_Deal_ID As String = "CR_Deal_ID"
    Public Const CR_Ticket_ID As String = "CR_Ticket_ID"
    Public Const SortIndex As String = "SortIndex"
    Public Const SortIndex_2 As String = "SortIndex_2"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"

#Region "Unuseful Fields"

    ''' <summary>
    ''' Of these, Insert_ writes UniqueIdentifierValue, and Update_ and Update_2_ write
    ''' UpdateServerDateTime and RowUpdateVersion. So the region's columns are still part of the
    ''' write paths.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region


    ' End Table Constants

#Region "SQL_Transaction_Connection [Public Property]"
    ''' <summary>
    ''' Transaction used by every write method (Insert_, the Update variants and Delete_). The read
    ''' methods never use it, so they do not take part in it.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Transaction_ = value
        End Set
    End Property

    ''' <summary>
    ''' Connection that the write methods attach to their commands. This class never opens or closes
    ''' it; the caller must open it, and must keep it open for as long as writes are issued.
    ''' </summary>
    Private Connection_ As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Connection_ = value
        End Set
    End Property
#End Region

#Region "NewConstructors"
    ''' <summary>
    ''' Binds the instance to a caller-owned connection and transaction so that consecutive writes
    ''' commit or roll back together under the caller's control.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Read and check methods work this way because
    ''' they open their own connections. A write on such an instance has no connection to run on, so
    ''' its ExecuteNonQuery raises an exception that the catch records, and the write returns False.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region


#Region "DB_Functions"
    ''' <summary>
    ''' Adds one ticket-to-deal link. The company, the inserting user and the insert date and time
    ''' are stamped here rather than passed in. The method returns True once the command runs
    ''' without an exception; on any failure it records the error in Err_ and returns the Boolean
    ''' default, False.
    ''' </summary>
    Public Function Insert_(ByVal CR_Deal_ID_ As Long, _
                            ByVal CR_Ticket_ID_ As Long, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal SortIndex_2_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim Sql_Command As New SqlCommand

        Try

            ' The company and user stamps come from the shared session state in PublicVariables,
            ' so the row belongs to whatever company is current at call time. FDateInsert_ and
            ' FTimeInsert_ are text values produced by FarsiDate and Common.MyFormatTime.
            Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = Common.MyFormatTime()

            ' ColumnsList and ValuesList are paired by position: the value at index i is written
            ' to the column at index i. Both arrays must keep the same length and order; adding a
            ' column to one array without adding its value to the other at the same index shifts
            ' every later pairing.
            Dim ColumnsList() As Object = {GN_Company_ID, _
                                           CR_Deal_ID, _
                                           CR_Ticket_ID, _
                                           SortIndex, _
                                           SortIndex_2, _
                                           RowDesc, _
                                           InsertedBy, _
                                           FDateInsert, _
                                           FTimeInsert, _
                                           UniqueIdentifierValue}

            Dim ValuesList() As Object = {GN_Company_ID_, _
                                          CR_Deal_ID_, _
                                          CR_Ticket_ID_, _
                                          SortIndex_, _
                                          SortIndex_2_, _
                                          RowDesc_, _
                                          InsertedBy_, _
                                          FDateInsert_, _
                                          FTimeInsert_, _
                                          UniqueIdentifierValue_}

            ' The builder returns a new command that replaces the one created above. Connection
            ' and Transaction are attached only after that replacement, because anything set on
            ' the first command would be lost.
            Sql_Command = SQL_Builder.Build_Insert_Command(TableName_, ColumnsList, ValuesList)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_

            Sql_Command.ExecuteNonQuery()

            ' True reports only that no exception occurred; the number of affected rows is not
            ' checked.
            Return True

        Catch sqlExp As SqlException

            ' SQL errors keep the server message and join the VB Err.Number and
            ' SqlException.ErrorCode with a slash, for example "5/-2146232060". The routine name
            ' lets a later MsgErr or log show which method failed. Control then leaves the
            ' function with its default return value.
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Catch ex As Exception

            ' Any other exception is stored through the VB Err object, which is populated when a
            ' Catch runs, so ErrDesc and ErrNumber hold the .NET exception's message and number.
            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"

        Finally
            ' Runs on success and on failure. It disposes whichever command object the variable
            ' holds at that moment: the builder's command once that has been assigned, or the
            ' initial one if the builder itself failed.
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Edits the sort positions, description and active flag of one row by RowID. The deal and
    ''' ticket it links are left unchanged, and the updating user, date and time are restamped. The
    ''' WHERE clause matches on RowID only, so the company is not rechecked here.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal SortIndex_2_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim Sql_Command As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            ' These two values are SQL expressions (GETDATE() and RowUpdateVersion + 1) behind a
            ' marker prefix. They sit in the same value list as the literal values, so the server
            ' clock and the row's own counter supply the new contents instead of client-side
            ' values.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            Dim ColumnsList() As Object = {IsActive, _
                                       SortIndex, _
                                       SortIndex_2, _
                                       RowDesc, _
                                       UpdatedBy, _
                                       FDateUpdate, _
                                       FTimeUpdate, _
                                       UpdateServerDateTime, _
                                       RowUpdateVersion}

            Dim ValuesList() As Object = {IsActive_, _
                                          SortIndex_, _
                                          SortIndex_2_, _
                                          RowDesc_, _
                                          UpdatedBy_, _
                                          FDateUpdate_, _
                                          FTimeUpdate_, _
                                          UpdateServerDateTime_, _
                                          RowUpdateVersion_}

            ' The filter text names @RowID, and the parameter is added only after the builder
            ' returns its command. Changing the parameter name in one place without the other
            ' makes ExecuteNonQuery fail with a missing-parameter SqlException.
            Sql_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnsList, ValuesList, "(RowID = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Sql_Command.ExecuteNonQuery()

            ' If no row has this RowID, the update affects zero rows without raising an exception,
            ' and the method still returns True.
            Return True

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"

        Finally
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Same as Update_, but it also rewrites CR_Deal_ID and CR_Ticket_ID, so it can move an
    ''' existing link to a different deal or ticket. Calling IsUnique_CR_Ticket_ID with this row's
    ''' RowID first checks that the new pair is not already linked by another row.
    ''' </summary>
    Public Function Update_2_(ByVal RowID_ As Long, _
                              ByVal CR_Deal_ID_ As Long, _
                              ByVal CR_Ticket_ID_ As Long, _
                              ByVal SortIndex_ As Decimal, _
                              ByVal SortIndex_2_ As Decimal, _
                              ByVal RowDesc_ As String, _
                              ByVal IsActive_ As Boolean) As Boolean

        Dim Sql_Command As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Both lists here carry the two link columns at positions 1 and 2. The positional
            ' pairing described for Insert_ applies in the same way.
            Dim ColumnsList() As Object = {IsActive, _
                                           CR_Deal_ID, _
                                           CR_Ticket_ID, _
                                           SortIndex, _
                                           SortIndex_2, _
                                           RowDesc, _
                                           UpdatedBy, _
                                           FDateUpdate, _
                                           FTimeUpdate, _
                                           UpdateServerDateTime, _
                                           RowUpdateVersion}

            Dim ValuesList() As Object = {IsActive_, _
                                          CR_Deal_ID_, _
                                          CR_Ticket_ID_, _
                                          SortIndex_, _
                                          SortIndex_2_, _
                                          RowDesc_, _
                                          UpdatedBy_, _
                                          FDateUpdate_, _
                                          FTimeUpdate_, _
                                          UpdateServerDateTime_, _
                                          RowUpdateVersion_}

            Sql_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnsList, ValuesList, "(RowID = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Sql_Command.ExecuteNonQuery()

            Return True

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_2_"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_2_"

        Finally
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Writes only SortIndex for one row. UpdatedBy, the update stamps and RowUpdateVersion are
    ''' left untouched, so renumbering a deal's tickets does not mark the rows as edited. It is the
    ''' natural partner of Select_RowIDsFor_RenumberSortIndex.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                     ByVal SortIndex_ As Decimal) As Boolean

        Dim Sql_Command As New SqlCommand

        Try

            Dim ColumnsList() As Object = {SortIndex}
            Dim ValuesList() As Object = {SortIndex_}

            Sql_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnsList, ValuesList, "(RowID = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Sql_Command.ExecuteNonQuery()

            Return True

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

        Finally
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Writes only SortIndex_2, the position of this link among the deals of its ticket. As with
    ''' Update_SortIndex, no audit columns are touched; it pairs with
    ''' Select_RowIDsFor_RenumberSortIndex_2.
    ''' </summary>
    Public Function Update_SortIndex_2(ByVal RowID_ As Long, _
                                       ByVal SortIndex_2_ As Decimal) As Boolean

        Dim Sql_Command As New SqlCommand

        Try

            Dim ColumnsList() As Object = {SortIndex_2}
            Dim ValuesList() As Object = {SortIndex_2_}

            Sql_Command = SQL_Builder.Build_Update_Command(TableName_, ColumnsList, ValuesList, "(RowID = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Sql_Command.ExecuteNonQuery()

            Return True

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"

        Finally
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Removes the row through a delete command built from the one-column list below; rows with the
    ''' same RowID are the ones affected. The method returns True after execution even when nothing
    ''' matched, and gaps left in SortIndex or SortIndex_2 stay until the caller renumbers.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim Sql_Command As New SqlCommand

        Try

            Dim ColumnsList() As Object = {RowID}
            Dim ValuesList() As Object = {RowID_}

            Sql_Command = SQL_Builder.Build_Delete_Command(TableName_, ColumnsList, ValuesList)
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.ExecuteNonQuery()

            Return True

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"

        Finally
            Sql_Command.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads one row with all of its columns by RowID. The result is an empty table both when the
    ''' row does not exist and when the query fails, and CanEdit and CanDelete rely on that row
    ''' count.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        ' This read uses a fresh connection from the shared connection string rather than
        ' Connection_ or Transaction_, so rows written but not yet committed in the caller's
        ' transaction are subject to the server's default isolation for this new session.
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try
            Cn_.Open()

            Sql_Command = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
            Sql_Command.Connection = Cn_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

            ' Fill puts the single result set into the first table of the DataSet.
            Return Ds.Tables(0)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()

        End Try
        ' Reached only when a catch ran, because the Try block returns on success; an empty table
        ' is returned instead of Nothing.
        Return New DataTable

    End Function

    ''' <summary>
    ''' Lists the tickets linked to one deal for the current company, with ticket details, lookup
    ''' names, a count of active ticket comments and the names of the inserting and updating users.
    ''' The association row's active flag and the ticket's closed flag filter the list. Callers can
    ''' append more conditions and choose the sort order. On failure it returns Nothing, because no
    ''' Return follows the Try block.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As IsActive, _
                               ByVal CR_IsTicketClosed_ As CR_IsTicketClosed, _
                               ByVal CR_Deal_ID_ As Long, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

#Region "IsActive"

            ' A value other than the three handled cases leaves the filter empty, which behaves
            ' like All. The clause starts with "and" so that it can be appended after the fixed
            ' WHERE conditions.
            Dim str_IsActive As String = ""

            Select Case IsActive_

                Case Enums.IsActive.All

                    str_IsActive = ""

                Case Enums.IsActive.Yes

                    str_IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.No

                    str_IsActive = "and (A.IsActive=0)"

            End Select

#End Region

#Region "CR_IsTicketClosed"

            ' The closed filter tests the joined ticket. Because the ticket is LEFT JOINed, a link
            ' whose ticket row is missing has NULL there, and both Yes and No drop it; only All
            ' keeps such rows.
            Dim str_CR_IsTicketClosed As String = ""

            Select Case CR_IsTicketClosed_

                Case CR_IsTicketClosed.All

                    str_CR_IsTicketClosed = ""

                Case CR_IsTicketClosed.Yes

                    str_CR_IsTicketClosed = "and (T.IsTicketClosed=1)"

                Case CR_IsTicketClosed.No

                    str_CR_IsTicketClosed = "and (T.IsTicketClosed=0)"

            End Select

#End Region

            Dim Str_Select As String = ""

            Str_Select += "SELECT A.*" & vbCrLf

            Str_Select += ",T.RowCode" & vbCrLf
            Str_Select += ",T.TicketName" & vbCrLf
            Str_Select += ",T.TicketDescribe" & vbCrLf
            Str_Select += ",T.CreateFDate" & vbCrLf
            Str_Select += ",T.CloseFDate" & vbCrLf
            Str_Select += ",T.IsTicketClosed" & vbCrLf

            Str_Select += ",TST.RowName AS CR_TicketStatusType_ID_N" & vbCrLf
            Str_Select += ",TS.RowName AS CR_TicketSource_ID_N" & vbCrLf
            Str_Select += ",UIO.RowName AS SC_UserInfo_ID_TicketOwner_N" & vbCrLf
            Str_Select += ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf
            Str_Select += ",TRT.RowName AS CR_TicketResolutionType_ID_N" & vbCrLf
            Str_Select += ",TCT.RowName AS CR_TicketCategoryType_ID_N" & vbCrLf

            ' A correlated subquery counts, for each output row, the active comments linked to the
            ' same ticket. Inactive comments are not counted, and a ticket without comments gets
            ' 0.
            Str_Select += ",CountComment = (SELECT COUNT(CTA.RowID) FROM CR_CommentTicketAssociation CTA WHERE (CTA.CR_Ticket_ID = A.CR_Ticket_ID) AND (CTA.IsActive = 1))" & vbCrLf

            Str_Select += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select += ",U2.RowName AS UpdatedBy_N" & vbCrLf


            Str_Select += "FROM CR_TicketDealAssociation A " & vbCrLf
            ' LEFT JOINs keep every association row even when the ticket or a lookup row is
            ' missing; the *_N name columns then come back as NULL instead of the row vanishing.
            Str_Select += "LEFT JOIN CR_Ticket T ON A.CR_Ticket_ID = T.RowID" & vbCrLf

            Str_Select += "LEFT JOIN CR_TicketStatusType TST ON T.CR_TicketStatusType_ID = TST.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_TicketSource TS ON T.CR_TicketSource_ID = TS.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo UIO ON T.SC_UserInfo_ID_TicketOwner = UIO.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_Fix_PriorityType FPT ON T.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_TicketResolutionType TRT ON T.CR_TicketResolutionType_ID = TRT.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_TicketCategoryType TCT ON T.CR_TicketCategoryType_ID = TCT.RowID" & vbCrLf

            Str_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' WHERE (1=1) lets every following condition, fixed or optional, start uniformly with
            ' AND.
            Str_Select += "WHERE (1=1)" & vbCrLf
            Str_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf

            Str_Select += str_CR_IsTicketClosed & vbCrLf
            Str_Select += str_IsActive & vbCrLf


            Dim Str_Where___ As String = ""

            ' READ UNCOMMITTED reads without waiting on other sessions' locks, so the list can
            ' include changes that another transaction has not committed yet.
            Str_Where___ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Where___ += "SELECT * FROM " & vbCrLf
            ' The whole join becomes derived table Q. The caller's Where_ and SortFileds_
            ' therefore refer to Q's output column names, such as TicketName or
            ' CR_TicketStatusType_ID_N, and not to the A, T or TST aliases.
            Str_Where___ += "(" & Str_Select & ")Q" & vbCrLf

            Str_Where___ += "WHERE (1=1) " & vbCrLf
            ' Where_ is appended as raw text after WHERE (1=1), so it must begin with AND, for
            ' example "AND (TicketName LIKE N'%x%')". An empty string or Nothing adds nothing.
            Str_Where___ += Where_ & vbCrLf

            ' A non-blank SortFileds_ is used verbatim, for example "CreateFDate DESC"; a blank
            ' one falls back to the ticket order within the deal. A SortFileds_ of Nothing fails
            ' on Trim, which the catch records, and the method returns Nothing.
            If SortFileds_.Trim.Length > 0 Then
                Str_Where___ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_Where___ += "ORDER BY SortIndex ASC" & vbCrLf
            End If

            Str_Where___ += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Where___

                With .Parameters
                    ' Only the company and the deal are passed as parameters; the flag filters and
                    ' the caller's Where_ and SortFileds_ are already part of the command text.
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With
            End With

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

            Return Ds.Tables(0)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()

        End Try

    End Function

    ''' <summary>
    ''' The mirror of Select_All from the ticket side: it lists the deals linked to one ticket, with
    ''' deal details and lookup names, a count of active deal comments, and a filter on the deal's
    ''' closed flag instead of the ticket's. Like Select_All, it returns Nothing on failure.
    ''' </summary>
    Public Function Select_All_2(ByVal IsActive_ As IsActive, _
                                 ByVal CR_IsDealClosed_ As CR_IsDealClosed, _
                                 ByVal CR_Ticket_ID_ As Long, _
                                 ByVal Where_ As String, _
                                 ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

#Region "IsActive"

            Dim str_IsActive As String = ""

            Select Case IsActive_

                Case Enums.IsActive.All

                    str_IsActive = ""

                Case Enums.IsActive.Yes

                    str_IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.No

                    str_IsActive = "and (A.IsActive=0)"

            End Select

#End Region

#Region "CR_IsDealClosed"

            Dim str_CR_IsDealClosed As String = ""

            Select Case CR_IsDealClosed_

                Case CR_IsDealClosed.All

                    str_CR_IsDealClosed = ""

                Case CR_IsDealClosed.Yes

                    ' The closed filter is applied to the LEFT JOINed deal. A link whose deal is
                    ' missing has NULL here and is kept only under All.
                    str_CR_IsDealClosed = "and (D.IsDealClosed=1)"

                Case CR_IsDealClosed.No

                    str_CR_IsDealClosed = "and (D.IsDealClosed=0)"

            End Select

#End Region

            Dim Str_Select As String = ""

            Str_Select += "SELECT A.*" & vbCrLf

            Str_Select += ",D.RowCode" & vbCrLf
            Str_Select += ",D.DealName" & vbCrLf
            Str_Select += ",D.DealDescribe" & vbCrLf
            Str_Select += ",D.Amount" & vbCrLf
            Str_Select += ",D.CloseFDate" & vbCrLf
            Str_Select += ",D.IsDealClosed" & vbCrLf

            Str_Select += ",DS.RowName AS CR_DealStage_ID_N" & vbCrLf
            Str_Select += ",UIO.RowName AS SC_UserInfo_ID_DealOwner_N" & vbCrLf
            Str_Select += ",DT.RowName AS CR_DealType_ID_N" & vbCrLf
            Str_Select += ",WR.RowName AS CR_WonReason_ID_N" & vbCrLf
            Str_Select += ",LR.RowName AS CR_LostReason_ID_N" & vbCrLf
            Str_Select += ",OS.RowName AS CR_OriginalSource_ID_N" & vbCrLf
            Str_Select += ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf

            ' The comment count here is taken per deal from the deal-comment association, so links
            ' to the same deal show the same count.
            Str_Select += ",CountComment = (SELECT COUNT(CDA.RowID) FROM CR_CommentDealAssociation CDA WHERE (CDA.CR_Deal_ID = A.CR_Deal_ID) AND (CDA.IsActive = 1))" & vbCrLf

            Str_Select += ",U1.RowName AS InsertedBy_N" & vbCrLf
            Str_Select += ",U2.RowName AS UpdatedBy_N" & vbCrLf

            Str_Select += "FROM CR_TicketDealAssociation A " & vbCrLf
            Str_Select += "LEFT JOIN CR_Deal D ON A.CR_Deal_ID = D.RowID" & vbCrLf

            Str_Select += "LEFT JOIN CR_DealStage DS ON D.CR_DealStage_ID = DS.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo UIO ON D.SC_UserInfo_ID_DealOwner = UIO.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_DealType DT ON D.CR_DealType_ID = DT.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_WonReason WR ON D.CR_WonReason_ID = WR.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_LostReason LR ON D.CR_LostReason_ID = LR.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_OriginalSource OS ON D.CR_OriginalSource_ID = OS.RowID" & vbCrLf
            Str_Select += "LEFT JOIN CR_Fix_PriorityType FPT ON D.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf

            Str_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Str_Select += "WHERE (1=1)" & vbCrLf
            Str_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf

            Str_Select += str_CR_IsDealClosed & vbCrLf
            Str_Select += str_IsActive & vbCrLf


            Dim Str_Where___ As String = ""

            Str_Where___ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Where___ += "SELECT * FROM " & vbCrLf
            Str_Where___ += "(" & Str_Select & ")Q" & vbCrLf

            Str_Where___ += "WHERE (1=1) " & vbCrLf
            Str_Where___ += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                Str_Where___ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                ' The default order is the deal order within this ticket, the counterpart of
                ' SortIndex in Select_All.
                Str_Where___ += "ORDER BY SortIndex_2 ASC" & vbCrLf
            End If

            Str_Where___ += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Where___

                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                End With
            End With

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

            Return Ds.Tables(0)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()

        End Try

    End Function

    ''' <summary>
    ''' Returns only RowID and SortIndex for one deal's links, in the requested or default order. A
    ''' caller can walk the rows and write fresh consecutive positions through Update_SortIndex; for
    ''' example, stored positions 1, 3 and 7 become 1, 2 and 3 in the same order. It returns Nothing
    ''' on failure.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As IsActive, _
                                                       ByVal CR_Deal_ID_ As Long, _
                                                       ByVal Where_ As String, _
                                                       ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

#Region "IsActive"

            Dim str_IsActive As String = ""

            Select Case IsActive_

                Case Enums.IsActive.All

                    str_IsActive = ""

                Case Enums.IsActive.Yes

                    str_IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.No

                    str_IsActive = "and (A.IsActive=0)"

            End Select

#End Region


            Dim Str_Select As String = ""

            ' Q exposes only these two columns, so any Where_ or SortFileds_ given to this method
            ' can only name RowID or SortIndex.
            Str_Select += "SELECT A.RowID, A.SortIndex " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A " & vbCrLf

            Str_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Str_Select += "WHERE (1=1)" & vbCrLf
            Str_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf

            Str_Select += str_IsActive & vbCrLf


            Dim Str_Where___ As String = ""

            Str_Where___ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Where___ += "SELECT * FROM " & vbCrLf
            Str_Where___ += "(" & Str_Select & ")Q" & vbCrLf

            Str_Where___ += "WHERE (1=1) " & vbCrLf
            ' Where_ uses the same raw AND-prefixed form as in Select_All, applied to the narrowed
            ' Q.
            Str_Where___ += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                Str_Where___ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_Where___ += "ORDER BY SortIndex ASC" & vbCrLf
            End If

            Str_Where___ += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Where___
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With
            End With

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

            Return Ds.Tables(0)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()

        End Try

    End Function

    ''' <summary>
    ''' The ticket-side counterpart: it returns RowID and SortIndex_2 for the deals of one ticket,
    ''' ready for renumbering through Update_SortIndex_2. It returns Nothing on failure.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex_2(ByVal IsActive_ As IsActive, _
                                                         ByVal CR_Ticket_ID_ As Long, _
                                                         ByVal Where_ As String, _
                                                         ByVal SortFileds_ As String) As DataTable
        Dim Ds As New DataSet
        Dim Da As New SqlDataAdapter
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

#Region "IsActive"

            Dim str_IsActive As String = ""

            Select Case IsActive_

                Case Enums.IsActive.All

                    str_IsActive = ""

                Case Enums.IsActive.Yes

                    str_IsActive = "and (A.IsActive=1)"

                Case Enums.IsActive.No

                    str_IsActive = "and (A.IsActive=0)"

            End Select

#End Region


            Dim Str_Select As String = ""

            Str_Select += "SELECT A.RowID, A.SortIndex_2 " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A " & vbCrLf

            Str_Select += "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            Str_Select += "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            Str_Select += "WHERE (1=1)" & vbCrLf
            Str_Select += "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf

            Str_Select += str_IsActive & vbCrLf


            Dim Str_Where___ As String = ""

            Str_Where___ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

            Str_Where___ += "SELECT * FROM " & vbCrLf
            Str_Where___ += "(" & Str_Select & ")Q" & vbCrLf

            Str_Where___ += "WHERE (1=1) " & vbCrLf
            Str_Where___ += Where_ & vbCrLf

            If SortFileds_.Trim.Length > 0 Then
                Str_Where___ += "ORDER BY " & SortFileds_ & vbCrLf
            Else
                Str_Where___ += "ORDER BY SortIndex_2 ASC" & vbCrLf
            End If

            Str_Where___ += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Where___
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                End With
            End With

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

            Return Ds.Tables(0)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Cn_.State = ConnectionState.Open Then Cn_.Close()

        End Try

    End Function


    ''' <summary>
    ''' Checks whether the ticket-and-deal pair is free for the current company, ignoring the row
    ''' identified by RowID_. Calling it with the row's own RowID when editing keeps that row from
    ''' counting against itself. It returns False both when a duplicate exists and when the check
    ''' fails.
    ''' </summary>
    Public Function IsUnique_CR_Ticket_ID(ByVal CR_Ticket_ID_ As Long, _
                                          ByVal CR_Deal_ID_ As Long, _
                                          ByVal RowID_ As Long) As Boolean

        Dim blnReturn As Boolean = False
        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try
            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT COUNT(*) " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
            ' Example: the pair ticket 8 with deal 3 is stored once, as RowID 7. A check with
            ' RowID_ 7 counts 0 rows and returns True; a check with RowID_ 9 counts 1 row and
            ' returns False.
            Str_Select += "AND (A.RowID <> @RowID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                ' CommandTimeout is in seconds, so this query may run for 2000 seconds before
                ' ADO.NET stops it.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            ' The scalar COUNT(*) is passed through GetNumericValue with 0 as its default. Only a
            ' count of exactly zero makes the pair unique.
            If CLng(Validating.GetNumericValue(Sql_Command.ExecuteScalar, 0)) = 0 Then
                blnReturn = True
            Else
                blnReturn = False
            End If

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Ticket_ID"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Ticket_ID"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        ' blnReturn starts False, so a failed check blocks the caller rather than allowing a
        ' possible duplicate.
        Return blnReturn

    End Function

    ''' <summary>
    ''' Gives the next free SortIndex for a deal, meaning one past the largest position used by any
    ''' of its links in the current company. Inactive rows are included, because no IsActive filter
    ''' is applied. On failure it returns the initial value, 1.
    ''' </summary>
    Public Function Get_New_SortIndex(ByVal CR_Deal_ID_ As Long) As Decimal
        Dim decReturn As Long = 1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Example: a deal whose links hold SortIndex 1, 2 and 5 yields 6. A deal with no links
            ' gives MAX = NULL, which ISNULL turns into 0, so the result is 1.
            Str_Select += "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Deal_ID = @CR_Deal_ID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Deal_ID", CR_Deal_ID_)
                End With
            End With

            ' GetNumericValue gets 1 as its default, matching the value returned for a deal that
            ' has no links.
            decReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, 1)

        Catch SqlExp As SqlException

            Dim Err_ = PublicVariables.Err_
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Catch ex As Exception

            Dim Err_ = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return decReturn

    End Function

    ''' <summary>
    ''' Same calculation as Get_New_SortIndex, taken over SortIndex_2 for all links of one ticket in
    ''' the current company. A ticket with no links yields 1, and 1 is also the result on failure.
    ''' </summary>
    Public Function Get_New_SortIndex_2(ByVal CR_Ticket_ID_ As Long) As Decimal
        Dim decReturn As Long = 1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT ISNULL(MAX(A.SortIndex_2),0) + 1" & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Str_Select += "AND (A.CR_Ticket_ID = @CR_Ticket_ID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@CR_Ticket_ID", CR_Ticket_ID_)
                End With
            End With

            decReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, 1)

        Catch SqlExp As SqlException

            Dim Err_ = PublicVariables.Err_
            Err_.ErrDesc = SqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"

        Catch ex As Exception

            Dim Err_ = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return decReturn

    End Function

    ''' <summary>
    ''' Reads the SortIndex of one row by RowID alone, without a company filter. The result is -1
    ''' when no row matches or when the query fails, so callers can treat -1 as "not found".
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal
        Dim decReturn As Decimal = -1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT A.SortIndex " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            ' A missing row makes ExecuteScalar return Nothing, and -1 is given to GetNumericValue
            ' as its default for that case.
            decReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, -1)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return decReturn

    End Function

    ''' <summary>
    ''' Reads SortIndex_2 of one row by RowID, with the same -1 result for a missing row or an error
    ''' as Get_SortIndex.
    ''' </summary>
    Public Function Get_SortIndex_2(ByVal RowID_ As Long) As Decimal
        Dim decReturn As Decimal = -1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT A.SortIndex_2 " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            decReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, -1)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return decReturn

    End Function

    ''' <summary>
    ''' Returns the deal that a row links, found by RowID, or -1 when the row is missing or the
    ''' query fails.
    ''' </summary>
    Public Function Get_CR_Deal_ID(ByVal RowID_ As Long) As Long
        Dim lngReturn As Long = -1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT A.CR_Deal_ID " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            lngReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, -1)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return lngReturn

    End Function

    ''' <summary>
    ''' Returns the ticket that a row links, or -1 when the row is missing or the query fails.
    ''' CanEdit and CanDelete use it to pass the permission decision on to the ticket.
    ''' </summary>
    Public Function Get_CR_Ticket_ID(ByVal RowID_ As Long) As Long
        Dim lngReturn As Long = -1

        Dim Cn_ As SqlConnection = New SqlConnection(PublicVariables.CnString)
        Dim Sql_Command As New SqlCommand

        Try

            Dim Str_Select As String = ""

            Str_Select += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Str_Select += "SELECT A.CR_Ticket_ID " & vbCrLf
            Str_Select += "FROM CR_TicketDealAssociation A" & vbCrLf

            Str_Select += "WHERE (A.RowID = @RowID)" & vbCrLf
            Str_Select += vbCrLf

            Cn_.Open()
            With Sql_Command
                .Connection = Cn_
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Str_Select
                With .Parameters
                    .AddWithValue("@RowID", RowID_)
                End With
            End With

            lngReturn = Validating.GetNumericValue(Sql_Command.ExecuteScalar, -1)

        Catch sqlExp As SqlException

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = sqlExp.Message
            Err_.ErrNumber = Err.Number & "/" & sqlExp.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

        Catch ex As Exception

            Dim Err_ As AppErrors = PublicVariables.Err_
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_CR_Ticket_ID"

        Finally
            Sql_Command = Nothing
            If Cn_.State = ConnectionState.Open Then Cn_.Close()
        End Try

        Return lngReturn

    End Function

    ''' <summary>
    ''' Decides whether a link row may be edited. The row must exist, and its ticket must pass
    ''' CR_Ticket.CanEdit, so the rule for editing a link is the rule for editing its ticket. When
    ''' IsShowErrMsg_ is True, a refusal shows whatever error Err_ holds at that point.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, _
                            ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim blnReturn As Boolean = False
        ' Clears the shared error first, so a message left over from an earlier call cannot be
        ' shown as the reason for this refusal.
        PublicVariables.Err_.ClearErr()

        ' Select_By_RowID returns an empty table for a missing row and for a failed query alike,
        ' so both cases end here with the not-found description in Err_.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else

            Dim ticket_ID As Long = Get_CR_Ticket_ID(RowID_)
            Dim clsTicket As New CR_Ticket
            ' The ticket check runs with its own message display turned off, so that a refusal is
            ' shown at most once, by the block below.
            If clsTicket.CanEdit(ticket_ID, False) Then
                blnReturn = True
            End If

        End If

        ' The message appears only for a refusal, and only when the caller asked for it; a True
        ' result never shows anything.
        If blnReturn = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Deletion follows the same path as CanEdit: the row must exist, and CR_Ticket.CanDelete must
    ''' approve the linked ticket. Err_ is cleared first, and its contents are shown on refusal only
    ''' when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, _
                              ByVal IsShowErrMsg_ As Boolean) As Boolean

        Dim blnReturn As Boolean = False
        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else

            Dim ticket_ID As Long = Get_CR_Ticket_ID(RowID_)
            Dim clsTicket As New CR_Ticket
            ' The ticket's own message display is turned off here as well, leaving the single
            ' display below as the only one.
            If clsTicket.CanDelete(ticket_ID, False) Then
                blnReturn = True
            End If

        End If

        If blnReturn = False And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If

        Return blnReturn

    End Function
#End Region


End Class  '=================================================================

End Namespace '====================================================================
