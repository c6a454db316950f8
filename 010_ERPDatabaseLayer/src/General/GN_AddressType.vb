Option Explicit On
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports ERP_Common
Imports WelmeviaLibrary
Namespace General
''' <summary>
''' GN_AddressType is a class for manipulating GN_AddressType Table
''' </summary> 
Public Class GN_AddressType
    ''' <summary>
    ''' Prefix joined with a method name to fill Err_.ErrRutine in every catch block, so a recorded
    ''' error names the routine that raised it, for example
    ''' "ERP_DatabaseLayer.General.GN_AddressType.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_AddressType."
    Public Const TableName_ As String = "GN_AddressType"

    ''' <summary>
    ''' Column-name constants feed the field arrays passed to the SQL builder and parts of the
    ''' hand-written queries. Some query strings still spell names literally (A.IsActive,
    ''' A.GN_Company_ID, SortIndex in ORDER BY, the table name in IsUnique_RowName), so renaming a
    ''' column means changing those strings too.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const RowName As String = "RowName"
    Public Const RowNameEn As String = "RowNameEn"
    Public Const SortIndex As String = "SortIndex"
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"

    ''' <summary>
    ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_ fills
    ''' UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion.
    ''' Update_SortIndex leaves every audit column unchanged.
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
#Region " Transaction & Connection "
    ''' <summary>
    ''' Only Insert_, Update_, Update_SortIndex and Delete_ attach these to their commands. Every
    ''' Select, Get and IsUnique method opens its own connection from CnString instead, so those
    ''' reads never run inside this transaction.
    ''' </summary>
    Private Transaction_ As SqlClient.SqlTransaction
    Private Connection_ As SqlClient.SqlConnection
    ''' <summary>Transaction which SQL must run under it</summary>
    ''' <value>SqlClient.SqlTransaction</value>
    ''' <remarks></remarks>
    Public Property Transaction() As SqlClient.SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlClient.SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    ''' <summary>Connection which Transaction must run under it</summary>
    ''' <value>SqlClient.SqlConnection</value>
    ''' <remarks></remarks>
    Public Property Connection() As SqlClient.SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlClient.SqlConnection)
            Connection_ = Value
        End Set
    End Property
#End Region
#Region " Constractors "
    ''' <summary></summary>
    ''' <param name="_Transaction"></param>
    ''' <param name="_Connection"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
        MyBase.New()
        ' Stores the caller's transaction and connection so that later writes run as part of the
        ' caller's unit of work. The caller still owns both objects and must commit or roll back
        ' and close them.
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub
    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the read methods. Before
    ''' any write method is called, the Connection property must be set, or ExecuteNonQuery throws,
    ''' the general catch records it, and the method returns False.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    ''' <summary></summary>
    ''' <param name="RowName_"></param>
    ''' <param name="RowNameEn_"></param>
    ''' <param name="SortIndex_"></param>
    ''' <param name="RowDesc_"></param>
    ''' <param name="UniqueIdentifierValue_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Insert_( _
                           ByVal RowName_ As String, _
                           ByVal RowNameEn_ As String, _
                           ByVal SortIndex_ As Decimal, _
                           ByVal RowDesc_ As String, _
                           ByVal UniqueIdentifierValue_ As String _
                           ) As Boolean

        ' Returns True whenever ExecuteNonQuery does not throw, because affected rows are not
        ' checked here. Any exception is swallowed and recorded in Err_, so a False result means
        ' the caller should read Err_ for the reason.
        Dim IsSuccess As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' The company and the inserting user come from the current session info, not from
            ' parameters. A row is therefore always created under the company that Select_All and
            ' the other queries later filter on.
            Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
            Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateInsert_ As String = FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

            ' SqlFields and SqlValues are paired by position: the nth column name receives the nth
            ' value. Adding, removing or reordering an entry in one array requires the same change
            ' in the other.
            Dim SqlFields() As Object = {ERP_DatabaseLayer.General.GN_AddressType.GN_Company_ID, _
                                         ERP_DatabaseLayer.General.GN_AddressType.RowName, _
                                         ERP_DatabaseLayer.General.GN_AddressType.RowNameEn, _
                                         ERP_DatabaseLayer.General.GN_AddressType.SortIndex, _
                                         ERP_DatabaseLayer.General.GN_AddressType.RowDesc, _
                                         ERP_DatabaseLayer.General.GN_AddressType.InsertedBy, _
                                         ERP_DatabaseLayer.General.GN_AddressType.FDateInsert, _
                                         ERP_DatabaseLayer.General.GN_AddressType.FTimeInsert, _
                                         ERP_DatabaseLayer.General.GN_AddressType.UniqueIdentifierValue _
                                         }

            ' Values match the column list above one to one. For example, GN_Company_ID_ lands in
            ' GN_Company_ID and UniqueIdentifierValue_ in UniqueIdentifierValue. IsActive,
            ' RowUpdateVersion and the server timestamps are not supplied here.
            Dim SqlValues() As Object = {GN_Company_ID_, _
                                         RowName_, _
                                         RowNameEn_, _
                                         SortIndex_, _
                                         RowDesc_, _
                                         InsertedBy_, _
                                         FDateInsert_, _
                                         FTimeInsert_, _
                                         UniqueIdentifierValue_ _
                                        }

            ' The builder returns a new command built from the table and the paired arrays. The
            ' command created at declaration is replaced by it, and the Finally block disposes
            ' whichever command the variable holds.
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Insert_Command(ERP_DatabaseLayer.General.GN_AddressType.TableName_, SqlFields, SqlValues)
            ' The command must be bound to the caller's connection and transaction before
            ' executing, so the insert commits or rolls back together with the caller's other
            ' work.
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.ExecuteNonQuery()
            IsSuccess = True

        Catch Sql_Exception As SqlClient.SqlException
            ' SQL errors record both the VB Err.Number and the SqlException.ErrorCode joined by
            ' "/". Other exceptions record only Err.Number and Err.Description.
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            Sql_Command.Dispose()
        End Try

        Return IsSuccess
    End Function
    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <param name="RowName_"></param>
    ''' <param name="RowNameEn_"></param>
    ''' <param name="SortIndex_"></param>
    ''' <param name="RowDesc_"></param>
    ''' <param name="IsActive_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update_( _
                         ByVal RowID_ As Long, _
                         ByVal RowName_ As String, _
                         ByVal RowNameEn_ As String, _
                         ByVal SortIndex_ As Decimal, _
                         ByVal RowDesc_ As String, _
                         ByVal IsActive_ As Boolean _
                         ) As Boolean

        ' Follows the same pattern as Insert_, but success requires at least one affected row. An
        ' unknown RowID_ therefore returns False without anything being written to Err_.
        Dim IsSuccess As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
            ' These two values are SQL expression text, GETDATE() and RowUpdateVersion + 1, tagged
            ' with the <<Sql_Keyword>> marker. The other entries in SqlValues are plain data.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Ten columns paired by position with the ten SqlValues entries below. The last two
            ' pair with the keyword-tagged expression strings, so their positions must stay
            ' aligned with those.
            Dim SqlFields_() As Object = {ERP_DatabaseLayer.General.GN_AddressType.IsActive, _
                                          ERP_DatabaseLayer.General.GN_AddressType.RowName, _
                                          ERP_DatabaseLayer.General.GN_AddressType.RowNameEn, _
                                          ERP_DatabaseLayer.General.GN_AddressType.SortIndex, _
                                          ERP_DatabaseLayer.General.GN_AddressType.RowDesc, _
                                          ERP_DatabaseLayer.General.GN_AddressType.UpdatedBy, _
                                          ERP_DatabaseLayer.General.GN_AddressType.FDateUpdate, _
                                          ERP_DatabaseLayer.General.GN_AddressType.FTimeUpdate, _
                                          ERP_DatabaseLayer.General.GN_AddressType.UpdateServerDateTime, _
                                          ERP_DatabaseLayer.General.GN_AddressType.RowUpdateVersion _
                                          }

            Dim SqlValues() As Object = {IsActive_, _
                                         RowName_, _
                                         RowNameEn_, _
                                         SortIndex_, _
                                         RowDesc_, _
                                         UpdatedBy_, _
                                         FDateUpdate_, _
                                         FTimeUpdate_, _
                                         UpdateServerDateTime_, _
                                         RowUpdateVersion_ _
                                        }

            ' The builder receives the WHERE text "(RowID = @RowID)". The @RowID parameter is only
            ' added after building, so the parameter name here and in AddWithValue must match.
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(ERP_DatabaseLayer.General.GN_AddressType.TableName_, SqlFields_, SqlValues, "(" & ERP_DatabaseLayer.General.GN_AddressType.RowID & " = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            ' RowID_ is bound as a parameter rather than concatenated into the WHERE text. It must
            ' be added before ExecuteNonQuery, or the statement fails with an undeclared variable
            ' error.
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Dim AffectedRows As Integer = Sql_Command.ExecuteNonQuery()
            ' Zero affected rows (no row with that RowID) leaves IsSuccess False. One or more rows
            ' sets it to True.
            If AffectedRows > 0 Then IsSuccess = True

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            Sql_Command.Dispose()
        End Try

        Return IsSuccess
    End Function

    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <param name="SortIndex_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update_SortIndex( _
                         ByVal RowID_ As Long, _
                         ByVal SortIndex_ As Decimal _
                         ) As Boolean

        ' Writes only SortIndex for one row. Unlike Update_, it does not touch the UpdatedBy,
        ' update dates or RowUpdateVersion columns, so a renumbering pass leaves the audit trail
        ' of each row as it was.
        Dim IsSuccess As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' A single-element field/value pair. The row is still selected through the same
            ' "(RowID = @RowID)" filter that Update_ uses.
            Dim SqlFields_() As Object = {ERP_DatabaseLayer.General.GN_AddressType.SortIndex}
            Dim SqlValues() As Object = {SortIndex_}
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Update_Command(ERP_DatabaseLayer.General.GN_AddressType.TableName_, SqlFields_, SqlValues, "(" & ERP_DatabaseLayer.General.GN_AddressType.RowID & " = @RowID)")
            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Sql_Command.Parameters.AddWithValue("@RowID", RowID_)
            Dim AffectedRows As Integer = Sql_Command.ExecuteNonQuery()
            If AffectedRows > 0 Then IsSuccess = True

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            Sql_Command.Dispose()
        End Try

        Return IsSuccess
    End Function
    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Delete_( _
                           ByVal RowID_ As Long _
                           ) As Boolean

        ' Deletes by RowID on the caller's connection and transaction. It returns True only when
        ' at least one row was removed, and False for a missing row or after any recorded error.
        Dim IsSuccess As Boolean = False
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' The RowID column and its value go to Build_Delete_Command as a field/value pair. The
            ' builder produces the filter, so no separate @RowID parameter is added here.
            Dim SqlFields() As Object = {ERP_DatabaseLayer.General.GN_AddressType.RowID}
            Dim SqlValues() As Object = {RowID_}

            Sql_Command = WelmeviaSQL.SQL_Builder.Build_Delete_Command(ERP_DatabaseLayer.General.GN_AddressType.TableName_, SqlFields, SqlValues)

            Sql_Command.Connection = Connection_
            Sql_Command.Transaction = Transaction_
            Dim AffectedRows As Integer = Sql_Command.ExecuteNonQuery()
            If AffectedRows > 0 Then IsSuccess = True

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            Sql_Command.Dispose()
        End Try

        Return IsSuccess
    End Function
    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        ' Unlike the write methods, this read uses a fresh connection from CnString and rethrows
        ' after recording the error. Callers such as CanEdit and CanDelete therefore see database
        ' failures as exceptions, not as a False result.
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Sql_Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand

        Try

            Sql_Connection.Open()
            ' Selects all columns of the table filtered by "RowID = @RowID". Unlike Select_All, it
            ' does not filter by company, so any company's row with that ID is returned.
            Sql_Command = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(ERP_DatabaseLayer.General.GN_AddressType.TableName_, ERP_DatabaseLayer.General.GN_AddressType.RowID & " = @" & ERP_DatabaseLayer.General.GN_AddressType.RowID)
            Sql_Command.Connection = Sql_Connection
            Sql_Command.Parameters.AddWithValue("@" & ERP_DatabaseLayer.General.GN_AddressType.RowID, RowID_)
            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            ' Throw rethrows the original exception with its stack trace intact after Err_ is
            ' filled. The Return below is only reached on success.
            Throw

        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Throw

        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            ' Closes the connection only if it was opened, covering the case where Open itself
            ' failed.
            If Sql_Connection.State = ConnectionState.Open Then Sql_Connection.Close()

        End Try

        ' For a SELECT, Fill creates the result table even when no rows match. A missing RowID
        ' therefore gives a table with zero rows rather than an error, which is what CanEdit and
        ' CanDelete test.
        Return Ds.Tables(0)
    End Function
    ''' <summary>Address Types List</summary>
    ''' <param name="IsActive_"></param>
    ''' <param name="Where_"></param>
    ''' <param name="SortFileds_"></param>
    ''' <remarks></remarks>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        ' The result contains every column of the table plus InsertedBy_N and UpdatedBy_N, the
        ' user names looked up by LEFT JOIN. Rows whose user IDs have no SC_UserInfo match still
        ' appear, with Nothing in those name columns.
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Sql_Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            ' Maps the enum to an extra inner-query condition. For example, JustActives adds "and
            ' (A.IsActive=1)" and All adds nothing. A value outside the three cases also leaves
            ' the criteria empty, so no active filter is applied.
            Dim IsActiveCriteria_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : IsActiveCriteria_ = ""
                Case ERP_Common.Enums.IsActive.JustActives : IsActiveCriteria_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.JustDeActives : IsActiveCriteria_ = "and (A.IsActive=0)"
            End Select


            ' The inner view always restricts to the current company through @GN_Company_ID. The
            ' WHERE (1=1) start lets each later condition be appended with a leading AND.
            Dim SqlView_ As String = ""
            SqlView_ &= "SELECT A.*" & vbCrLf
            SqlView_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SqlView_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            SqlView_ &= "FROM " & TableName_ & " A " & vbCrLf
            SqlView_ &= "LEFT JOIN SC_UserInfo U1 ON " & "A." & InsertedBy & " = " & "U1.RowID" & vbCrLf
            SqlView_ &= "LEFT JOIN SC_UserInfo U2 ON " & "A." & UpdatedBy & " = " & "U2.RowID" & vbCrLf
            SqlView_ &= "WHERE (1=1)" & vbCrLf
            SqlView_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlView_ &= IsActiveCriteria_ & vbCrLf

            ' The whole batch runs under READ UNCOMMITTED, so rows written by other open
            ' transactions are visible. The SET statement returns no result set, so the SELECT's
            ' rows become Tables(0).
            Dim SqlAll_ As String = ""
            SqlAll_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlAll_ &= "SELECT * FROM " & vbCrLf
            SqlAll_ &= "(" & SqlView_ & ")Q" & vbCrLf
            SqlAll_ &= "WHERE (1=1) " & vbCrLf
            ' Where_ is appended after "WHERE (1=1)" on the outer query Q. A non-empty value
            ' therefore needs to begin with AND or OR and must use Q's column names without the A.
            ' prefix, such as "AND InsertedBy_N = ..." or "AND RowName LIKE ...".
            SqlAll_ &= Where_ & vbCrLf
            ' An empty or whitespace-only SortFileds_ falls back to "ORDER BY SortIndex ASC". Any
            ' other text is used verbatim after ORDER BY and must name columns of Q.
            If SortFileds_.Trim.Length > 0 Then
                SqlAll_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlAll_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SqlAll_ &= vbCrLf

            Sql_Connection.Open()
            Sql_Command.Connection = Sql_Connection
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = SqlAll_
            ' The only bound parameter. It supplies the company ID for the inner view, so rows of
            ' other companies never reach Where_ or the ordering.
            Sql_Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_All"
            Throw
        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Sql_Connection.State = ConnectionState.Open Then Sql_Connection.Close()
        End Try

        ' Tables(0) holds the rows of the SELECT. With no matching rows it is an empty table, not
        ' Nothing.
        Return Ds.Tables(0)
    End Function
    ''' <summary>Used for SortIndex Renumbering</summary>
    ''' <param name="IsActive_"></param>
    ''' <param name="Where_"></param>
    ''' <param name="SortFileds_"></param>
    ''' <remarks></remarks>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

        ' Builds the same query shape as Select_All but returns only RowID and SortIndex, ordered
        ' by SortIndex unless SortFileds_ says otherwise. Each row can be paired with a new
        ' position and written back through Update_SortIndex.
        Dim Ds As New DataSet
        Dim Da As New SqlClient.SqlDataAdapter
        Dim Sql_Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try
            Dim IsActiveCriteria_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All : IsActiveCriteria_ = ""
                Case ERP_Common.Enums.IsActive.JustActives : IsActiveCriteria_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.JustDeActives : IsActiveCriteria_ = "and (A.IsActive=0)"
            End Select


            Dim SqlView_ As String = ""
            ' Only RowID and SortIndex pass through to Q. Any Where_ or SortFileds_ text given to
            ' this method may therefore reference only those two columns.
            SqlView_ &= "SELECT A." & ERP_DatabaseLayer.General.GN_AddressType.RowID & ", A." & ERP_DatabaseLayer.General.GN_AddressType.SortIndex & " " & vbCrLf
            SqlView_ &= "FROM " & TableName_ & " A " & vbCrLf
            SqlView_ &= "LEFT JOIN SC_UserInfo U1 ON " & "A." & InsertedBy & " = " & "U1.RowID" & vbCrLf
            SqlView_ &= "LEFT JOIN SC_UserInfo U2 ON " & "A." & UpdatedBy & " = " & "U2.RowID" & vbCrLf
            SqlView_ &= "WHERE (1=1)" & vbCrLf
            SqlView_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlView_ &= IsActiveCriteria_ & vbCrLf

            Dim SqlAll_ As String = ""
            SqlAll_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlAll_ &= "SELECT * FROM " & vbCrLf
            ' The same outer wrapping as in Select_All. Where_ is appended after "WHERE (1=1)" and
            ' needs its own leading AND or OR.
            SqlAll_ &= "(" & SqlView_ & ")Q" & vbCrLf
            SqlAll_ &= "WHERE (1=1) " & vbCrLf
            SqlAll_ &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SqlAll_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SqlAll_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SqlAll_ &= vbCrLf

            Sql_Connection.Open()
            Sql_Command.Connection = Sql_Connection
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = SqlAll_
            Sql_Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            Da.SelectCommand = Sql_Command
            Da.Fill(Ds)

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
            Throw
        Finally
            Sql_Command.Dispose()
            Da.Dispose()
            If Sql_Connection.State = ConnectionState.Open Then Sql_Connection.Close()
        End Try

        Return Ds.Tables(0)
    End Function
    ''' <summary></summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_New_SortIndex() As Decimal

        ' Starts at 1, so if the query throws, the error is recorded in Err_ and 1 is still
        ' returned.
        Dim NewSortIndex_ As Int64 = 1
        Dim Sql_Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try

            Dim SqlAll_ As String = ""
            SqlAll_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' Returns the company's highest SortIndex plus one. For example, existing values 3 and
            ' 7 give 8. With no rows, MAX is NULL, ISNULL turns it into 0, and the result is 1.
            ' Inactive rows are counted as well, because there is no IsActive filter.
            SqlAll_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            SqlAll_ &= "FROM " & TableName_ & " A" & vbCrLf
            SqlAll_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SqlAll_ &= vbCrLf

            Sql_Connection.Open()
            Sql_Command.Connection = Sql_Connection
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = SqlAll_
            Sql_Command.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

            ' ExecuteScalar reads the single computed value, and GetNumericValue is given 1 as its
            ' fallback argument.
            NewSortIndex_ = WelmeviaValidation.Validating.GetNumericValue(Sql_Command.ExecuteScalar(), 1)

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            ' The connection is closed in Finally whether the query succeeded or not.
            Sql_Command = Nothing
            If Sql_Connection.State = ConnectionState.Open Then Sql_Connection.Close()
        End Try

        Return NewSortIndex_
    End Function

    ''' <summary></summary>
    ''' <param name="RowName_"></param>
    ''' <param name="RowID_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsUnique_RowName( _
                                     ByVal RowName_ As String, _
                                     ByVal RowID_ As Long _
                                ) As Boolean
        ' Stays False if the query throws. An error therefore reads as "not unique" and keeps the
        ' save blocked, while the reason is left in Err_.
        Dim IsUnique_ As Boolean = False
        Dim Sql_Connection As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim Sql_Command As New SqlClient.SqlCommand
        Try

            Dim SqlAll_ As String = ""
            SqlAll_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlAll_ &= "SELECT COUNT(*) " & vbCrLf
            SqlAll_ &= "FROM GN_AddressType A" & vbCrLf
            SqlAll_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Matches the name as given and also its GetFarsi and GetArabic forms. A stored name
            ' that equals any of the three variants counts as a duplicate within the current
            ' company, including inactive rows.
            SqlAll_ &= "AND ((A.RowName = @RowName)" & vbCrLf
            SqlAll_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
            SqlAll_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
            SqlAll_ &= "AND (A.RowID <> @RowID)" & vbCrLf
            SqlAll_ &= vbCrLf

            Sql_Connection.Open()
            Sql_Command.Connection = Sql_Connection
            ' CommandTimeout is measured in seconds, so this count may run for up to 2000 seconds
            ' before timing out.
            Sql_Command.CommandTimeout = 2000
            Sql_Command.CommandType = CommandType.Text
            Sql_Command.CommandText = SqlAll_
            With Sql_Command
                .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowName", RowName_)
                ' The three name parameters are all derived from the same RowName_, and the query
                ' compares each against A.RowName with OR.
                .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                .Parameters.AddWithValue("@RowID", RowID_)
            End With
            ' Excluding the row's own RowID lets an edit keep its name. For example, if row 5 is
            ' named X, checking X with RowID_ 5 counts 0 and is unique, while checking X with
            ' RowID_ 9 counts 1 and is not. For a row not yet inserted, pass a RowID that matches
            ' no row.
            Dim Count_ As Int64 = WelmeviaValidation.Validating.GetNumericValue(Sql_Command.ExecuteScalar(), 0)
            If Count_ = 0 Then
                IsUnique_ = True
            Else
                IsUnique_ = False
            End If

        Catch Sql_Exception As SqlClient.SqlException
            Err_.ErrDesc = Sql_Exception.Message
            Err_.ErrNumber = Err.Number & "/" & Sql_Exception.ErrorCode
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Catch Exception As Exception
            Err_.ErrDesc = Err.Description
            Err_.ErrNumber = Err.Number
            Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
        Finally
            Sql_Command = Nothing
            If Sql_Connection.State = ConnectionState.Open Then Sql_Connection.Close()
        End Try
        Return IsUnique_
    End Function

    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <param name="IsShowErrMsg_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        ' Existence of the row is the only condition checked before an edit. Because
        ' Select_By_RowID rethrows, a database failure propagates out of this method instead of
        ' returning False.
        Dim IsSuccess As Boolean = False
        ' Clears Err_ first so that a message left by an earlier call is not shown or read as this
        ' check's result.
        Err_.ClearErr()
        ' Uses the zero-row table that Select_By_RowID returns for a missing RowID. When the row
        ' is absent, a fixed message is placed in Err_.ErrDesc for MsgErr or the caller to use.
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            IsSuccess = True
        End If

        ' The message is shown only when the check failed and the caller asked for it. With
        ' IsShowErrMsg_ False, the caller gets False and can read Err_.ErrDesc itself.
        If IsSuccess = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return IsSuccess
    End Function
    ''' <summary></summary>
    ''' <param name="RowID_"></param>
    ''' <param name="IsShowErrMsg_"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

        ' Mirrors CanEdit. It succeeds only when the row still exists, and no check for dependent
        ' rows in other tables is made before a delete.
        Dim IsSuccess As Boolean = False
        Err_.ClearErr()
        ' A missing row puts the delete-specific fixed message into Err_.ErrDesc, and MsgErr shows
        ' it below when IsShowErrMsg_ is True.
        If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            IsSuccess = True
        End If

        If IsSuccess = False And IsShowErrMsg_ = True Then
            Err_.MsgErr()
        End If

        Return IsSuccess
    End Function

End Class
End Namespace
