Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Namespace Secretariat
    Public Class SE_OutputLetter

#Region " Properties "

        ''' <summary>
        ''' Prefix joined with a method name to fill ErrRutine whenever a method here records a
        ''' failure in PublicVariables.Err_, for example
        ''' "ERP_DatabaseLayer.Secretariat.SE_OutputLetter.Insert_".
        ''' </summary>
        Private Const ClassFullName_ = "ERP_DatabaseLayer.Secretariat.SE_OutputLetter."

#Region " Table Fields "

        ''' <summary>
        ''' Table name passed to each SQL_Builder call; the hand-written queries in Select_All,
        ''' IsUnique_IndicatorBookNo and the Get_ methods spell SE_OutputLetter out instead, so
        ''' renaming the table means changing both places.
        ''' </summary>
        Public Const TableName_ As String = "SE_OutputLetter"

        ''' <summary>
        ''' Each constant below holds the exact column name. The insert and update column arrays are
        ''' built from them, and Get_SC_UserInfo_ID_Sender uses one to read a DataRow, so a value
        ''' here must match the database column.
        ''' </summary>
        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' Not supplied by callers: Insert_ fills it from the current company, and Select_All and
        ''' IsUnique_IndicatorBookNo filter on it, so each query here stays within one company.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const SE_IndicatorBook_ID As String = "SE_IndicatorBook_ID"

        Public Const SE_Fix_LetterCategoryByContent_ID As String = "SE_Fix_LetterCategoryByContent_ID"
        Public Const SE_Fix_LetterCategoryByPriority_ID As String = "SE_Fix_LetterCategoryByPriority_ID"
        Public Const SE_Fix_LetterCategoryByNature_ID As String = "SE_Fix_LetterCategoryByNature_ID"
        ''' <summary>
        ''' The sender and receiver references below are nullable. Insert_ and Update_ store NULL
        ''' when the caller passes -1, and Select_All treats -1 as "no filter".
        ''' </summary>
        Public Const HO_OrganizationChart_ID_Sender As String = "HO_OrganizationChart_ID_Sender"
        Public Const SC_UserInfo_ID_Sender As String = "SC_UserInfo_ID_Sender"
        Public Const GN_Fix_PersonType_ID_Receiver As String = "GN_Fix_PersonType_ID_Receiver"
        Public Const GN_Person_GN_Fix_PersonType_ID_Receiver As String = "GN_Person_GN_Fix_PersonType_ID_Receiver"
        Public Const AR_ObjectToArchive_ID As String = "AR_ObjectToArchive_ID"


        ''' <summary>
        ''' Per-book letter number. IsUnique_IndicatorBookNo checks that it is unique within a
        ''' company and indicator book, and Select_All sorts descending by it and can filter a
        ''' BETWEEN range on it.
        ''' </summary>
        Public Const IndicatorBookNo As String = "IndicatorBookNo"
        Public Const ReferenceNo As String = "ReferenceNo"

        Public Const LetterTopic As String = "LetterTopic"
        Public Const LetterSummary As String = "LetterSummary"
        Public Const FDate As String = "FDate"
        Public Const FTime As String = "FTime"
        Public Const FDateLetter As String = "FDateLetter"

        Public Const SignerName As String = "SignerName"
        Public Const SignerJobTitle As String = "SignerJobTitle"
        Public Const TranscriptReceiversName As String = "TranscriptReceiversName"

        ''' <summary>
        ''' Written only by Update_ (Insert_ never sets it) and filtered in Select_All through
        ''' Enums.IsActive.
        ''' </summary>
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert, while Update_
        ''' fills UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion.
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Update_ does not take this from the caller. It sends the expression RowUpdateVersion +
        ''' 1, so each successful update raises the stored value by one.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

        ''' <summary>
        ''' Transaction used only by Insert_, Update_ and Delete_. The selects,
        ''' IsUnique_IndicatorBookNo and the Get_ methods open their own connection and ignore it.
        ''' The caller owns the transaction and must commit or roll it back.
        ''' </summary>
        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlClient.SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        Dim Transaction_ As SqlClient.SqlTransaction

        ''' <summary>
        ''' Connection for Insert_, Update_ and Delete_. The caller must open it, and it must be the
        ''' connection the Transaction belongs to. This class never opens or closes it.
        ''' </summary>
        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlClient.SqlConnection)
                Connection_ = Value
            End Set
        End Property
        Dim Connection_ As SqlClient.SqlConnection

#End Region

#Region " New "

        ''' <summary>
        ''' Use this form before any write so the writes join the caller's transaction. Both values
        ''' are only stored, not checked.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing. A later Insert_, Update_ or Delete_ then
        ''' fails inside its Try and returns False unless the properties are set first. The read
        ''' methods work without them.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region " Methods "

#Region " Insert "

        ''' <summary>
        ''' Adds one letter row through SQL_Builder on the instance's Connection and Transaction. It
        ''' returns True once ExecuteNonQuery finishes. On any exception it records the error in
        ''' PublicVariables.Err_ and returns False instead of throwing, so callers must check the
        ''' result.
        ''' </summary>
        Public Function Insert_( _
        ByVal SE_IndicatorBook_ID_ As Int64 _
        , ByVal SE_Fix_LetterCategoryByContent_ID_ As Object _
        , ByVal SE_Fix_LetterCategoryByPriority_ID_ As Object _
        , ByVal SE_Fix_LetterCategoryByNature_ID_ As Object _
        , ByVal HO_OrganizationChart_ID_Sender_ As Object _
        , ByVal SC_UserInfo_ID_Sender_ As Object _
        , ByVal GN_Fix_PersonType_ID_Receiver_ As Object _
        , ByVal GN_Person_GN_Fix_PersonType_ID_Receiver_ As Object _
        , ByVal AR_ObjectToArchive_ID_ As Object _
        , ByVal IndicatorBookNo_ As String _
        , ByVal ReferenceNo_ As String _
        , ByVal LetterTopic_ As String _
        , ByVal LetterSummary_ As String _
        , ByVal FDate_ As String _
        , ByVal FTime_ As String _
        , ByVal FDateLetter_ As String _
        , ByVal SignerName_ As String _
        , ByVal SignerJobTitle_ As String _
        , ByVal TranscriptReceiversName_ As String _
        , ByVal RowDesc_ As String _
        , ByVal UniqueIdentifierValue_ As String _
        ) As Boolean

            ' Failure is the default. Only reaching the end of the Try turns the result True.
            Insert_ = False

            Dim SqlComm As New SqlClient.SqlCommand

            Try

                ' For the optional references, -1 means "none" and is swapped for DBNull so the
                ' column is stored as NULL. SE_IndicatorBook_ID_ is an Int64 and gets no such
                ' mapping. For example, content 4 and priority -1 store 4 and NULL.
                If SE_Fix_LetterCategoryByContent_ID_ = -1 Then SE_Fix_LetterCategoryByContent_ID_ = DBNull.Value
                If SE_Fix_LetterCategoryByPriority_ID_ = -1 Then SE_Fix_LetterCategoryByPriority_ID_ = DBNull.Value
                If SE_Fix_LetterCategoryByNature_ID_ = -1 Then SE_Fix_LetterCategoryByNature_ID_ = DBNull.Value
                If HO_OrganizationChart_ID_Sender_ = -1 Then HO_OrganizationChart_ID_Sender_ = DBNull.Value
                If SC_UserInfo_ID_Sender_ = -1 Then SC_UserInfo_ID_Sender_ = DBNull.Value
                If GN_Fix_PersonType_ID_Receiver_ = -1 Then GN_Fix_PersonType_ID_Receiver_ = DBNull.Value
                If GN_Person_GN_Fix_PersonType_ID_Receiver_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Receiver_ = DBNull.Value
                If AR_ObjectToArchive_ID_ = -1 Then AR_ObjectToArchive_ID_ = DBNull.Value

                ' These locals feed the value array by position. GN_Company_ID receives the
                ' current company's RowID (intInsertedBy), InsertedBy receives the current user's
                ' RowID (intUpdatedBy), and FDateInsert and FTimeInsert receive the current Farsi
                ' date and MyFormatTime().
                Dim intInsertedBy As Int32 = CurrentCompanyInfo_.RowID
                Dim intUpdatedBy As Int32 = CurrentUserInfo_.RowID
                Dim strFDateUpdate As String = strFarsiDate
                Dim strFTimeUpdate As String = MyFormatTime()


                ' The column array and the value array are matched by index, so both must keep the
                ' same length and order. Adding a column means adding its value at the same
                ' position in the second array.
                SqlComm = SQL_Builder.Build_Insert_Command( _
                TableName_ _
                , New Object() _
                { _
                GN_Company_ID _
                , SE_IndicatorBook_ID _
                , SE_Fix_LetterCategoryByContent_ID _
                , SE_Fix_LetterCategoryByPriority_ID _
                , SE_Fix_LetterCategoryByNature_ID _
                , HO_OrganizationChart_ID_Sender _
                , SC_UserInfo_ID_Sender _
                , GN_Fix_PersonType_ID_Receiver _
                , GN_Person_GN_Fix_PersonType_ID_Receiver _
                , AR_ObjectToArchive_ID _
                , IndicatorBookNo _
                , ReferenceNo _
                , LetterTopic _
                , LetterSummary _
                , FDate _
                , FTime _
                , FDateLetter _
                , SignerName _
                , SignerJobTitle _
                , TranscriptReceiversName _
                , RowDesc _
                , UniqueIdentifierValue _
                , InsertedBy _
                , FDateInsert _
                , FTimeInsert _
                } _
                , New Object() _
                { _
                intInsertedBy _
                , SE_IndicatorBook_ID_ _
                , SE_Fix_LetterCategoryByContent_ID_ _
                , SE_Fix_LetterCategoryByPriority_ID_ _
                , SE_Fix_LetterCategoryByNature_ID_ _
                , HO_OrganizationChart_ID_Sender_ _
                , SC_UserInfo_ID_Sender_ _
                , GN_Fix_PersonType_ID_Receiver_ _
                , GN_Person_GN_Fix_PersonType_ID_Receiver_ _
                , AR_ObjectToArchive_ID_ _
                , IndicatorBookNo_ _
                , ReferenceNo_ _
                , LetterTopic_ _
                , LetterSummary_ _
                , FDate_ _
                , FTime_ _
                , FDateLetter_ _
                , SignerName_ _
                , SignerJobTitle_ _
                , TranscriptReceiversName_ _
                , RowDesc_ _
                , UniqueIdentifierValue_ _
                , intUpdatedBy _
                , strFDateUpdate _
                , strFTimeUpdate _
                } _
                )

                ' The command from the builder has no connection of its own. Setting both lets the
                ' insert commit or roll back with the caller's other work.
                SqlComm.Connection = Connection_
                SqlComm.Transaction = Transaction_

                ' The affected-row count is not read. Any statement that runs without an exception
                ' counts as success.
                SqlComm.ExecuteNonQuery()

                Insert_ = True

            Catch SqlExcp As SqlClient.SqlException

                ' SQL errors keep the server message and combine Err.Number with the exception's
                ' ErrorCode as "number/code". Nothing is rethrown, so the False return together
                ' with Err_ is the only signal.
                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch Excp As Exception

                ' Non-SQL failures, such as a missing connection, are described through the VB Err
                ' object, which reflects the exception caught here.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally

                ' Disposes the builder's command whether or not the insert succeeded. The
                ' connection stays open for the caller.
                SqlComm.Dispose()

            End Try

        End Function

#End Region

#Region " Update "

        ''' <summary>
        ''' Rewrites every editable column of the row whose RowID is RowID_, on the instance's
        ''' Connection and Transaction. It also stamps the update audit columns and raises
        ''' RowUpdateVersion. Like Insert_, it returns False and fills PublicVariables.Err_ on any
        ''' exception.
        ''' </summary>
        Public Function Update_( _
        ByVal RowID_ As Int64 _
        , ByVal SE_IndicatorBook_ID_ As Int64 _
        , ByVal SE_Fix_LetterCategoryByContent_ID_ As Object _
        , ByVal SE_Fix_LetterCategoryByPriority_ID_ As Object _
        , ByVal SE_Fix_LetterCategoryByNature_ID_ As Object _
        , ByVal HO_OrganizationChart_ID_Sender_ As Object _
        , ByVal SC_UserInfo_ID_Sender_ As Object _
        , ByVal GN_Fix_PersonType_ID_Receiver_ As Object _
        , ByVal GN_Person_GN_Fix_PersonType_ID_Receiver_ As Object _
        , ByVal AR_ObjectToArchive_ID_ As Object _
        , ByVal IndicatorBookNo_ As String _
        , ByVal ReferenceNo_ As String _
        , ByVal LetterTopic_ As String _
        , ByVal LetterSummary_ As String _
        , ByVal FDate_ As String _
        , ByVal FTime_ As String _
        , ByVal FDateLetter_ As String _
        , ByVal SignerName_ As String _
        , ByVal SignerJobTitle_ As String _
        , ByVal TranscriptReceiversName_ As String _
        , ByVal RowDesc_ As String _
        , ByVal IsActive_ As Boolean _
        ) As Boolean

            Update_ = False

            Dim SqlComm As New SqlClient.SqlCommand

            Try

                ' Same -1 to NULL mapping as in Insert_, so an update can clear an optional
                ' reference by passing -1.
                If SE_Fix_LetterCategoryByContent_ID_ = -1 Then SE_Fix_LetterCategoryByContent_ID_ = DBNull.Value
                If SE_Fix_LetterCategoryByPriority_ID_ = -1 Then SE_Fix_LetterCategoryByPriority_ID_ = DBNull.Value
                If SE_Fix_LetterCategoryByNature_ID_ = -1 Then SE_Fix_LetterCategoryByNature_ID_ = DBNull.Value
                If HO_OrganizationChart_ID_Sender_ = -1 Then HO_OrganizationChart_ID_Sender_ = DBNull.Value
                If SC_UserInfo_ID_Sender_ = -1 Then SC_UserInfo_ID_Sender_ = DBNull.Value
                If GN_Fix_PersonType_ID_Receiver_ = -1 Then GN_Fix_PersonType_ID_Receiver_ = DBNull.Value
                If GN_Person_GN_Fix_PersonType_ID_Receiver_ = -1 Then GN_Person_GN_Fix_PersonType_ID_Receiver_ = DBNull.Value
                If AR_ObjectToArchive_ID_ = -1 Then AR_ObjectToArchive_ID_ = DBNull.Value

                ' The update stamp uses the current user, Farsi date and time. InsertedBy,
                ' FDateInsert and GN_Company_ID are not in the column list, so an update leaves
                ' them unchanged.
                Dim intUpdatedBy As Int32 = CurrentUserInfo_.RowID
                Dim strFDateUpdate As String = strFarsiDate
                Dim strFTimeUpdate As String = MyFormatTime()
                ' These two strings start with the <<Sql_Keyword>> tag, and their remaining text
                ' is a server-side expression rather than a literal: GETDATE() for
                ' UpdateServerDateTime, and RowUpdateVersion + 1 for RowUpdateVersion. For
                ' example, a row at version 3 ends at 4.
                Dim strSqlKeyword_GETDATE As String = "<<Sql_Keyword>> GETDATE() "
                Dim strSqlKeyword_RowUpdateVersion_Plus_One As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' As in Insert_, the two arrays pair columns and values by index. The final
                ' argument is the row filter, and its @RowID is supplied after the command is
                ' built.
                SqlComm = SQL_Builder.Build_Update_Command( _
                TableName_ _
                , New Object() _
                { _
                SE_IndicatorBook_ID _
                , SE_Fix_LetterCategoryByContent_ID _
                , SE_Fix_LetterCategoryByPriority_ID _
                , SE_Fix_LetterCategoryByNature_ID _
                , HO_OrganizationChart_ID_Sender _
                , SC_UserInfo_ID_Sender _
                , GN_Fix_PersonType_ID_Receiver _
                , GN_Person_GN_Fix_PersonType_ID_Receiver _
                , AR_ObjectToArchive_ID _
                , IndicatorBookNo _
                , ReferenceNo _
                , LetterTopic _
                , LetterSummary _
                , FDate _
                , FTime _
                , FDateLetter _
                , SignerName _
                , SignerJobTitle _
                , TranscriptReceiversName _
                , IsActive _
                , RowDesc _
                , UpdatedBy _
                , FDateUpdate _
                , FTimeUpdate _
                , UpdateServerDateTime _
                , RowUpdateVersion _
                } _
                , New Object() _
                { _
                SE_IndicatorBook_ID_ _
                , SE_Fix_LetterCategoryByContent_ID_ _
                , SE_Fix_LetterCategoryByPriority_ID_ _
                , SE_Fix_LetterCategoryByNature_ID_ _
                , HO_OrganizationChart_ID_Sender_ _
                , SC_UserInfo_ID_Sender_ _
                , GN_Fix_PersonType_ID_Receiver_ _
                , GN_Person_GN_Fix_PersonType_ID_Receiver_ _
                , AR_ObjectToArchive_ID_ _
                , IndicatorBookNo_ _
                , ReferenceNo_ _
                , LetterTopic_ _
                , LetterSummary_ _
                , FDate_ _
                , FTime_ _
                , FDateLetter_ _
                , SignerName_ _
                , SignerJobTitle_ _
                , TranscriptReceiversName_ _
                , IsActive_ _
                , RowDesc_ _
                , intUpdatedBy _
                , strFDateUpdate _
                , strFTimeUpdate _
                , strSqlKeyword_GETDATE _
                , strSqlKeyword_RowUpdateVersion_Plus_One _
                } _
                , "(RowID = @RowID)" _
                )

                SqlComm.Connection = Connection_
                SqlComm.Transaction = Transaction_

                ' @RowID appears only in the filter text passed to the builder, so it is added
                ' here, before execution. If no row has that RowID, nothing changes and the method
                ' still returns True.
                SqlComm.Parameters.AddWithValue("@RowID", RowID_)
                SqlComm.ExecuteNonQuery()

                Update_ = True

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally

                SqlComm.Dispose()

            End Try

        End Function

#End Region

#Region " Delete "

        ''' <summary>
        ''' Deletes the row with the given RowID through SQL_Builder, on the instance's Connection
        ''' and Transaction. It returns True when the statement runs, even if no row matched, and
        ''' False with PublicVariables.Err_ filled on any exception.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Delete_ = False

            Dim SqlComm As New SqlClient.SqlCommand

            Try

                ' The RowID column and its value go in as one-element arrays, so the builder's
                ' condition matches on the key alone.
                SqlComm = SQL_Builder.Build_Delete_Command( _
                TableName_ _
                , New Object() {RowID} _
                , New Object() {RowID_} _
                )

                SqlComm.Connection = Connection_
                SqlComm.Transaction = Transaction_

                SqlComm.ExecuteNonQuery()

                Delete_ = True

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally

                SqlComm.Dispose()

            End Try

        End Function

#End Region

#Region " Select "

#Region " Select By RowID "

        ''' <summary>
        ''' Returns every column of the row with the given RowID, or an empty table if none matches.
        ''' Unlike the write methods, errors are recorded in Err_ and then rethrown. CanEdit,
        ''' CanDelete and Get_SC_UserInfo_ID_Sender rely on it.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            ' This is a new connection from the connection string, not Connection_. The read runs
            ' outside any transaction held by this instance and cannot wait on it through a shared
            ' connection.
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlComm As New SqlClient.SqlCommand

            Try

                Connection.Open()

                ' The builder supplies the SELECT text with the given condition. The @RowID value
                ' is bound two lines below.
                SqlComm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")

                SqlComm.Connection = Connection

                SqlComm.Parameters.AddWithValue("@RowID", RowID_)

                DA.SelectCommand = SqlComm

                DA.Fill(DS)

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                ' Rethrowing skips the Return below. A caller gets either a table or an exception,
                ' never Nothing.
                Throw

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally

                ' Runs on success and on error. It disposes the command and adapter and closes the
                ' local connection only if Open succeeded.
                SqlComm.Dispose()
                DA.Dispose()

                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If

            End Try

            ' Fill always creates at least one table for a plain SELECT, so index 0 is the result
            ' even when no rows matched.
            Return DS.Tables(0)

        End Function

#End Region

#Region " Select All "

        ''' <summary>
        ''' Builds one dynamic query for the letters of the current company and one indicator book,
        ''' filtered by activity state, a date or number range, and any optional reference not equal
        ''' to -1, plus the caller's extra Where_ text. It returns rows with captions and codes of
        ''' the joined tables, and it rethrows after recording errors.
        ''' </summary>
        Public Function Select_All( _
        ByVal IsActive_ As Enums.IsActive _
        , ByVal SE_IndicatorBook_ID_ As Int64 _
        , ByVal SE_Fix_LetterCategoryByContent_ID_ As Int32 _
        , ByVal SE_Fix_LetterCategoryByPriority_ID_ As Int32 _
        , ByVal SE_Fix_LetterCategoryByNature_ID_ As Int32 _
        , ByVal HO_OrganizationChart_ID_Sender_ As Int64 _
        , ByVal SC_UserInfo_ID_Sender_ As Int64 _
        , ByVal GN_Fix_PersonType_ID_Receiver_ As Int64 _
        , ByVal GN_Person_GN_Fix_PersonType_ID_Receiver_ As Int64 _
        , ByVal AR_ObjectToArchive_ID_ As Int64 _
        , ByVal FDate_1_ As String _
        , ByVal FDate_2_ As String _
        , ByVal DocNo_1_ As String _
        , ByVal DocNo_2_ As String _
        , ByVal SearchDocs_ As Enums.SearchDocs _
        , ByVal Where_ As String _
        ) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlComm As New SqlClient.SqlCommand

            Try

                ' strActive is appended last in the inner WHERE. HasNoFilter leaves it empty, and
                ' an IsActive_ value not listed here also adds no condition.
                Dim strActive As String = ""

                Select Case IsActive_
                    Case Enums.IsActive.HasNoFilter
                        strActive = ""
                    Case Enums.IsActive.OnlyActives
                        strActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.OnlyInactives
                        strActive = "and (A.IsActive=0)"
                End Select


                Dim StrSql1 As String = ""

                ' Each joined lookup adds caption or code columns named after the foreign key with
                ' an _N (name) or _C (code) suffix, e.g. SE_IndicatorBook_ID_N, next to all
                ' columns of the letter (A.*).
                StrSql1 = StrSql1 & "SELECT A.*" & vbCrLf
                StrSql1 = StrSql1 & ",IB.RowName AS SE_IndicatorBook_ID_N" & vbCrLf
                StrSql1 = StrSql1 & ",FLCBC.Caption AS SE_Fix_LetterCategoryByContent_ID_N" & vbCrLf
                StrSql1 = StrSql1 & ",FLCBP.Caption AS SE_Fix_LetterCategoryByPriority_ID_N" & vbCrLf
                StrSql1 = StrSql1 & ",FLCBN.Caption AS SE_Fix_LetterCategoryByNature_ID_N" & vbCrLf
                StrSql1 = StrSql1 & ",OC.FullRowCode AS HO_OrganizationChart_ID_Sender_C" & vbCrLf
                StrSql1 = StrSql1 & ",OC.FullRowName AS HO_OrganizationChart_ID_Sender_N" & vbCrLf
                StrSql1 = StrSql1 & ",UI_R.RowName AS SC_UserInfo_ID_Sender_N" & vbCrLf
                StrSql1 = StrSql1 & ",FPT.RowName AS GN_Fix_PersonType_ID_Receiver_N" & vbCrLf
                StrSql1 = StrSql1 & ",PFPT.RowCode AS GN_Person_GN_Fix_PersonType_ID_Receiver_C" & vbCrLf
                StrSql1 = StrSql1 & ",P.RowName AS GN_Person_GN_Fix_PersonType_ID_Receiver_N" & vbCrLf
                StrSql1 = StrSql1 & ",OTA.RowCode AS AR_ObjectToArchive_ID_C" & vbCrLf
                StrSql1 = StrSql1 & ",OTA.RowName AS AR_ObjectToArchive_ID_N" & vbCrLf
                StrSql1 = StrSql1 & ",U1.RowName AS InsertedBy_N" & vbCrLf
                StrSql1 = StrSql1 & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                StrSql1 = StrSql1 & "FROM SE_OutputLetter A " & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SE_IndicatorBook IB ON A.SE_IndicatorBook_ID = IB.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SE_Fix_LetterCategoryByContent FLCBC ON A.SE_Fix_LetterCategoryByContent_ID = FLCBC.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SE_Fix_LetterCategoryByPriority FLCBP ON A.SE_Fix_LetterCategoryByPriority_ID = FLCBP.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SE_Fix_LetterCategoryByNature FLCBN ON A.SE_Fix_LetterCategoryByNature_ID = FLCBN.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN HO_OrganizationChart OC ON A.HO_OrganizationChart_ID_Sender = OC.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SC_UserInfo UI_R ON A.SC_UserInfo_ID_Sender = UI_R.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN GN_Fix_PersonType FPT ON A.GN_Fix_PersonType_ID_Receiver = FPT.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN GN_Person_GN_Fix_PersonType PFPT ON A.GN_Person_GN_Fix_PersonType_ID_Receiver = PFPT.RowID" & vbCrLf
                ' The person's name comes through a second hop. The letter points to
                ' GN_Person_GN_Fix_PersonType, which points to GN_Person, so a missing link row
                ' yields NULL for both _C and _N.
                StrSql1 = StrSql1 & "LEFT JOIN GN_Person P ON PFPT.GN_Person_ID = P.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN AR_ObjectToArchive OTA ON A.AR_ObjectToArchive_ID = OTA.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                StrSql1 = StrSql1 & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' (1=1) lets every later condition be added with a leading AND, whether or not any
                ' came before it.
                StrSql1 = StrSql1 & "WHERE (1=1)" & vbCrLf

                StrSql1 = StrSql1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                StrSql1 = StrSql1 & "AND (A.SE_IndicatorBook_ID = @SE_IndicatorBook_ID)" & vbCrLf

                ' Only one range filter applies at a time. ByDocDate compares FDate between
                ' @FDate_1 and @FDate_2, ByDocNo compares IndicatorBookNo between @DocNo_1 and
                ' @DocNo_2, and NotHasFilter adds nothing. Both ranges are inclusive at each end.
                Select Case SearchDocs_
                    Case Enums.SearchDocs.ByDocDate
                        StrSql1 = StrSql1 & "AND (A.FDate BETWEEN @FDate_1 AND @FDate_2 )" & vbCrLf
                    Case Enums.SearchDocs.ByDocNo
                        StrSql1 = StrSql1 & "AND (A.IndicatorBookNo BETWEEN @DocNo_1 AND @DocNo_2 )" & vbCrLf
                    Case Enums.SearchDocs.NotHasFilter
                End Select

                ' -1 in any optional reference means "do not filter". For example, content 3 with
                ' all others -1 adds only the content condition, after the company, book and any
                ' range conditions.
                If SE_Fix_LetterCategoryByContent_ID_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.SE_Fix_LetterCategoryByContent_ID = @SE_Fix_LetterCategoryByContent_ID)" & vbCrLf
                End If

                If SE_Fix_LetterCategoryByPriority_ID_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.SE_Fix_LetterCategoryByPriority_ID = @SE_Fix_LetterCategoryByPriority_ID)" & vbCrLf
                End If

                If SE_Fix_LetterCategoryByNature_ID_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.SE_Fix_LetterCategoryByNature_ID = @SE_Fix_LetterCategoryByNature_ID)" & vbCrLf
                End If

                If HO_OrganizationChart_ID_Sender_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.HO_OrganizationChart_ID_Sender = @HO_OrganizationChart_ID_Sender)" & vbCrLf
                End If

                If SC_UserInfo_ID_Sender_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.SC_UserInfo_ID_Sender = @SC_UserInfo_ID_Sender)" & vbCrLf
                End If

                If GN_Fix_PersonType_ID_Receiver_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.GN_Fix_PersonType_ID_Receiver = @GN_Fix_PersonType_ID_Receiver)" & vbCrLf
                End If

                If GN_Person_GN_Fix_PersonType_ID_Receiver_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.GN_Person_GN_Fix_PersonType_ID_Receiver = @GN_Person_GN_Fix_PersonType_ID_Receiver)" & vbCrLf
                End If

                If AR_ObjectToArchive_ID_ <> -1 Then
                    StrSql1 = StrSql1 & "AND (A.AR_ObjectToArchive_ID = @AR_ObjectToArchive_ID)" & vbCrLf
                End If


                ' Example: OnlyActives with ByDocDate and content 3 ends the inner WHERE with
                ' "(1=1) AND company AND book AND FDate BETWEEN … AND content = @… and
                ' (A.IsActive=1)".
                StrSql1 = StrSql1 & strActive & vbCrLf

                Dim StrSql As String = ""

                ' Dirty reads are allowed for this batch, so the list can show rows from
                ' uncommitted transactions and is not blocked by them.
                StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql = StrSql & "SELECT * FROM " & vbCrLf
                StrSql = StrSql & "(" & StrSql1 & ")Q" & vbCrLf
                StrSql = StrSql & "WHERE (1=1) " & vbCrLf
                ' The inner query is wrapped as Q, so Where_ is appended verbatim against Q's
                ' columns, including the _N and _C aliases. It must be empty or start with AND,
                ' and it is text, not a parameter.
                StrSql = StrSql & Where_ & vbCrLf
                StrSql = StrSql & "ORDER BY IndicatorBookNo DESC" & vbCrLf
                StrSql = StrSql & "" & vbCrLf

                Connection.Open()

                SqlComm.Connection = Connection
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandText = StrSql

                With SqlComm

                    ' Every parameter is bound even when its condition was not added. Unused
                    ' parameters are sent but never referenced, so the conditions can change
                    ' without touching this block.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@SE_IndicatorBook_ID", SE_IndicatorBook_ID_)
                    .Parameters.AddWithValue("@FDate_1", FDate_1_)
                    .Parameters.AddWithValue("@FDate_2", FDate_2_)
                    .Parameters.AddWithValue("@DocNo_1", DocNo_1_)
                    .Parameters.AddWithValue("@DocNo_2", DocNo_2_)
                    .Parameters.AddWithValue("@SE_Fix_LetterCategoryByContent_ID", SE_Fix_LetterCategoryByContent_ID_)
                    .Parameters.AddWithValue("@SE_Fix_LetterCategoryByPriority_ID", SE_Fix_LetterCategoryByPriority_ID_)
                    .Parameters.AddWithValue("@SE_Fix_LetterCategoryByNature_ID", SE_Fix_LetterCategoryByNature_ID_)

                    .Parameters.AddWithValue("@HO_OrganizationChart_ID_Sender", HO_OrganizationChart_ID_Sender_)
                    .Parameters.AddWithValue("@SC_UserInfo_ID_Sender", SC_UserInfo_ID_Sender_)
                    .Parameters.AddWithValue("@GN_Fix_PersonType_ID_Receiver", GN_Fix_PersonType_ID_Receiver_)
                    .Parameters.AddWithValue("@GN_Person_GN_Fix_PersonType_ID_Receiver", GN_Person_GN_Fix_PersonType_ID_Receiver_)
                    .Parameters.AddWithValue("@AR_ObjectToArchive_ID", AR_ObjectToArchive_ID_)

                End With


                ' Sorting by IndicatorBookNo happens in SQL, so the returned table arrives already
                ' ordered descending.
                DA.SelectCommand = SqlComm

                DA.Fill(DS)

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally

                SqlComm.Dispose()
                DA.Dispose()

                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If

            End Try

            ' As in Select_By_RowID, the catches rethrow, so this line is reached only after a
            ' successful Fill.
            Return DS.Tables(0)

        End Function

#End Region

#End Region

#Region " IsUnique "

        ''' <summary>
        ''' True when no other row in the same company and indicator book has this number. The
        ''' number is compared as given and also in its GetFarsi and GetArabic forms. RowID_
        ''' excludes the row being edited, so a row keeps its own number. Any exception yields
        ''' False.
        ''' </summary>
        Public Function IsUnique_IndicatorBookNo(ByVal IndicatorBookNo_ As String, ByVal RowID_ As Int64, ByVal SE_IndicatorBook_ID_ As Int64) As Boolean

            IsUnique_IndicatorBookNo = False

            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlComm As New SqlClient.SqlCommand

            Try

                Dim StrSql As String = ""

                ' Read uncommitted, so numbers inserted by other open transactions also count as
                ' taken.
                StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql = StrSql & "SELECT COUNT(*) " & vbCrLf
                StrSql = StrSql & "FROM SE_OutputLetter A" & vbCrLf
                StrSql = StrSql & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                StrSql = StrSql & "AND (A.SE_IndicatorBook_ID = @SE_IndicatorBook_ID)" & vbCrLf
                ' The three OR'd parameters make "105" collide with a stored value that differs
                ' only in the digit forms GetFarsi and GetArabic produce from the same input.
                StrSql = StrSql & "AND ((A.IndicatorBookNo = @RowCode)" & vbCrLf
                StrSql = StrSql & "OR (A.IndicatorBookNo = @RowCode_Farsi)" & vbCrLf
                StrSql = StrSql & "OR (A.IndicatorBookNo = @RowCode_Arabic))" & vbCrLf
                StrSql = StrSql & "AND (A.RowID <> @RowID)" & vbCrLf
                StrSql = StrSql & "" & vbCrLf

                Connection.Open()

                SqlComm.Connection = Connection
                ' Allows up to 2000 seconds, instead of the default, before the count times out.
                SqlComm.CommandTimeout = 2000
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandText = StrSql

                With SqlComm
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowCode", IndicatorBookNo_)
                    ' Both converted forms are computed from IndicatorBookNo_ on the client. The
                    ' column itself is compared without conversion.
                    .Parameters.AddWithValue("@RowCode_Farsi", GetFarsi(IndicatorBookNo_))
                    .Parameters.AddWithValue("@RowCode_Arabic", GetArabic(IndicatorBookNo_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@SE_IndicatorBook_ID", SE_IndicatorBook_ID_)
                End With

                ' Example: row 12 holds "105". Checking "105" with RowID_ 12 counts 0 and returns
                ' True. Checking it with RowID_ 15, or with a RowID no row has, counts 1 and
                ' returns False.
                If CType(GetNumericValue(SqlComm.ExecuteScalar, 0), Int64) = 0 Then
                    IsUnique_IndicatorBookNo = True
                Else
                    IsUnique_IndicatorBookNo = False
                End If

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_IndicatorBookNo"

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_IndicatorBookNo"

            Finally

                ' The command is released without Dispose. The connection is closed below whenever
                ' it reached Open.
                SqlComm = Nothing

                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If

            End Try

        End Function


#End Region

#Region " Get "

        ''' <summary>
        ''' Returns the sender user id stored on the letter, or -1 when the row is missing or the
        ''' column holds no value. Any exception from Select_By_RowID propagates to the caller.
        ''' </summary>
        Public Function Get_SC_UserInfo_ID_Sender(ByVal RowID_ As Int64) As Int64

            Get_SC_UserInfo_ID_Sender = -1

            Dim DT As DataTable
            DT = Select_By_RowID(RowID_)

            ' An empty table means no letter has that RowID, so the -1 default stands.
            If DT.Rows.Count > 0 Then

                ' GetNumericValue receives -1 as its fallback, so a NULL sender and an explicit -1
                ' both end up returning -1.
                Dim tmpSC_UserInfo_ID As Int64 = GetNumericValue(DT.Rows(0).Item(SC_UserInfo_ID_Sender), -1)

                If tmpSC_UserInfo_ID <> -1 Then
                    Get_SC_UserInfo_ID_Sender = tmpSC_UserInfo_ID
                End If

            End If

        End Function

        ''' <summary>
        ''' Reads only the IndicatorBookNo of one letter. It returns "" when no row matches, when
        ''' the value is NULL, or when an error occurs, and the error is recorded in Err_ without
        ''' being thrown.
        ''' </summary>
        Public Function Get_IndicatorBookNo( _
        ByVal RowID_ As Int64 _
        ) As String

            Get_IndicatorBookNo = ""

            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlComm As New SqlClient.SqlCommand

            Try

                Dim StrSql As String = ""

                StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql = StrSql & "SELECT A.IndicatorBookNo " & vbCrLf
                StrSql = StrSql & "FROM SE_OutputLetter A" & vbCrLf
                StrSql = StrSql & "WHERE (A.RowID = @RowID)" & vbCrLf
                StrSql = StrSql & "" & vbCrLf

                Connection.Open()

                SqlComm.Connection = Connection
                SqlComm.CommandTimeout = 2000
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandText = StrSql

                SqlComm.Parameters.AddWithValue("@RowID", RowID_)

                ' ExecuteScalar gives Nothing when no row matches, and GetStringValue receives ""
                ' as its fallback for that case.
                Get_IndicatorBookNo = GetStringValue(SqlComm.ExecuteScalar, "")

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IndicatorBookNo"

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_IndicatorBookNo"

            Finally

                SqlComm = Nothing

                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If

            End Try

        End Function

        ''' <summary>
        ''' Same pattern as Get_IndicatorBookNo for LetterTopic. An empty string can mean an empty
        ''' topic, a missing row or a recorded error, so check PublicVariables.Err_ to tell them
        ''' apart.
        ''' </summary>
        Public Function Get_LetterTopic( _
        ByVal RowID_ As Int64 _
        ) As String

            Get_LetterTopic = ""

            Dim Connection As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim SqlComm As New SqlClient.SqlCommand

            Try

                Dim StrSql As String = ""

                StrSql = StrSql & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                StrSql = StrSql & "SELECT A.LetterTopic " & vbCrLf
                StrSql = StrSql & "FROM SE_OutputLetter A" & vbCrLf
                StrSql = StrSql & "WHERE (A.RowID = @RowID)" & vbCrLf
                StrSql = StrSql & "" & vbCrLf

                Connection.Open()

                SqlComm.Connection = Connection
                SqlComm.CommandTimeout = 2000
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandText = StrSql

                SqlComm.Parameters.AddWithValue("@RowID", RowID_)

                ' Only the first column of the first row is read, and RowID identifies at most one
                ' letter.
                Get_LetterTopic = GetStringValue(SqlComm.ExecuteScalar, "")

            Catch SqlExcp As SqlClient.SqlException

                PublicVariables.Err_.ErrDesc = SqlExcp.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & SqlExcp.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_LetterTopic"

            Catch Excp As Exception

                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_LetterTopic"

            Finally

                SqlComm = Nothing

                If Connection.State = ConnectionState.Open Then
                    Connection.Close()
                End If

            End Try

        End Function

#End Region

#Region " Permissions "

        ''' <summary>
        ''' Allows editing only if the row still exists. It clears Err_ first so an old error is not
        ''' reported again. When IsShowErrMsg_ is True, a refusal also shows the stored message.
        ''' Exceptions from Select_By_RowID are not caught here.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            CanEdit = False

            PublicVariables.Err_.ClearErr()

            ' Existence is the only rule checked. Any row found, active or not, can be edited.
            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                CanEdit = True
            End If

            ' On success nothing is shown, and Err_ stays clear from the ClearErr call above.
            If CanEdit = False And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

        End Function

        ''' <summary>
        ''' Same existence-only rule as CanEdit, but with a delete-specific message. A caller should
        ''' check it before Delete_, since Delete_ reports success even when no row matched.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            CanDelete = False

            PublicVariables.Err_.ClearErr()

            If Me.Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                CanDelete = True
            End If

            ' The message shows only on refusal and only when requested, so silent callers can
            ' read Err_.ErrDesc themselves.
            If CanDelete = False And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

        End Function

#End Region

#End Region

    End Class
End Namespace
