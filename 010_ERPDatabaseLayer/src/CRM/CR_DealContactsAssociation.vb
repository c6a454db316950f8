Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.Common.Common
Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaException.MessageBox
Imports ERP_Common

Namespace CRM

    Public Class CR_DealContactsAssociation


        ''' <summary>
        ''' Prefix joined with the method name into Err_.ErrRutine when a call fails, so the
        ''' recorded routine reads like "ERP_DatabaseLayer.CRM.CR_DealContactsAssociation.Insert_"
        ''' and names the method that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_DealContactsAssociation."

        Public Const TableName_ As String = "CR_DealContactsAssociation"
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Contact_ID As String = "CR_Contact_ID"
        Public Const CR_Deal_ID As String = "CR_Deal_ID"
        ''' <summary>
        ''' SortIndex orders the deals linked to one contact: Get_New_SortIndex scopes by contact,
        ''' and Select_All filters by contact and sorts on it by default. SortIndex_2 orders the
        ''' contacts linked to one deal: Get_New_SortIndex_2 scopes by deal, and Select_All_2 sorts
        ''' on it by default.
        ''' </summary>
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
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' Update_ and Update_2_ raise this by one on the server side. Update_SortIndex and
        ''' Update_SortIndex_2 leave it unchanged, so reordering a row does not count as a version
        ''' change.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Only the write methods (Insert_, the updates and Delete_) use these two fields. Every
        ''' read and lookup opens its own connection from CnString and ignores them, so reads do not
        ''' see this instance's transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return (Transaction_)
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return (Connection_)
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property


        ''' <summary>
        ''' Use this constructor for writes, so Insert_, the updates and Delete_ run inside the
        ''' caller's transaction. The caller owns both objects and must open, commit and close them.
        ''' This class never does.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            MyBase.New()

            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub


        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the read methods. A
        ''' write made before the properties are set has no connection, so ExecuteNonQuery fails and
        ''' the write returns False with the error recorded in Err_.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Adds one contact-to-deal link for the current company and stamps the current user, date
        ''' and time as the inserter. Returns True once the statement runs, or False with Err_
        ''' filled. Callers that need ordering get SortIndex_ and SortIndex_2_ from
        ''' Get_New_SortIndex and Get_New_SortIndex_2 first, and may check IsUnique_CR_Deal_ID to
        ''' avoid a duplicate pair.
        ''' </summary>
        Public Function Insert_(ByVal CR_Contact_ID_ As Int64, _
                                ByVal CR_Deal_ID_ As Int64, _
                                ByVal SortIndex_ As Decimal, _
                                ByVal SortIndex_2_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) _
                                As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                ' CInt turns the shared company and user RowIDs into Integer. A value outside
                ' Integer range raises an overflow, which the general Catch records, so the insert
                ' returns False without touching the database.
                Dim CurrentCompanyID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim CurrentUserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim CurrentFDateInsert_ As String = strFarsiDate
                Dim CurrentFTimeInsert_ As String = MyFormatTime()

                ' FieldsArray_ and ValuesArray_ are paired by position. Index 0 GN_Company_ID
                ' takes CurrentCompanyID_, index 6 InsertedBy takes CurrentUserID_, and so on.
                ' Adding or moving a column in one array without the other writes values into the
                ' wrong columns.
                Dim FieldsArray_() As Object = New Object() {GN_Company_ID, _
                    CR_Contact_ID, _
                    CR_Deal_ID, _
                    SortIndex, _
                    SortIndex_2, _
                    RowDesc, _
                   InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim ValuesArray_() As Object = New Object() {CurrentCompanyID_, _
                    CR_Contact_ID_, _
                    CR_Deal_ID_, _
                    SortIndex_, _
                    SortIndex_2_, _
                    RowDesc_, _
                    CurrentUserID_, CurrentFDateInsert_, CurrentFTimeInsert_, UniqueIdentifierValue_}

                ' The command built here replaces the empty SqlCommand created at declaration. If
                ' the builder throws, Cmd_ still holds that first instance, which the Finally
                ' block disposes.
                Cmd_ = Build_Insert_Command(TableName_, FieldsArray_, ValuesArray_)

                ' The command runs on the instance's connection and transaction, so the insert
                ' commits or rolls back with the caller's other work.
                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.ExecuteNonQuery()

                ' Reached only when ExecuteNonQuery returns without an exception. The affected-row
                ' count is not checked.
                Succeed_ = True

            Catch ex As SqlException
                ' SQL Server errors keep the server message and combine VB's Err.Number with the
                ' exception's ErrorCode, as in "5/-2146232060". Any other exception is caught next
                ' and recorded with Err.Description and Err.Number only.
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                ' Runs on success and failure alike, so the command is released before Succeed_ is
                ' returned.
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Rewrites the editable fields of one link (active flag, both sort positions and
        ''' description) while keeping its contact and deal. It also stamps the updater, date, time,
        ''' server time and version. Update_2_ is the variant that can move the link to another
        ''' contact or deal.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
                                ByVal SortIndex_ As Decimal, _
                                ByVal SortIndex_2_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean) _
                                As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                Dim CurrentUserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim CurrentFDateUpdate_ As String = strFarsiDate
                Dim CurrentFTimeUpdate_ As String = MyFormatTime()
                ' These two values are server-side expressions, GETDATE() and RowUpdateVersion +
                ' 1, prefixed with Sql_Keyword, rather than plain values. The stored version
                ' therefore goes up by exactly one per call, however many callers read it first.
                Dim CurrentUpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
                Dim CurrentRowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "

                ' Same positional pairing as in Insert_: IsActive with IsActive_, then the sort
                ' columns, the description and the five audit columns, in the same order as
                ' ValuesArray_ below.
                Dim FieldsArray_() As Object = New Object() {IsActive, _
                    SortIndex, _
                    SortIndex_2, _
                    RowDesc, _
                    UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesArray_() As Object = New Object() {IsActive_, _
                     SortIndex_, _
                     SortIndex_2_, _
                     RowDesc_, _
                     CurrentUserID_, CurrentFDateUpdate_, CurrentFTimeUpdate_, CurrentUpdateServerDateTime_, CurrentRowUpdateVersion_}

                ' The WHERE text uses the @RowID placeholder, and its value is added at the next
                ' AddWithValue after the command is built. If no row has RowID_, zero rows change
                ' and the method still returns True.
                Cmd_ = Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @RowID" & ")")

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                Cmd_.ExecuteNonQuery()

                Succeed_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Like Update_, but also rewrites CR_Contact_ID and CR_Deal_ID, so a link can be pointed
        ''' at a different contact or deal. The caller must supply sort positions that make sense in
        ''' the new contact's and deal's lists, because they are not recomputed here.
        ''' </summary>
        Public Function Update_2_(ByVal RowID_ As Int64, _
                                ByVal CR_Contact_ID_ As Int64, _
                                ByVal CR_Deal_ID_ As Int64, _
                                ByVal SortIndex_ As Decimal, _
                                ByVal SortIndex_2_ As Decimal, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean) _
                                As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                Dim CurrentUserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim CurrentFDateUpdate_ As String = strFarsiDate
                Dim CurrentFTimeUpdate_ As String = MyFormatTime()
                Dim CurrentUpdateServerDateTime_ As String = Sql_Keyword & " GETDATE() "
                Dim CurrentRowUpdateVersion_ As String = Sql_Keyword & " (RowUpdateVersion + 1) "

                ' Eleven fields line up one-to-one with the eleven values below. The two ID
                ' columns sit between IsActive and the sort columns in both arrays.
                Dim FieldsArray_() As Object = New Object() {IsActive, _
                    CR_Contact_ID, _
                    CR_Deal_ID, _
                    SortIndex, _
                    SortIndex_2, _
                    RowDesc, _
                    UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesArray_() As Object = New Object() {IsActive_, _
                    CR_Contact_ID_, _
                    CR_Deal_ID_, _
                     SortIndex_, _
                     SortIndex_2_, _
                     RowDesc_, _
                     CurrentUserID_, CurrentFDateUpdate_, CurrentFTimeUpdate_, CurrentUpdateServerDateTime_, CurrentRowUpdateVersion_}

                Cmd_ = Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @RowID" & ")")

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                Cmd_.ExecuteNonQuery()

                Succeed_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Writes only SortIndex for one row, with no audit or version columns. It suits bulk
        ''' renumbering, where each row from Select_RowIDsFor_RenumberSortIndex receives its new
        ''' position in turn.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Int64, _
                                         ByVal SortIndex_ As Decimal) _
                                         As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                ' A single-field update. RowUpdateVersion and UpdatedBy keep their previous
                ' values.
                Dim FieldsArray_() As Object = New Object() {SortIndex}
                Dim ValuesArray_() As Object = New Object() {SortIndex_}

                Cmd_ = Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @RowID" & ")")

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                Cmd_.ExecuteNonQuery()

                Succeed_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"
            Finally
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Counterpart of Update_SortIndex for SortIndex_2, the position of a contact within a
        ''' deal. It pairs with Select_RowIDsFor_RenumberSortIndex_2 when a deal's contact list is
        ''' renumbered.
        ''' </summary>
        Public Function Update_SortIndex_2(ByVal RowID_ As Int64, _
                                         ByVal SortIndex_2_ As Decimal) _
                                         As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                Dim FieldsArray_() As Object = New Object() {SortIndex_2}
                Dim ValuesArray_() As Object = New Object() {SortIndex_2_}

                Cmd_ = Build_Update_Command(TableName_, FieldsArray_, ValuesArray_, "(" & RowID & " = @RowID" & ")")

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)
                Cmd_.ExecuteNonQuery()

                Succeed_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex_2"
            Finally
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Removes one link by RowID, on the instance's connection and transaction. It does not
        ''' check CanDelete. Callers call CanDelete first when the deal's rules must apply.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) _
                                As Boolean

            Dim Succeed_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                ' The delete builder receives the key as a one-element field/value pair: RowID
                ' with RowID_.
                Dim FieldsArray_() As Object = New Object() {RowID}
                Dim ValuesArray_() As Object = New Object() {RowID_}

                Cmd_ = Build_Delete_Command(TableName_, FieldsArray_, ValuesArray_)

                Cmd_.Connection = Connection_
                Cmd_.Transaction = Transaction_

                Cmd_.ExecuteNonQuery()

                Succeed_ = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Cmd_.Dispose()
            End Try

            Return Succeed_
        End Function


        ''' <summary>
        ''' Returns every column of one link row, or a table with no rows if the key is missing. It
        ''' opens its own connection from CnString, so it cannot see rows written but not yet
        ''' committed in this instance's transaction. CanEdit and CanDelete rely on it to test
        ''' existence.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Cn_.Open()

                ' The filter text holds only the @RowID placeholder. The value is attached just
                ' after the connection is assigned.
                Cmd_ = Build_SelectAll_Command(TableName_, RowID & " = @RowID")

                Cmd_.Connection = Cn_
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            ' A failed Fill leaves the DataSet without tables. Adding an empty one lets callers
            ' always read Tables(0) and test Rows.Count instead of handling Nothing.
            If (Ds_.Tables.Count = 0) Then Ds_.Tables.Add()
            Return (Ds_.Tables(0))
        End Function


        ''' <summary>
        ''' Lists the deals linked to one contact in the current company, with each deal's details,
        ''' lookup names and active-comment count. IsActive_ filters the link rows and
        ''' CR_IsDealClosed_ filters on the deal. Where_ and SortFileds_ are appended as SQL text
        ''' and may refer to any column of the result, including aliases such as CR_DealStage_ID_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                   ByVal CR_IsDealClosed_ As ERP_Common.Enums.CR_IsDealClosed, _
                                   ByVal CR_Contact_ID_ As Int64, _
                                   ByVal Where_ As String, _
                                   ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim IsActive_Str_ As String = ""
                ' All adds no condition. Any enum value not listed also leaves the string empty,
                ' which has the same effect as All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.ActiveMember
                        IsActive_Str_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.InActiveMember
                        IsActive_Str_ = "and (A.IsActive=0)"
                End Select

                Dim CR_IsDealClosed_Str_ As String = ""
                ' This filter tests D.IsDealClosed, so it applies to the joined deal, not the link
                ' row. Because of the LEFT JOIN, a link whose deal row is missing has a NULL here
                ' and is dropped by Closed and by NotClosed but kept by All.
                Select Case CR_IsDealClosed_
                    Case ERP_Common.Enums.CR_IsDealClosed.All
                        CR_IsDealClosed_Str_ = ""
                    Case ERP_Common.Enums.CR_IsDealClosed.Closed
                        CR_IsDealClosed_Str_ = "and (D.IsDealClosed=1)"
                    Case ERP_Common.Enums.CR_IsDealClosed.NotClosed
                        CR_IsDealClosed_Str_ = "and (D.IsDealClosed=0)"
                End Select

                ' The inner query builds the full result with its aliases. It is later wrapped as
                ' the derived table Q, so the caller's Where_ and ORDER BY can use names like
                ' CR_WonReason_ID_N, which do not exist until the SELECT list is evaluated.
                Dim sql_1_ As String = ""
                sql_1_ &= "SELECT A.*" & ControlChars.NewLine
                sql_1_ &= ",D.RowCode" & ControlChars.NewLine
                sql_1_ &= ",D.DealName" & ControlChars.NewLine
                sql_1_ &= ",D.DealDescribe" & ControlChars.NewLine
                sql_1_ &= ",D.Amount" & ControlChars.NewLine
                sql_1_ &= ",D.CloseFDate" & ControlChars.NewLine
                sql_1_ &= ",D.IsDealClosed" & ControlChars.NewLine
                sql_1_ &= ",DS.RowName AS CR_DealStage_ID_N" & ControlChars.NewLine
                sql_1_ &= ",UIO.RowName AS SC_UserInfo_ID_DealOwner_N" & ControlChars.NewLine
                sql_1_ &= ",DT.RowName AS CR_DealType_ID_N" & ControlChars.NewLine
                sql_1_ &= ",WR.RowName AS CR_WonReason_ID_N" & ControlChars.NewLine
                sql_1_ &= ",LR.RowName AS CR_LostReason_ID_N" & ControlChars.NewLine
                sql_1_ &= ",OS.RowName AS CR_OriginalSource_ID_N" & ControlChars.NewLine
                sql_1_ &= ",FPT.Caption AS CR_Fix_PriorityType_ID_N" & ControlChars.NewLine
                ' A correlated subquery counts the active comments attached to the same deal. A
                ' deal with no comments gets 0, not NULL, because COUNT over no rows returns 0.
                sql_1_ &= ",CountComment = (SELECT COUNT(CDA.RowID) FROM CR_CommentDealAssociation CDA WHERE (CDA.CR_Deal_ID = A.CR_Deal_ID) AND (CDA.IsActive = 1))" & ControlChars.NewLine
                sql_1_ &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                sql_1_ &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                sql_1_ &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                ' Each join is a LEFT JOIN, so a link is still listed when its deal or any lookup
                ' is missing. The missing names come back as NULL.
                sql_1_ &= "LEFT JOIN CR_Deal D ON A.CR_Deal_ID = D.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_DealStage DS ON D.CR_DealStage_ID = DS.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo UIO ON D.SC_UserInfo_ID_DealOwner = UIO.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_DealType DT ON D.CR_DealType_ID = DT.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_WonReason WR ON D.CR_WonReason_ID = WR.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_LostReason LR ON D.CR_LostReason_ID = LR.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_OriginalSource OS ON D.CR_OriginalSource_ID = OS.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_Fix_PriorityType FPT ON D.CR_Fix_PriorityType_ID = FPT.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                sql_1_ &= "WHERE (1=1)" & ControlChars.NewLine
                ' The company always comes from CurrentCompanyInfo_ and the contact from the
                ' parameter, both bound as parameters. Where_ can narrow the result but runs on
                ' rows already limited to this company and contact.
                sql_1_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_1_ &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine
                sql_1_ &= CR_IsDealClosed_Str_ & ControlChars.NewLine
                sql_1_ &= IsActive_Str_ & ControlChars.NewLine

                Dim sql_ As String = ""
                ' The isolation setting runs in the same batch on this method's private
                ' connection. The read can therefore return rows other transactions have not yet
                ' committed, and it does not wait on their locks.
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT * FROM " & ControlChars.NewLine
                sql_ &= "(" & sql_1_ & ")Q" & ControlChars.NewLine
                sql_ &= "WHERE (1=1) " & ControlChars.NewLine
                ' Where_ follows "WHERE (1=1)" directly, so a non-empty filter must begin with AND
                ' or OR, for example "AND (Amount > 0)". An empty string adds nothing.
                sql_ &= Where_ & ControlChars.NewLine
                ' A SortFileds_ of spaces counts as empty and falls back to SortIndex ascending. A
                ' Nothing value throws at .Trim, which the Catch records, and the method returns
                ' an empty table.
                If SortFileds_.Trim.Length > 0 Then
                    sql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    sql_ &= "ORDER BY " & SortIndex & " ASC" & ControlChars.NewLine
                End If
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    ' The placeholder names in the SQL are built from the same constants as these
                    ' parameter names, for example "@" & GN_Company_ID. Both sides must change
                    ' together.
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            ' Same guard as in Select_By_RowID: on any failure the caller receives an empty table
            ' with no columns rather than Nothing.
            If (Ds_.Tables.Count = 0) Then Ds_.Tables.Add()
            Return (Ds_.Tables(0))
        End Function


        ''' <summary>
        ''' Mirror of Select_All from the deal side. It lists the contacts linked to one deal, with
        ''' each contact's code, name, lookup names and active-comment count, ordered by SortIndex_2
        ''' unless SortFileds_ is given. There is no deal-closed filter here.
        ''' </summary>
        Public Function Select_All_2(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                    ByVal CR_Deal_ID_ As Int64, _
                                    ByVal Where_ As String, _
                                    ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim IsActive_Str_ As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.ActiveMember
                        IsActive_Str_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.InActiveMember
                        IsActive_Str_ = "and (A.IsActive=0)"
                End Select

                Dim sql_1_ As String = ""
                sql_1_ &= "SELECT A.*" & ControlChars.NewLine
                sql_1_ &= ",C.RowCode" & ControlChars.NewLine
                sql_1_ &= ",C.RowName" & ControlChars.NewLine
                sql_1_ &= ",FPOC.RowName AS GN_Fix_PersonOrCompany_ID_N" & ControlChars.NewLine
                sql_1_ &= ",UIO.RowName AS SC_UserInfo_ID_ContactOwner_N" & ControlChars.NewLine
                sql_1_ &= ",LCS.RowName AS CR_LifecycleStage_ID_N" & ControlChars.NewLine
                sql_1_ &= ",LS.RowName AS CR_LeadStatus_ID_N" & ControlChars.NewLine
                sql_1_ &= ",OS.RowName AS CR_OriginalSource_ID_N" & ControlChars.NewLine
                sql_1_ &= ",FAT.Caption AS CR_Fix_AttractionType_ID_N" & ControlChars.NewLine
                ' Counts active comments tied to the contact through CR_CommentContactAssociation,
                ' not comments on the deal. Two links to the same contact under different deals
                ' therefore show the same number.
                sql_1_ &= ",CountComment = (SELECT COUNT(CCA.RowID) FROM CR_CommentContactAssociation CCA WHERE (CCA.CR_Contact_ID = A.CR_Contact_ID) AND (CCA.IsActive = 1))" & ControlChars.NewLine
                sql_1_ &= ",U1.RowName AS InsertedBy_N" & ControlChars.NewLine
                sql_1_ &= ",U2.RowName AS UpdatedBy_N" & ControlChars.NewLine
                sql_1_ &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_Contact C ON A.CR_Contact_ID = C.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN GN_Fix_PersonOrCompany FPOC ON C.GN_Fix_PersonOrCompany_ID = FPOC.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo UIO ON C.SC_UserInfo_ID_ContactOwner = UIO.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_LifecycleStage LCS ON C.CR_LifecycleStage_ID = LCS.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_LeadStatus LS ON C.CR_LeadStatus_ID = LS.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_OriginalSource OS ON C.CR_OriginalSource_ID = OS.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN CR_Fix_AttractionType FAT ON C.CR_Fix_AttractionType_ID = FAT.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                sql_1_ &= "WHERE (1=1)" & ControlChars.NewLine
                sql_1_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_1_ &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & ControlChars.NewLine
                sql_1_ &= IsActive_Str_ & ControlChars.NewLine

                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT * FROM " & ControlChars.NewLine
                sql_ &= "(" & sql_1_ & ")Q" & ControlChars.NewLine
                sql_ &= "WHERE (1=1) " & ControlChars.NewLine
                sql_ &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    sql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    ' The default order is SortIndex_2, the position of each contact within the
                    ' deal, matching the scope Get_New_SortIndex_2 uses.
                    sql_ &= "ORDER BY " & SortIndex_2 & " ASC" & ControlChars.NewLine
                End If
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            If (Ds_.Tables.Count = 0) Then Ds_.Tables.Add()
            Return (Ds_.Tables(0))
        End Function


        ''' <summary>
        ''' Returns only RowID and SortIndex for the links of one contact, in the current order.
        ''' Each row can then receive a new position through Update_SortIndex. Unlike the other
        ''' reads, it rethrows after recording the error, so a failed read stops the renumbering
        ''' instead of yielding an empty list.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                           ByVal CR_Contact_ID_ As Int64, _
                                                           ByVal Where_ As String, _
                                                           ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim IsActive_Str_ As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.ActiveMember
                        IsActive_Str_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.InActiveMember
                        IsActive_Str_ = "and (A.IsActive=0)"
                End Select

                Dim sql_1_ As String = ""
                ' Only the key and the sort column are selected. The outer ORDER BY and any Where_
                ' may refer to these two columns only.
                sql_1_ &= "SELECT A.RowID, A." & SortIndex & " " & ControlChars.NewLine
                sql_1_ &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                sql_1_ &= "WHERE (1=1)" & ControlChars.NewLine
                sql_1_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_1_ &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine
                sql_1_ &= IsActive_Str_ & ControlChars.NewLine

                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT * FROM " & ControlChars.NewLine
                sql_ &= "(" & sql_1_ & ")Q" & ControlChars.NewLine
                sql_ &= "WHERE (1=1) " & ControlChars.NewLine
                sql_ &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    sql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    sql_ &= "ORDER BY " & SortIndex & " ASC" & ControlChars.NewLine
                End If
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                ' Err_ is filled before rethrowing, so a caller that catches still finds the
                ' routine name and message there.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            ' There is no empty-table guard here because every failure path rethrows. Reaching
            ' this line means Fill succeeded and Tables(0) exists.
            Return (Ds_.Tables(0))
        End Function


        ''' <summary>
        ''' Deal-side counterpart of Select_RowIDsFor_RenumberSortIndex. It returns RowID and
        ''' SortIndex_2 for the contacts of one deal, for renumbering with Update_SortIndex_2, and
        ''' it also rethrows on failure.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex_2(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                                             ByVal CR_Deal_ID_ As Int64, _
                                                             ByVal Where_ As String, _
                                                             ByVal SortFileds_ As String) As DataTable

            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim IsActive_Str_ As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActive_Str_ = ""
                    Case ERP_Common.Enums.IsActive.ActiveMember
                        IsActive_Str_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.InActiveMember
                        IsActive_Str_ = "and (A.IsActive=0)"
                End Select

                Dim sql_1_ As String = ""
                ' Selects SortIndex_2, the per-deal position. Where_ and SortFileds_ can refer
                ' only to RowID and SortIndex_2.
                sql_1_ &= "SELECT A.RowID, A." & SortIndex_2 & " " & ControlChars.NewLine
                sql_1_ &= "FROM " & TableName_ & " A " & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & ControlChars.NewLine
                sql_1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & ControlChars.NewLine
                sql_1_ &= "WHERE (1=1)" & ControlChars.NewLine
                sql_1_ &= "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_1_ &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & ControlChars.NewLine
                sql_1_ &= IsActive_Str_ & ControlChars.NewLine

                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT * FROM " & ControlChars.NewLine
                sql_ &= "(" & sql_1_ & ")Q" & ControlChars.NewLine
                sql_ &= "WHERE (1=1) " & ControlChars.NewLine
                sql_ &= Where_ & ControlChars.NewLine
                If SortFileds_.Trim.Length > 0 Then
                    sql_ &= "ORDER BY " & SortFileds_ & ControlChars.NewLine
                Else
                    sql_ &= "ORDER BY " & SortIndex_2 & " ASC" & ControlChars.NewLine
                End If
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                Da_.SelectCommand = Cmd_
                Da_.Fill(Ds_)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw
            Finally
                Cmd_.Dispose()
                Da_.Dispose()
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Ds_.Tables(0))
        End Function


        ''' <summary>
        ''' Returns True when no other row in the current company links this deal to this contact.
        ''' The row RowID_ is left out of the count, so an edited row does not clash with itself. On
        ''' failure Result_ stays False, which reads as "not unique" and blocks the save rather than
        ''' allowing a duplicate.
        ''' </summary>
        Public Function IsUnique_CR_Deal_ID(ByVal CR_Deal_ID_ As Int64, _
                                            ByVal CR_Contact_ID_ As Int64, _
                                            ByVal RowID_ As Int64) _
                                            As Boolean

            Dim Result_ As Boolean = False
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT COUNT(*) " & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_ &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & ControlChars.NewLine
                sql_ &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine
                ' Excluding RowID_ is what lets one method serve both insert and edit. For a new
                ' row, pass a key that no existing row has, so nothing is excluded from the count.
                sql_ &= "AND (A." & RowID & " <> @" & RowID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                ' CommandTimeout is in seconds, so this check may wait up to 2000 seconds. The
                ' list reads above keep the SqlCommand default.
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                    .Parameters.AddWithValue("@" & RowID, RowID_)
                End With

                ' A count of 0 means unique. For example, an existing link 17 with the same deal
                ' and contact gives a count of 1 when checking a new row, but 0 when RowID_ is 17
                ' itself.
                Dim RecCount_ As Int64 = CLng(GetNumericValue(Cmd_.ExecuteScalar, 0))
                If (RecCount_ = 0) Then
                    Result_ = True
                Else
                    Result_ = False
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Deal_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_CR_Deal_ID"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Result_)
        End Function


        ''' <summary>
        ''' Gives the next SortIndex for a new link of this contact: one more than the highest
        ''' stored value in the current company, counting inactive rows. The read is uncommitted and
        ''' separate from the insert, so two callers at the same moment can receive the same number.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Int64) _
                                          As Decimal

            Dim Result_ As Int64 = 1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                ' ISNULL turns the MAX of an empty set into 0. A contact with no links gets 1, and
                ' one whose highest position is 3 gets 4.
                sql_ &= "SELECT ISNULL(MAX(A." & SortIndex & "),0) + 1" & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_ &= "AND (A." & CR_Contact_ID & " = @" & CR_Contact_ID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Contact_ID, CR_Contact_ID_)
                End With

                ' CLng rounds the result to a whole number. A fractional maximum such as 2.5 gives
                ' 3.5, which rounds to 4. If the query fails, Result_ keeps its starting value of
                ' 1.
                Result_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, 1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            ' The whole-number result is widened back to Decimal to match the SortIndex parameter
            ' of Insert_.
            Return (CDec(Result_))
        End Function


        ''' <summary>
        ''' Same as Get_New_SortIndex but scoped by deal and based on SortIndex_2. A deal with no
        ''' links gets 1.
        ''' </summary>
        Public Function Get_New_SortIndex_2(ByVal CR_Deal_ID_ As Int64) _
                                          As Decimal

            Dim Result_ As Int64 = 1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT ISNULL(MAX(A." & SortIndex_2 & "),0) + 1" & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & ControlChars.NewLine
                sql_ &= "AND (A." & CR_Deal_ID & " = @" & CR_Deal_ID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_

                With Cmd_
                    .Parameters.AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@" & CR_Deal_ID, CR_Deal_ID_)
                End With

                Result_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, 1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex_2"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (CDec(Result_))
        End Function


        ''' <summary>
        ''' Reads the stored SortIndex of one row. It returns -1 when the row does not exist or the
        ''' read fails, so callers can use -1 as "no position" because generated positions start at
        ''' 1.
        ''' </summary>
        Public Function Get_SortIndex(ByVal RowID_ As Int64) _
                                     As Decimal

            Dim Result_ As Decimal = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT A." & SortIndex & " " & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                ' -1 is both the starting value and the fallback handed to GetNumericValue, so a
                ' missing row and a NULL column both end as -1.
                Result_ = CDec(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_SortIndex"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Result_)
        End Function


        ''' <summary>
        ''' SortIndex_2 version of Get_SortIndex, with the same -1 result for a missing row, a NULL
        ''' value or a failure.
        ''' </summary>
        Public Function Get_SortIndex_2(ByVal RowID_ As Int64) _
                                     As Decimal

            Dim Result_ As Decimal = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT A." & SortIndex_2 & " " & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                Result_ = CDec(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_SortIndex_2"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Result_)
        End Function


        ''' <summary>
        ''' Returns the contact key of one link, or -1 when the row is missing or the read fails.
        ''' The lookup ignores company, so any RowID is found.
        ''' </summary>
        Public Function Get_CR_Contact_ID(ByVal RowID_ As Int64) _
                                          As Int64

            Dim Result_ As Int64 = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT A." & CR_Contact_ID & " " & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                Result_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Result_)
        End Function


        ''' <summary>
        ''' Returns the deal key of one link, or -1 when the row is missing or the read fails.
        ''' CanEdit and CanDelete use it to hand the check over to the owning deal.
        ''' </summary>
        Public Function Get_CR_Deal_ID(ByVal RowID_ As Int64) _
                                          As Int64

            Dim Result_ As Int64 = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim sql_ As String = ""
                sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & ControlChars.NewLine
                sql_ &= "SELECT A." & CR_Deal_ID & " " & ControlChars.NewLine
                sql_ &= "FROM " & TableName_ & " A" & ControlChars.NewLine
                sql_ &= "WHERE (A." & RowID & " = @" & RowID & ")" & ControlChars.NewLine
                sql_ &= ControlChars.NewLine

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = sql_
                Cmd_.Parameters.AddWithValue("@" & RowID, RowID_)

                Result_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_CR_Deal_ID"
            Finally
                Cmd_ = Nothing
                If (Cn_.State = ConnectionState.Open) Then Cn_.Close()
            End Try

            Return (Result_)
        End Function


        ''' <summary>
        ''' A link counts as editable when it exists and its deal passes CR_Deal.CanEdit. The deal
        ''' is asked with its own message display turned off, so at most one message box appears,
        ''' from this method, when IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, _
                                ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False
            ' Clearing first means any message shown below comes from this check, not from an
            ' earlier call.
            Err_.ClearErr()

            Dim Dt_Temp_ As DataTable = Select_By_RowID(RowID_)
            If (Dt_Temp_.Rows.Count = 0) Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                ' This second round trip reads only the deal key, after Select_By_RowID has
                ' confirmed the row exists. If the lookup fails it yields -1, which is then passed
                ' to CR_Deal.CanEdit.
                Dim CR_Deal_ID_ As Int64 = Get_CR_Deal_ID(RowID_)
                Dim Cls_CR_Deal_ As New CR_Deal
                If (Cls_CR_Deal_.CanEdit(CR_Deal_ID_, False)) Then
                    Result_ = True
                End If
            End If

            ' The message comes from whatever Err_ holds at this point: the not-found text above,
            ' or whatever the deal check or a failed read recorded.
            If (Result_ = False And IsShowErrMsg_ = True) Then
                Err_.MsgErr()
            End If

            Return (Result_)
        End Function


        ''' <summary>
        ''' Same pattern as CanEdit, for deletion. The row must exist, and the owning deal must pass
        ''' CR_Deal.CanDelete with its own messages turned off. Delete_ does not call this, so
        ''' callers must.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, _
                                  ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Result_ As Boolean = False
            Err_.ClearErr()

            Dim Dt_Temp_ As DataTable = Select_By_RowID(RowID_)
            If (Dt_Temp_.Rows.Count = 0) Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                Dim CR_Deal_ID_ As Int64 = Get_CR_Deal_ID(RowID_)
                Dim Cls_CR_Deal_ As New CR_Deal
                ' The deal alone decides. Nothing about the link row itself, such as IsActive, is
                ' checked here.
                If (Cls_CR_Deal_.CanDelete(CR_Deal_ID_, False)) Then
                    Result_ = True
                End If
            End If

            If (Result_ = False And IsShowErrMsg_ = True) Then
                Err_.MsgErr()
            End If

            Return (Result_)
        End Function

    End Class

End Namespace
