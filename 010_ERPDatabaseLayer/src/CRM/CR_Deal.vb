Imports System.Data.SqlClient

Namespace CRM
''' <summary>
''' Data-access class for the CR_Deal table. The write methods (Insert_, Update_, Update_SortIndex,
''' Delete_) run on the Connection and Transaction the caller assigns, so several writes can share
''' one transaction. The read methods open and close their own connection from
''' ERP_Common.PublicVariables.CnString. Every Try block catches all exceptions, writes the reason
''' into the shared ERP_Common.PublicVariables.Err_ object and lets the method return its default
''' (False, -1, "", 1 or an empty table). Callers must check the return value and read Err_ for the
''' cause.
''' </summary>
Public Class CR_Deal
    ''' <summary>
    ''' Prefix for the ErrRutine value recorded on failure. Each method appends its own name, so a
    ''' failed insert records "ERP_DatabaseLayer.CRM.CR_Deal.Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Deal."
    ''' <summary>
    ''' Table name handed to the shared command builders in Insert_, Update_, Update_SortIndex,
    ''' Delete_ and Select_By_RowID. The hand-written queries further down spell CR_Deal literally,
    ''' so renaming the table means changing both places.
    ''' </summary>
    Public Const TableName_ As String = "CR_Deal"

    '-------------------- Columns_Of_CR_Deal
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Each constant's value is its column name. The constants are used as field lists for the
    ''' builders and are spliced into WHERE text, so editing a value changes the SQL sent.
    ''' GN_Company_ID is filled by Insert_ from the current company and is never changed by Update_.
    ''' Every company-scoped query filters on it.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    ''' <summary>
    ''' Required stage reference. It is a Long parameter in Insert_ and Update_ with no -1 to NULL
    ''' mapping, so whatever number the caller passes is stored as is.
    ''' </summary>
    Public Const CR_DealStage_ID As String = "CR_DealStage_ID"
    ''' <summary>
    ''' Owner user of the deal. CanEdit and CanDelete compare it with the current user when the
    ''' caller lacks the broader access right.
    ''' </summary>
    Public Const SC_UserInfo_ID_DealOwner As String = "SC_UserInfo_ID_DealOwner"
    ''' <summary>
    ''' The optional references CR_DealType_ID, CR_WonReason_ID, CR_LostReason_ID,
    ''' CR_OriginalSource_ID and CR_Fix_PriorityType_ID are stored as NULL when the caller passes
    ''' -1. The Get_ readers return -1 for NULL, so the value round-trips with the same meaning.
    ''' </summary>
    Public Const CR_DealType_ID As String = "CR_DealType_ID"
    Public Const CR_WonReason_ID As String = "CR_WonReason_ID"
    Public Const CR_LostReason_ID As String = "CR_LostReason_ID"
    Public Const CR_OriginalSource_ID As String = "CR_OriginalSource_ID"
    Public Const CR_Fix_PriorityType_ID As String = "CR_Fix_PriorityType_ID"
    ''' <summary>
    ''' User-visible deal code. IsUnique_RowCode checks it per company, and Get_New_RowCode proposes
    ''' the next purely numeric value.
    ''' </summary>
    Public Const RowCode As String = "RowCode"
    ''' <summary>
    ''' Derived from RowCode by a shared helper on every Insert_ and Update_. It is never taken from
    ''' the caller, so it stays in step with RowCode.
    ''' </summary>
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const DealName As String = "DealName"
    Public Const DealDescribe As String = "DealDescribe"
    Public Const Amount As String = "Amount"
    ''' <summary>
    ''' Close date as text. The display script in Select_All cuts it by position (characters 1-4,
    ''' 6-7, 9-10), so it is expected in a fixed yyyy/mm/dd-like layout.
    ''' </summary>
    Public Const CloseFDate As String = "CloseFDate"
    ''' <summary>
    ''' DateTime produced from CloseFDate by the shared date converter at write time. Select_All
    ''' uses it for weekday, day-of-year and week parts.
    ''' </summary>
    Public Const CloseMDate As String = "CloseMDate"
    ''' <summary>
    ''' Filtered by Select_All through the CR_IsDealClosed enum.
    ''' </summary>
    Public Const IsDealClosed As String = "IsDealClosed"
    ''' <summary>
    ''' Ordering key. It is the default ORDER BY of the select methods, is proposed by
    ''' Get_New_SortIndex and can be rewritten alone by Update_SortIndex.
    ''' </summary>
    Public Const SortIndex As String = "SortIndex"
    ''' <summary>
    ''' Not part of the Insert_ field list, so a new row gets whatever the table supplies. Only
    ''' Update_ sets it.
    ''' </summary>
    Public Const IsActive As String = "IsActive"
    Public Const RowDesc As String = "RowDesc"
    ''' <summary>
    ''' InsertedBy and UpdatedBy hold the current user's RowID at write time. Select_All resolves
    ''' both to names through SC_UserInfo.
    ''' </summary>
    Public Const InsertedBy As String = "InsertedBy"
    Public Const UpdatedBy As String = "UpdatedBy"
    ''' <summary>
    ''' The date and time stamp columns are strings produced on the client by the shared date and
    ''' time helpers when the write runs.
    ''' </summary>
    Public Const FDateInsert As String = "FDateInsert"
    Public Const FDateUpdate As String = "FDateUpdate"
    Public Const FTimeInsert As String = "FTimeInsert"
    Public Const FTimeUpdate As String = "FTimeUpdate"
    ''' <summary>
    ''' Not listed by Insert_, so its value comes from the table.
    ''' </summary>
    Public Const InsertServerDateTime As String = "InsertServerDateTime"
    ''' <summary>
    ''' Set by Update_ from the server clock, not the client.
    ''' </summary>
    Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
    ''' <summary>
    ''' Incremented by Update_ only. Update_SortIndex leaves it unchanged.
    ''' </summary>
    Public Const RowUpdateVersion As String = "RowUpdateVersion"
    ''' <summary>
    ''' Taken from the caller on Insert_ and never rewritten by Update_.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

    ''' <summary>
    ''' Transaction attached to every write command. If the connection has a pending transaction,
    ''' ADO.NET requires this to be that transaction or the command will not execute.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
    End Property
    Private Transaction_ As SqlTransaction

    ''' <summary>
    ''' Connection used by the write methods. They neither open nor close it, so it must be open
    ''' before a write and stays the caller's to close.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
    End Property
    Private Connection_ As SqlConnection

    ''' <summary>
    ''' Constructor for write use. It binds every write made through this instance to the caller's
    ''' connection and transaction.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. The read methods still work because they open
    ''' their own connections. The writes fail inside their Try and return False until Connection is
    ''' assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Inserts one deal. It maps the -1 "none" value of the five optional references to NULL and
    ''' adds the current company, current user and client date and time stamps. It then has the
    ''' shared builder produce an INSERT from parallel field and value arrays and runs it on the
    ''' assigned Connection and Transaction. Returns True once ExecuteNonQuery completes. RowID,
    ''' IsActive, InsertServerDateTime and RowUpdateVersion are not listed and come from the table.
    ''' </summary>
    Public Function Insert_(ByVal CR_DealStage_ID_ As Long, _
                            ByVal CR_DealType_ID_ As Object, _
                            ByVal SC_UserInfo_ID_DealOwner_ As Long, _
                            ByVal CR_WonReason_ID_ As Object, _
                            ByVal CR_LostReason_ID_ As Object, _
                            ByVal CR_OriginalSource_ID_ As Object, _
                            ByVal CR_Fix_PriorityType_ID_ As Object, _
                            ByVal RowCode_ As String, _
                            ByVal DealName_ As String, _
                            ByVal DealDescribe_ As String, _
                            ByVal Amount_ As Decimal, _
                            ByVal CloseFDate_ As String, _
                            ByVal IsDealClosed_ As Boolean, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal UniqueIdentifierValue_ As String) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Converted before anything is sent. If the conversion throws, the generic Catch
            ' records it and no row is written.
            Dim CloseMDate_ As DateTime = WelmeviaLibrary.FarsiDate.En_Date(CloseFDate_)

            ' The optional IDs are typed Object so they can carry DBNull.Value into the value
            ' array. For example, CR_DealType_ID_ = -1 is stored as NULL, while 3 is stored as 3.
            If CR_DealType_ID_ = -1 Then
                CR_DealType_ID_ = DBNull.Value
            End If

            If CR_WonReason_ID_ = -1 Then
                CR_WonReason_ID_ = DBNull.Value
            End If

            If CR_LostReason_ID_ = -1 Then
                CR_LostReason_ID_ = DBNull.Value
            End If

            If CR_OriginalSource_ID_ = -1 Then
                CR_OriginalSource_ID_ = DBNull.Value
            End If

            ' Same rule as the four checks above. CR_DealStage_ID_ and SC_UserInfo_ID_DealOwner_
            ' are Long and get no such mapping, so -1 in them would be stored as -1.
            If CR_Fix_PriorityType_ID_ = -1 Then
                CR_Fix_PriorityType_ID_ = DBNull.Value
            End If

            ' The helper receives the code and the number 10. Its result is stored alongside
            ' RowCode and is recomputed again by Update_.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

            ' Company and user come from the process-wide current session rather than from
            ' parameters. A row is always stamped with whichever company and user are active when
            ' Insert_ runs.
            Dim GN_Company_ID_ As Integer = ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID
            Dim CurrentUserInfo_RowID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            ' Both stamps are taken on the client at call time, unlike UpdateServerDateTime, which
            ' Update_ takes from the server.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' Fields_ and Values_ are parallel: element i of Values_ is written to the column
            ' named at element i of Fields_. For example, index 18 pairs InsertedBy with
            ' CurrentUserInfo_RowID_. Any added column must go into both arrays at the same
            ' position, or values land in the wrong columns.
            Dim Fields_ As Object() = _
               {GN_Company_ID, _
                CR_DealStage_ID, _
                CR_DealType_ID, _
                DealName, _
                DealDescribe, _
                CloseFDate, _
                CloseMDate, _
                IsDealClosed, _
                CR_OriginalSource_ID, _
                CR_Fix_PriorityType_ID, _
                Amount, _
                SC_UserInfo_ID_DealOwner, _
                CR_WonReason_ID, _
                CR_LostReason_ID, _
                RowCode, _
                RowCodeSort, _
                SortIndex, _
                RowDesc, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert, _
                UniqueIdentifierValue}
            ' Values keep their .NET types (Long, Decimal, Boolean, DateTime, String, DBNull), and
            ' the builder turns them into the command's parameters or text.
            Dim Values_ As Object() = _
               {GN_Company_ID_, _
                CR_DealStage_ID_, _
                CR_DealType_ID_, _
                DealName_, _
                DealDescribe_, _
                CloseFDate_, _
                CloseMDate_, _
                IsDealClosed_, _
                CR_OriginalSource_ID_, _
                CR_Fix_PriorityType_ID_, _
                Amount_, _
                SC_UserInfo_ID_DealOwner_, _
                CR_WonReason_ID_, _
                CR_LostReason_ID_, _
                RowCode_, _
                RowCodeSort_, _
                SortIndex_, _
                RowDesc_, _
                CurrentUserInfo_RowID_, _
                FDateInsert_, _
                FTimeInsert_, _
                UniqueIdentifierValue_}

            ' From here cmd is the builder's command, carrying the INSERT text and its values. The
            ' Finally block disposes this object.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
            ' Connection and transaction are attached after building because the builder is only
            ' given the table, fields and values.
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' The affected-row count is not examined. Success means only that no exception was
            ' raised.
            cmd.ExecuteNonQuery()

            RetVal = True
        Catch SQLExc As SqlException
            ' For SQL errors, ErrNumber becomes the text "VB error number/SqlException.ErrorCode",
            ' joined by a slash.
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
        Finally
            ' Disposes only the command. The connection belongs to the caller and is left open.
            cmd.Dispose()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Rewrites every editable column of the row whose RowID is RowID_, including IsActive. It
    ''' stamps UpdatedBy, the client update date and time, the server update time and a bumped
    ''' RowUpdateVersion. Company, insert stamps, InsertedBy and UniqueIdentifierValue are left as
    ''' stored. The -1 to NULL rule is the same as in Insert_. Returns True even when no row has
    ''' RowID_, because zero affected rows raise no exception.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                            ByVal CR_DealStage_ID_ As Long, _
                            ByVal CR_DealType_ID_ As Object, _
                            ByVal SC_UserInfo_ID_DealOwner_ As Long, _
                            ByVal CR_WonReason_ID_ As Object, _
                            ByVal CR_LostReason_ID_ As Object, _
                            ByVal CR_OriginalSource_ID_ As Object, _
                            ByVal CR_Fix_PriorityType_ID_ As Object, _
                            ByVal RowCode_ As String, _
                            ByVal DealName_ As String, _
                            ByVal DealDescribe_ As String, _
                            ByVal Amount_ As Decimal, _
                            ByVal CloseFDate_ As String, _
                            ByVal IsDealClosed_ As Boolean, _
                            ByVal SortIndex_ As Decimal, _
                            ByVal RowDesc_ As String, _
                            ByVal IsActive_ As Boolean) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            ' Converted first, as in Insert_, so a conversion failure aborts before any SQL is
            ' sent.
            Dim CloseMDate_ As DateTime = WelmeviaLibrary.FarsiDate.En_Date(CloseFDate_)

            If CR_DealType_ID_ = -1 Then
                CR_DealType_ID_ = DBNull.Value
            End If

            If CR_WonReason_ID_ = -1 Then
                CR_WonReason_ID_ = DBNull.Value
            End If

            If CR_LostReason_ID_ = -1 Then
                CR_LostReason_ID_ = DBNull.Value
            End If

            If CR_OriginalSource_ID_ = -1 Then
                CR_OriginalSource_ID_ = DBNull.Value
            End If

            If CR_Fix_PriorityType_ID_ = -1 Then
                CR_Fix_PriorityType_ID_ = DBNull.Value
            End If

            ' Recomputed so an edited RowCode never leaves a stale RowCodeSort behind.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 10)

            ' UpdatedBy always records the current session user, whoever owns the deal.
            Dim CurrentUserInfo_RowID_ As Integer = ERP_Common.PublicVariables.CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values are SQL text behind a marker prefix, not data. When the builder
            ' treats marked text as an expression, the row gets the server's current time and its
            ' existing version plus one, so 4 becomes 5.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The same parallel-array rule as Insert_ applies, with 23 pairs here. IsActive comes
            ' first, and the two marked expressions sit at the last two positions in both arrays.
            Dim Fields_ As Object() = _
               {IsActive, _
                CR_DealStage_ID, _
                CR_DealType_ID, _
                DealName, _
                DealDescribe, _
                CloseFDate, _
                CloseMDate, _
                IsDealClosed, _
                CR_OriginalSource_ID, _
                CR_Fix_PriorityType_ID, _
                Amount, _
                SC_UserInfo_ID_DealOwner, _
                CR_WonReason_ID, _
                CR_LostReason_ID, _
                RowCode, _
                RowCodeSort, _
                SortIndex, _
                RowDesc, _
                UpdatedBy, _
                FDateUpdate, _
                FTimeUpdate, _
                UpdateServerDateTime, _
                RowUpdateVersion}
            Dim Values_ As Object() = _
               {IsActive_, _
                CR_DealStage_ID_, _
                CR_DealType_ID_, _
                DealName_, _
                DealDescribe_, _
                CloseFDate_, _
                CloseMDate_, _
                IsDealClosed_, _
                CR_OriginalSource_ID_, _
                CR_Fix_PriorityType_ID_, _
                Amount_, _
                SC_UserInfo_ID_DealOwner_, _
                CR_WonReason_ID_, _
                CR_LostReason_ID_, _
                RowCode_, _
                RowCodeSort_, _
                SortIndex_, _
                RowDesc_, _
                CurrentUserInfo_RowID_, _
                FDateUpdate_, _
                FTimeUpdate_, _
                UpdateServerDateTime_, _
                RowUpdateVersion_}

            ' Expands to "(RowID = @RowID)". Only the parameter name goes into the text, and the
            ' value is attached after the builder returns.
            Dim where_ As String = "(" & RowID & " = @" & RowID & ")"

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, where_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            ' Must be added after the builder call, since the builder only knows the field and
            ' value arrays. Without it, execution fails for the undeclared @RowID.
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            RetVal = True
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Changes only SortIndex of one row. It sets no UpdatedBy, update stamps or RowUpdateVersion,
    ''' so reordering leaves the row's update trail as it was. It reports True even when RowID_
    ''' matches no row.
    ''' </summary>
    Public Function Update_SortIndex(ByVal RowID_ As Long, _
                                     ByVal SortIndex_ As Decimal) As Boolean

        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim Fields_ As Object() = _
               {SortIndex}
            Dim Values_ As Object() = _
               {SortIndex_}

            ' Same fixed condition text as Update_, with the value bound after building.
            Dim where_ As String = "(" & RowID & " = @" & RowID & ")"

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, where_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            cmd.ExecuteNonQuery()

            RetVal = True
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Deletes the row matched by the single RowID/RowID_ pair, which the builder turns into the
    ''' condition. It runs on the caller's Connection and Transaction. It does no existence or
    ''' ownership check itself (those rules live in CanDelete), and a RowID_ that matches nothing
    ''' still returns True.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim cmd As New SqlClient.SqlCommand
        Try
            Dim fields_ As Object() = {RowID}
            Dim Values_ As Object() = {RowID_}

            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, fields_, Values_)
            cmd.Connection = Connection_
            cmd.Transaction = Transaction_
            cmd.ExecuteNonQuery()

            RetVal = True
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
        Finally
            cmd.Dispose()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Reads every column of one row, with no joins and no company filter, on a fresh connection
    ''' outside the Transaction property. A failed read and a missing row both yield an empty
    ''' DataTable. CanEdit and CanDelete therefore treat both the same way.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim Dt As New DataSet
        Dim adp As New SqlClient.SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            cnn.Open()

            ' The builder receives the table and the condition text "RowID = @RowID". The value is
            ' bound on the next lines.
            cmd = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            cmd.Connection = cnn
            cmd.Parameters.AddWithValue("@RowID", RowID_)

            adp.SelectCommand = cmd
            adp.Fill(Dt)
        Catch SQLExc As SqlClient.SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
        Finally
            cmd.Dispose()
            adp.Dispose()
            ' Closes only when Open, since Open itself may have been the step that failed.
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        ' If Fill never ran, the DataSet has no tables and a new empty table is returned, so
        ' callers can always read Rows.Count.
        Return If(Dt.Tables.Count > 0, Dt.Tables(0), New DataTable)
    End Function


    ''' <summary>
    ''' Runs the grid query for deals of the current company, joined to the lookup tables for
    ''' display names. It also builds a second, unexecuted display script with captioned columns and
    ''' close-date breakdowns, in which parameters are replaced by literal values. The executed rows
    ''' go to dt and the script to SELECT_. An ID argument of -1 means no filter for that column.
    ''' Where_ and SortFileds_ are raw SQL applied over the derived table Q, so they must use Q's
    ''' column names.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                               ByVal CR_IsDealClosed_ As ERP_Common.Enums.CR_IsDealClosed, _
                               ByVal SearchDocs_ As ERP_Common.Enums.SearchDocs, _
                               ByVal FDate_FieldName_ As String, _
                               ByVal FDate_1_ As String, _
                               ByVal FDate_2_ As String, _
                               ByVal DocNo_FieldName_ As String, _
                               ByVal DocNo_1_ As String, _
                               ByVal DocNo_2_ As String, _
                               ByVal SC_UserInfo_ID_DealOwner_ As Long, _
                               ByVal CR_DealType_ID_ As Long, _
                               ByVal CR_WonReason_ID_ As Long, _
                               ByVal CR_LostReason_ID_ As Long, _
                               ByVal CR_OriginalSource_ID_ As Long, _
                               ByVal CR_Fix_PriorityType_ID_ As Integer, _
                               ByVal Where_ As String, _
                               ByVal SortFileds_ As String) As ERP_Common.General.SelectOutPuts

        Dim RetVal As New ERP_Common.General.SelectOutPuts

        Dim Dt As New DataTable
        Dim adp As New SqlClient.SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            ' Maps the enum to an extra condition. All, or any value not listed, adds nothing.
            Dim DocStatus_Active_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    DocStatus_Active_ = ""
                Case ERP_Common.Enums.IsActive.True_
                    DocStatus_Active_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False_
                    DocStatus_Active_ = "and (A.IsActive=0)"
            End Select

            ' Same pattern for the closed flag. CloseDeal keeps IsDealClosed = 1 and OpenDeal
            ' keeps 0.
            Dim CR_IsDealClosed_Active_ As String = ""
            Select Case CR_IsDealClosed_
                Case ERP_Common.Enums.CR_IsDealClosed.All
                    CR_IsDealClosed_Active_ = ""
                Case ERP_Common.Enums.CR_IsDealClosed.CloseDeal
                    CR_IsDealClosed_Active_ = "and (A.IsDealClosed=1)"
                Case ERP_Common.Enums.CR_IsDealClosed.OpenDeal
                    CR_IsDealClosed_Active_ = "and (A.IsDealClosed=0)"
            End Select

            Dim SELECT_ As String = ""
            ' A.* keeps every stored column. The lines after it add *_N display names that the
            ' outer query and the script refer to by these exact aliases.
            SELECT_ &= "SELECT A.*" & vbCrLf
            SELECT_ &= ",DS.RowName AS CR_DealStage_ID_N" & vbCrLf
            SELECT_ &= ",UIO.RowName AS SC_UserInfo_ID_DealOwner_N" & vbCrLf
            SELECT_ &= ",DT.RowName AS CR_DealType_ID_N" & vbCrLf
            SELECT_ &= ",WR.RowName AS CR_WonReason_ID_N" & vbCrLf
            SELECT_ &= ",LR.RowName AS CR_LostReason_ID_N" & vbCrLf
            SELECT_ &= ",OS.RowName AS CR_OriginalSource_ID_N" & vbCrLf
            ' The priority lookup is read from its Caption column, not RowName like the other
            ' lookups.
            SELECT_ &= ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & vbCrLf
            ' Counts only active comment links for each deal. COUNT yields 0 for deals without
            ' comments, so the column is never NULL.
            SELECT_ &= ",CountComment = (SELECT COUNT(CDA.RowID) FROM CR_CommentDealAssociation CDA WHERE (CDA.CR_Deal_ID = A.RowID) AND (CDA.IsActive = 1))" & vbCrLf
            SELECT_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            SELECT_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

            ' LEFT JOINs keep deals whose optional references are NULL. For example, a deal with
            ' no won reason is still listed, with CR_WonReason_ID_N as NULL.
            SELECT_ &= "FROM CR_Deal A " & vbCrLf
            SELECT_ &= "LEFT JOIN CR_DealStage DS ON A.CR_DealStage_ID = DS.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN SC_UserInfo UIO ON A.SC_UserInfo_ID_DealOwner = UIO.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN CR_DealType DT ON A.CR_DealType_ID = DT.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN CR_WonReason WR ON A.CR_WonReason_ID = WR.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN CR_LostReason LR ON A.CR_LostReason_ID = LR.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN CR_OriginalSource OS ON A.CR_OriginalSource_ID = OS.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN CR_Fix_PriorityType FPT ON A.CR_Fix_PriorityType_ID = FPT.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

            ' The always-true condition lets every later fragment, including the caller's text,
            ' start with AND.
            SELECT_ &= "WHERE (1=1)" & vbCrLf

            ' The company filter is always applied. The deal owner and the other IDs below only
            ' filter when their argument is not -1.
            SELECT_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' Example: DealOwner = 7 with every other ID -1 adds only this line. The executed
            ' parameters for the skipped filters are still supplied but never referenced.
            If SC_UserInfo_ID_DealOwner_ <> -1 Then
                SELECT_ &= "AND (A.SC_UserInfo_ID_DealOwner = @SC_UserInfo_ID_DealOwner)" & vbCrLf
            End If
            If CR_DealType_ID_ <> -1 Then
                SELECT_ &= "AND (A.CR_DealType_ID = @CR_DealType_ID)" & vbCrLf
            End If
            If CR_OriginalSource_ID_ <> -1 Then
                SELECT_ &= "AND (A.CR_OriginalSource_ID = @CR_OriginalSource_ID)" & vbCrLf
            End If
            If CR_Fix_PriorityType_ID_ <> -1 Then
                SELECT_ &= "AND (A.CR_Fix_PriorityType_ID = @CR_Fix_PriorityType_ID)" & vbCrLf
            End If
            If CR_WonReason_ID_ <> -1 Then
                SELECT_ &= "AND (A.CR_WonReason_ID = @CR_WonReason_ID)" & vbCrLf
            End If

            If CR_LostReason_ID_ <> -1 Then
                SELECT_ &= "AND (A.CR_LostReason_ID = @CR_LostReason_ID)" & vbCrLf
            End If
            ' FDate adds an inclusive BETWEEN on the caller-named column using @FDate_1 and
            ' @FDate_2. DocNo does the same with @DocNo_1 and @DocNo_2, and Cancel adds nothing.
            ' On text columns BETWEEN compares strings, so a range only behaves numerically when
            ' the values share one zero-padded layout.
            Select Case SearchDocs_
                Case ERP_Common.Enums.SearchDocs.FDate
                    SELECT_ &= "AND (" & FDate_FieldName_ & " BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.DocNo
                    SELECT_ &= "AND (" & DocNo_FieldName_ & " BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                Case ERP_Common.Enums.SearchDocs.Cancel
            End Select

            ' The closed and active filters come last inside the inner query. An empty filter adds
            ' only a blank line.
            SELECT_ &= CR_IsDealClosed_Active_ & vbCrLf
            SELECT_ &= DocStatus_Active_ & vbCrLf

            Dim SelectQuery As String = ""
            ' Lets this read run without waiting on locks held by other sessions. The price is
            ' that rows from uncommitted transactions can appear in the result.
            SelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' The inner query is wrapped as derived table Q so the caller's Where_ and ORDER BY
            ' can name computed aliases such as CR_DealStage_ID_N or CountComment. Those aliases
            ' are not visible in the inner WHERE.
            SelectQuery &= "SELECT * FROM " & vbCrLf
            SelectQuery &= "(" & SELECT_ & ")Q" & vbCrLf
            SelectQuery &= "WHERE (1=1) " & vbCrLf
            ' Appended unchanged after "WHERE (1=1)", so a non-empty Where_ is expected to begin
            ' with AND or OR.
            SelectQuery &= Where_ & vbCrLf
            ' An empty or blank SortFileds_ falls back to SortIndex ascending. A Nothing value
            ' throws on Trim, which the generic Catch records, and dt comes back empty.
            If SortFileds_.Trim.Length > 0 Then
                SelectQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SelectQuery &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SelectQuery &= vbCrLf

            ' Builds a separate display script over the same inner query. It is returned to the
            ' caller and not executed here, and it omits the isolation-level statement used by the
            ' executed query.
            RetVal.SELECT_ &= vbCrLf
            RetVal.SELECT_ &= "SELECT TOP(999999999) " & "  " & vbCrLf
            RetVal.SELECT_ &= " RowID AS [کد سیستمی] " & vbCrLf
            RetVal.SELECT_ &= vbCrLf

            ' These columns slice CloseFDate by character position: 1-4 for the year, 6-7 for the
            ' month, 9-10 for the day, and 1-7 for year and month. A value shaped yyyy/mm/dd
            ' yields "yyyy", "mm", "dd" and "yyyy/mm". Other layouts produce misaligned pieces.
            RetVal.SELECT_ &= ",CloseFDate AS [تاریخ تخمینی بستن توافق] " & vbCrLf

            RetVal.SELECT_ &= ",SUBSTRING(CloseFDate,1, 4) AS [سال تخمینی بستن توافق]" & vbCrLf

            ' Each block of three month numbers maps to one season caption. Month text outside
            ' '01'-'12' matches no WHEN, and with no ELSE the column is NULL.
            RetVal.SELECT_ &= ",CASE " & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 'بهار'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 'بهار'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 'بهار'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf
            RetVal.SELECT_ &= "END AS [فصل تخمینی بستن توافق]" & vbCrLf

            ' Numeric season for sorting: '01'-'03' gives 1, '04'-'06' gives 2, '07'-'09' gives 3
            ' and '10'-'12' gives 4. For example, month '08' gives 3.
            RetVal.SELECT_ &= ",CASE " & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 1" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 1" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 1" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 2" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 2" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 2" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 3" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 3" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 3" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 4" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 4" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 4" & vbCrLf
            RetVal.SELECT_ &= "END AS [عدد فصل تخمینی بستن توافق]" & vbCrLf

            ' One caption per month number, '01' through '12'. Other values give NULL.
            RetVal.SELECT_ &= ",CASE " & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '04' THEN 'تیر'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '07' THEN 'مهر'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '08' THEN 'آبان'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '09' THEN 'آذر'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '10' THEN 'دی'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN SUBSTRING(CloseFDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf
            RetVal.SELECT_ &= "END AS [نام ماه تخمینی بستن توافق]" & vbCrLf

            RetVal.SELECT_ &= ",SUBSTRING(CloseFDate,6, 2) AS [عدد ماه تخمینی بستن توافق]" & vbCrLf

            RetVal.SELECT_ &= ",SUBSTRING(CloseFDate,9, 2) AS [روز تخمینی بستن توافق]" & vbCrLf

            RetVal.SELECT_ &= ",SUBSTRING(CloseFDate,1, 7) AS [سال و ماه تخمینی بستن توافق]" & vbCrLf

            ' DATENAME returns weekday names in the session's language. These English comparisons
            ' only match when that language yields English names; otherwise every WHEN fails and
            ' the column is NULL.
            RetVal.SELECT_ &= ",CASE " & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Saturday' THEN 'شنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Sunday' THEN 'یکشنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Monday' THEN 'دو شنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Friday' THEN 'جمعه'" & vbCrLf
            RetVal.SELECT_ &= "END AS [نام روز هفته تخمینی بستن توافق]" & vbCrLf

            ' Weekday number as two-character text, counting Saturday as '01' through Friday as
            ' '07'. The week's start here does not depend on the server's DATEFIRST setting.
            RetVal.SELECT_ &= ",CASE " & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Saturday' THEN '01'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Sunday' THEN '02'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Monday' THEN '03'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Tuesday' THEN '04'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Wednesday' THEN '05'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Thursday' THEN '06'" & vbCrLf
            RetVal.SELECT_ &= vbTab & "WHEN DATENAME(dw,CloseMDate) = 'Friday' THEN '07'" & vbCrLf
            RetVal.SELECT_ &= "END AS [عدد روز هفته تخمینی بستن توافق]" & vbCrLf

            ' DATENAME returns text, so day of year and week number come back as strings rather
            ' than integers.
            RetVal.SELECT_ &= ",DATENAME(dy,CloseMDate) AS [روز سال تخمینی بستن توافق]" & vbCrLf
            RetVal.SELECT_ &= ",DATENAME(wk,CloseMDate) AS [هفته تخمینی بستن توافق]" & vbCrLf

            RetVal.SELECT_ &= vbCrLf
            ' The remaining columns caption Q's columns. Each source name must exist in the inner
            ' SELECT_, so renaming an alias there requires the same change here.
            RetVal.SELECT_ &= ",RowCode AS [کد توافق] " & vbCrLf
            RetVal.SELECT_ &= ",DealName AS [نام توافق] " & vbCrLf
            RetVal.SELECT_ &= ",Amount AS [مبلغ تخمینی توافق] " & vbCrLf
            RetVal.SELECT_ &= ",IsDealClosed AS [وضعیت بسته شدن توافق] " & vbCrLf
            RetVal.SELECT_ &= ",CR_DealStage_ID_N AS [مرحلۀ توافق] " & vbCrLf
            RetVal.SELECT_ &= ",SC_UserInfo_ID_DealOwner_N AS [کاربر مالک این توافق] " & vbCrLf
            RetVal.SELECT_ &= ",CR_DealType_ID_N AS [نوع توافق] " & vbCrLf
            RetVal.SELECT_ &= ",CR_WonReason_ID_N AS [دلیل بُرد توافق] " & vbCrLf
            RetVal.SELECT_ &= ",CR_LostReason_ID_N AS [دلیل باخت توافق] " & vbCrLf
            RetVal.SELECT_ &= ",CR_OriginalSource_ID_N AS [منبع آشنایی] " & vbCrLf
            RetVal.SELECT_ &= ",CR_Fix_PriorityType_ID_N AS [اولویت] " & vbCrLf
            RetVal.SELECT_ &= ",CountComment AS [تعداد دیدگاه ها] " & vbCrLf
            RetVal.SELECT_ &= ",SortIndex AS [ترتیب] " & vbCrLf
            RetVal.SELECT_ &= ",IsActive AS [فعال] " & vbCrLf
            RetVal.SELECT_ &= ",RowDesc AS [توضیحات] " & vbCrLf
            RetVal.SELECT_ &= ",InsertedBy_N AS [ثبت کننده] " & vbCrLf
            RetVal.SELECT_ &= ",UpdatedBy_N AS [ویرایش کننده] " & vbCrLf
            RetVal.SELECT_ &= vbCrLf

            ' Uses the same inner query, caller condition and ordering as the executed query, so
            ' the script and dt describe the same rows.
            RetVal.SELECT_ &= "FROM " & vbCrLf
            RetVal.SELECT_ &= "(" & SELECT_ & ")Q" & vbCrLf
            RetVal.SELECT_ &= "WHERE (1=1) " & vbCrLf
            RetVal.SELECT_ &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                RetVal.SELECT_ &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                RetVal.SELECT_ &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            RetVal.SELECT_ &= vbCrLf

            ' Replaces each placeholder with a literal so the script runs without parameters. IDs
            ' are inserted as plain numbers. @AC_FinancialYear_ID never appears in the built text,
            ' but a caller's Where_ may contain it. Replacement is plain text matching, and a
            ' placeholder whose filter was skipped simply finds nothing to replace.
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@AC_FinancialYear_ID", ERP_Common.PublicVariables.CurrentFinancialYearInfo_.RowID), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@SC_UserInfo_ID_DealOwner", SC_UserInfo_ID_DealOwner_), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@CR_DealType_ID", CR_DealType_ID_), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@CR_WonReason_ID", CR_WonReason_ID_), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@CR_LostReason_ID", CR_LostReason_ID_), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@CR_OriginalSource_ID", CR_OriginalSource_ID_), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@CR_Fix_PriorityType_ID", CR_Fix_PriorityType_ID_), "")
            ' Date and document-number values become quoted literals with embedded single quotes
            ' doubled, so O'Neil becomes 'O''Neil'. Document numbers get the N prefix for Unicode.
            ' Appending "" turns a Nothing argument into an empty string first.
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@FDate_1", "'" & (FDate_1_ & "").Replace("'", "''") & "'"), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@FDate_2", "'" & (FDate_2_ & "").Replace("'", "''") & "'"), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@DocNo_1", "N'" & (DocNo_1_ & "").Replace("'", "''") & "'"), "")
            RetVal.SELECT_ = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(RetVal.SELECT_.Replace("@DocNo_2", "N'" & (DocNo_2_ & "").Replace("'", "''") & "'"), "")

            ' The executed query keeps real parameters. All eleven are added whichever ones the
            ' text references, and unreferenced ones are ignored by the server.
            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SelectQuery
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@SC_UserInfo_ID_DealOwner", SC_UserInfo_ID_DealOwner_)
                .Parameters.AddWithValue("@CR_DealType_ID", CR_DealType_ID_)
                .Parameters.AddWithValue("@CR_WonReason_ID", CR_WonReason_ID_)
                .Parameters.AddWithValue("@CR_LostReason_ID", CR_LostReason_ID_)
                .Parameters.AddWithValue("@CR_OriginalSource_ID", CR_OriginalSource_ID_)
                .Parameters.AddWithValue("@CR_Fix_PriorityType_ID", CR_Fix_PriorityType_ID_)
                .Parameters.AddWithValue("@FDate_1", FDate_1_)
                .Parameters.AddWithValue("@FDate_2", FDate_2_)
                .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
            End With
            adp.SelectCommand = cmd
            adp.Fill(Dt)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
        Finally
            cmd.Dispose()
            adp.Dispose()
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        ' Assigned on every path. After a failure it is the empty table created at the top, and
        ' SELECT_ holds whatever was built before the error.
        RetVal.dt = Dt
        Return RetVal
    End Function


    ''' <summary>
    ''' Returns only RowID and SortIndex for the current company's deals, filtered by the active
    ''' enum and the caller's Where_, in the caller's order or by SortIndex. Because Q exposes only
    ''' these two columns, Where_ and SortFileds_ may only name RowID or SortIndex. Together with
    ''' Update_SortIndex, a caller can rewrite the sequence row by row.
    ''' </summary>
    Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                       ByVal Where_ As String, _
                                                       ByVal SortFileds_ As String) As DataTable

        Dim Dt As New DataSet
        Dim adp As New SqlClient.SqlDataAdapter
        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            ' Same active-flag mapping as Select_All. All, or an unlisted value, adds no
            ' condition.
            Dim DocStatus_Active_ As String = ""
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    DocStatus_Active_ = ""
                Case ERP_Common.Enums.IsActive.True_
                    DocStatus_Active_ = "and (A.IsActive=1)"
                Case ERP_Common.Enums.IsActive.False_
                    DocStatus_Active_ = "and (A.IsActive=0)"
            End Select

            Dim SELECT_ As String = ""
            SELECT_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
            SELECT_ &= "FROM CR_Deal A " & vbCrLf
            SELECT_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            SELECT_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            SELECT_ &= "WHERE (1=1)" & vbCrLf
            SELECT_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            SELECT_ &= DocStatus_Active_ & vbCrLf

            Dim SelectQuery As String = ""
            ' Same lock-free read and Q-wrapping pattern as Select_All.
            SelectQuery &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SelectQuery &= "SELECT * FROM " & vbCrLf
            SelectQuery &= "(" & SELECT_ & ")Q" & vbCrLf
            SelectQuery &= "WHERE (1=1) " & vbCrLf
            SelectQuery &= Where_ & vbCrLf
            If SortFileds_.Trim.Length > 0 Then
                SelectQuery &= "ORDER BY " & SortFileds_ & vbCrLf
            Else
                SelectQuery &= "ORDER BY SortIndex ASC" & vbCrLf
            End If
            SelectQuery &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = SelectQuery
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            adp.SelectCommand = cmd
            adp.Fill(Dt)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
        Finally
            cmd.Dispose()
            adp.Dispose()
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        ' Empty table on failure, as in Select_By_RowID.
        Return If(Dt.Tables.Count > 0, Dt.Tables(0), New DataTable)
    End Function


    ''' <summary>
    ''' Proposes MAX(SortIndex) + 1 over the current company's deals, active or not. With no rows,
    ''' ISNULL turns the missing maximum into 0 and the result is 1. Values 1, 2 and 7 give 8. On
    ''' failure the initial 1 is returned. The number is not reserved and reflects only the rows
    ''' visible when the query runs.
    ''' </summary>
    Public Function Get_New_SortIndex() As Decimal
        Dim RetVal As Long = 1
        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            ' The helper supplies 1 when the scalar is missing or not numeric.
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, 1)

        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
        Finally
            ' Only the connection is closed here. The command reference is cleared.
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try
        Return RetVal
    End Function

    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT COUNT(*) " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            ' The three alternatives are parenthesised together so the company and RowID
            ' conditions apply to each of them.
            Query &= "AND ((A.RowCode = @RowCode)" & vbCrLf
            Query &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
            Query &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf
            Query &= "AND (A.RowID <> @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            ' Allows up to 2000 seconds instead of the 30-second default before the query is
            ' abandoned.
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            With cmd
                .Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                .Parameters.AddWithValue("@RowCode", RowCode_)
                ' The Farsi and Arabic variants come from shared helpers. A code that differs from
                ' a stored one only in what those helpers convert is counted as a duplicate.
                .Parameters.AddWithValue("@RowCode_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                .Parameters.AddWithValue("@RowCode_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                .Parameters.AddWithValue("@RowID", RowID_)

                ' COUNT(*) always returns a number. The helper's default 0 only applies if the
                ' scalar cannot be read as numeric.
                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, 0)) = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If
            End With
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowCode"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Reads one column of the row with RowID RowID_, without a company filter, on its own
    ''' connection. A missing row, a NULL value or a failed query all return -1. The single-column
    ''' getters below follow the same pattern.
    ''' </summary>
    Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.InsertedBy " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_InsertedBy"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns -1 both when the row is missing and when the deal has no type. This is the same -1
    ''' that Insert_ and Update_ accept as "none".
    ''' </summary>
    Public Function Get_CR_DealType_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_DealType_ID " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_DealType_ID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_DealType_ID"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' CanEdit and CanDelete compare this value with the current user. A failed read returns -1,
    ''' which the comparison treats as a different owner.
    ''' </summary>
    Public Function Get_SC_UserInfo_ID_DealOwner(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.SC_UserInfo_ID_DealOwner " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_DealOwner"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SC_UserInfo_ID_DealOwner"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' NULL won reason, missing row or error all read as -1.
    ''' </summary>
    Public Function Get_CR_WonReason_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_WonReason_ID " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_WonReason_ID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_WonReason_ID"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' NULL lost reason, missing row or error all read as -1.
    ''' </summary>
    Public Function Get_CR_LostReason_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_LostReason_ID " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_LostReason_ID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_LostReason_ID"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' The stage is required on write, so -1 here points to a missing row or a failed read.
    ''' </summary>
    Public Function Get_CR_DealStage_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_DealStage_ID " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_DealStage_ID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_DealStage_ID"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' NULL source, missing row or error all read as -1.
    ''' </summary>
    Public Function Get_CR_OriginalSource_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.CR_OriginalSource_ID " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_OriginalSource_ID"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_CR_OriginalSource_ID"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Decimal result. -1 means the row was missing, the value was NULL or the read failed; it is
    ''' not a real position.
    ''' </summary>
    Public Function Get_SortIndex(ByVal RowID_ As Long) As Decimal
        Dim RetVal As Decimal = -1

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.SortIndex " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns "" for a missing row, a NULL code or a failed read.
    ''' </summary>
    Public Function Get_RowCode(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.RowCode " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowCode"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Returns "" for a missing row, a NULL name or a failed read.
    ''' </summary>
    Public Function Get_DealName(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.DealName " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DealName"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_DealName"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Returns "" for a missing row, a NULL description or a failed read.
    ''' </summary>
    Public Function Get_RowDesc(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.RowDesc " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(cmd.ExecuteScalar, "")
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowDesc"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowDesc"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' False covers both an inactive deal and a missing or unreadable row. Callers cannot tell
    ''' these apart from the return value alone.
    ''' </summary>
    Public Function Get_IsActive(ByVal RowID_ As Long) As Boolean
        Dim RetVal As Boolean = False

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Query &= "SELECT A.IsActive " & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            Query &= "WHERE (A.RowID = @RowID)" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@RowID", RowID_)
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetBooleanValue(cmd.ExecuteScalar, False)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsActive"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IsActive"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Proposes the next numeric deal code for the current company: the largest code made only of
    ''' digits, plus one. Codes '7', '12', 'A5' and '1e3' give 13, because only '7' and '12'
    ''' qualify. With no qualifying codes the result is "1". The number is returned as text, and
    ''' stays "" when the query fails.
    ''' </summary>
    Public Function Get_New_RowCode() As String
        Dim RetVal As String = ""

        Dim cnn As New SqlClient.SqlConnection(ERP_Common.PublicVariables.CnString)
        Dim cmd As New SqlClient.SqlCommand

        Try
            Dim Query As String = ""
            Query &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            ' ISNUMERIC also accepts forms such as '1e3', '-5' or '.'. The NOT LIKE '%[^0-9]%'
            ' test keeps only digit-only strings, so the CAST to BIGINT never sees those forms;
            ' they become NULL and MAX ignores them.
            Query &= "SELECT ISNULL(MAX(CAST(CASE WHEN V.RowCode NOT LIKE '%[^0-9]%' THEN V.RowCode END AS BIGINT)),0) + 1" & vbCrLf
            Query &= "FROM" & vbCrLf
            Query &= "(" & vbCrLf
            Query &= "SELECT A.RowCode" & vbCrLf
            Query &= "FROM CR_Deal A" & vbCrLf
            ' Pre-filters rows before the stricter digit-only test in the outer CASE. Empty codes
            ' fail ISNUMERIC and are dropped here.
            Query &= "WHERE (ISNUMERIC(A.RowCode) = 1)" & vbCrLf
            Query &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
            Query &= ")V" & vbCrLf
            Query &= vbCrLf

            cnn.Open()
            cmd.Connection = cnn
            cmd.CommandTimeout = 2000
            cmd.CommandType = CommandType.Text
            cmd.CommandText = Query
            cmd.Parameters.AddWithValue("@GN_Company_ID", ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            ' The numeric result is converted to String by this assignment. If ExecuteScalar
            ' throws, the assignment never happens and RetVal stays "".
            RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd.ExecuteScalar, -1)
        Catch SQLExc As SqlException
            ERP_Common.PublicVariables.Err_.ErrDesc = SQLExc.Message
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number & "/" & SQLExc.ErrorCode
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Catch Exc As Exception
            ERP_Common.PublicVariables.Err_.ErrDesc = Err.Description
            ERP_Common.PublicVariables.Err_.ErrNumber = Err.Number
            ERP_Common.PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_New_RowCode"
        Finally
            cmd = Nothing
            If cnn.State = ConnectionState.Open Then cnn.Close()
        End Try

        Return RetVal
    End Function


    ''' <summary>
    ''' Decides whether the current user may edit a deal. The row must exist, and then either the
    ''' access check for code 98012 succeeds or the user is the deal's owner. The reason for a
    ''' refusal is left in Err_ and is shown only when IsShowErrMsg_ is True.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        ' Clears Err_ first, so any description found below was written by calls made inside this
        ' method.
        ERP_Common.PublicVariables.Err_.ClearErr()
        ' A failed read also yields zero rows, so a database error is reported as "not found". The
        ' assignment below overwrites the read's description but keeps its ErrNumber and
        ' ErrRutine.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        ElseIf Not (ERP_DatabaseLayer.General.Functions.IsAccess(98012, False)) AndAlso
               Get_SC_UserInfo_ID_DealOwner(RowID_) <> ERP_Common.PublicVariables.CurrentUserInfo_.RowID Then
            ' AndAlso fetches the owner only when the access check fails. For example, with no
            ' access and current user 7, owner 9 is refused and owner 7 is allowed. The
            ' IsNullOrEmpty test keeps a description already written by the access check or the
            ' owner lookup, and sets the ownership message only when there is none.
            If String.IsNullOrEmpty(ERP_Common.PublicVariables.Err_.ErrDesc) Then ERP_Common.PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf &
                                                      "شما مجوز ویرایش توافقات سایر کاربرها را ندارید"
        Else
            RetVal = True
        End If

        ' The message is shown only for a refusal the caller asked to display. Err_ stays filled
        ' either way for the caller to read.
        If RetVal = False And IsShowErrMsg_ = True Then ERP_Common.PublicVariables.Err_.MsgErr()
        Return RetVal
    End Function

    ''' <summary>
    ''' Same rules as CanEdit for deletion: the row must exist, and the user must either pass the
    ''' access check for code 98013 or own the deal. The missing-row and ownership messages refer to
    ''' deletion.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        ERP_Common.PublicVariables.Err_.ClearErr()
        ' As in CanEdit, a failed read counts as a missing row, and the not-found text replaces
        ' the read's description.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ERP_Common.PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        ElseIf Not (ERP_DatabaseLayer.General.Functions.IsAccess(98013, False)) AndAlso
               Get_SC_UserInfo_ID_DealOwner(RowID_) <> ERP_Common.PublicVariables.CurrentUserInfo_.RowID Then
            ' The owner is looked up only after the access check fails. An earlier description is
            ' kept; otherwise the delete-ownership message is set.
            If String.IsNullOrEmpty(ERP_Common.PublicVariables.Err_.ErrDesc) Then ERP_Common.PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf &
                                                      "شما مجوز حذف توافقات سایر کاربرها را ندارید"
        Else
            RetVal = True
        End If

        ' The message is shown only on refusal and only when requested. Otherwise Err_ keeps the
        ' reason silently.
        If RetVal = False And IsShowErrMsg_ = True Then ERP_Common.PublicVariables.Err_.MsgErr()
        Return RetVal
    End Function

End Class
End Namespace
