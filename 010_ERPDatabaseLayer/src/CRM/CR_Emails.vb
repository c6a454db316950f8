Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports ERP_Common

Namespace CRM
    Public Class CR_Emails

        ''' <summary>
        ''' Prefix joined with each method name into Err_.ErrRutine, so a logged error names both
        ''' the class and the routine that failed.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_Emails."

        ''' <summary>
        ''' Passed to the SQL_Builder functions by the write methods and Select_By_RowID. The
        ''' hand-written SQL in the Select and Get methods spells CR_Emails literally, so a table
        ''' rename has to touch both places.
        ''' </summary>
        Public Const TableName_ As String = "CR_Emails"

        ''' <summary>
        ''' These constants become the column lists handed to the Build_* functions, so each string
        ''' must match the database column name exactly.
        ''' </summary>
        Public Const RowID As String = "RowID" '/* PK */
        Public Const GN_Company_ID As String = "GN_Company_ID" '/* Company */
        Public Const CR_Contact_ID As String = "CR_Contact_ID" '/* Contact */
        Public Const EmailAdrs As String = "EmailAdrs" '/* ایمیل */
        Public Const IsPrimary As String = "IsPrimary" '/* تعیین ایمیل اصلی */
        Public Const SortIndex As String = "SortIndex" '/* عدد مرتب سازی */
        Public Const IsActive As String = "IsActive" '/* غیر فعال */
        Public Const RowDesc As String = "RowDesc" '/* توضیحات */
        Public Const InsertedBy As String = "InsertedBy" '/* ایجاد کننده */
        Public Const UpdatedBy As String = "UpdatedBy" '/* آخرین ویرایش کننده */
        Public Const FDateInsert As String = "FDateInsert" '/* تاریخ درج شمسی */
        Public Const FDateUpdate As String = "FDateUpdate" '/* تاریخ آخرین ویرایش شمسی */
        Public Const FTimeInsert As String = "FTimeInsert" '/* ساعت درج */
        Public Const FTimeUpdate As String = "FTimeUpdate" '/* ساعت آخرین ویرایش */
        Public Const InsertServerDateTime As String = "InsertServerDateTime" '/* تاریخ و ساعت ثبت درج در سرور */
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime" '/* تاریخ و ساعت آخرین ویرایش در سرور */
        Public Const RowUpdateVersion As String = "RowUpdateVersion" '/* ستون کنترل ویرایش همزمان توسط چند کاربر همزمان */
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue" '/* این ستون باید با مقدار سایر جداول مربوط به شرکت های دیگر همخوانی نداشته باشد */

        ''' <summary>
        ''' Used only by the write methods (Insert_, Update_, Update_SortIndex,
        ''' Update_IsPrimary_To_False, Delete_). The caller owns both objects: this class never
        ''' opens, commits, rolls back or closes them.
        ''' </summary>
        Private Transaction_ As SqlClient.SqlTransaction
        Private Connection_ As SqlClient.SqlConnection

        Public Property Transaction() As SqlClient.SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlClient.SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection() As SqlClient.SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlClient.SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' The transaction should belong to the given connection. ADO.NET rejects a command whose
        ''' transaction is on a different connection, and the write methods would then catch that
        ''' and return False.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlClient.SqlTransaction, ByVal _Connection As SqlClient.SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Until they are set through the
        ''' properties, every write method fails at ExecuteNonQuery and returns False with Err_
        ''' filled. The read methods still work because they open their own connection.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Adds one email row for the current company and user, returning True once ExecuteNonQuery
        ''' finishes without an exception. IsActive, UpdatedBy and the server timestamp columns are
        ''' not in the column list, so they get whatever the table supplies for omitted columns.
        ''' </summary>
        Public Function Insert_(ByVal CR_Contact_ID_ As Int64, _
            ByVal EmailAdrs_ As String, _
            ByVal IsPrimary_ As Boolean, _
            ByVal SortIndex_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                ' Company, user, Persian date and time come from the signed-in session, not from
                ' the arguments. Callers cannot insert on behalf of another company or user.
                Dim CompanyID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                Dim UserID_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' The column array and the value array are parallel: the nth name receives the nth
                ' value. Adding a column means inserting it at the same position in both arrays.
                cmd_ = _
                    Build_Insert_Command(TableName_, _
                    New Object() {GN_Company_ID, CR_Contact_ID, EmailAdrs, IsPrimary, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}, _
                    New Object() {CompanyID_, CR_Contact_ID_, EmailAdrs_, IsPrimary_, SortIndex_, RowDesc_, UserID_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_})

                ' Attaching the caller's Transaction_ makes this insert commit or roll back
                ' together with whatever else the caller does in that transaction.
                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.ExecuteNonQuery()

                ' True is set regardless of the affected row count, unlike Update_ and Delete_,
                ' which check it.
                Ret_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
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
                ' The command is disposed but its Connection_ is left open for the caller's next
                ' statement.
                cmd_.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Rewrites the editable fields of one row and stamps the editor, the Persian date and
        ''' time, the server time and an incremented RowUpdateVersion. Returns True only if at least
        ''' one row changed, so an unknown RowID_ yields False with Err_ left untouched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Int64, _
            ByVal CR_Contact_ID_ As Int64, _
            ByVal EmailAdrs_ As String, _
            ByVal IsPrimary_ As Boolean, _
            ByVal SortIndex_ As Decimal, _
            ByVal RowDesc_ As String, _
            ByVal IsActive_ As Boolean) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand
            Dim myRowsAffect As Int32

            Try


                Dim UserID_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' These two values are SQL text behind a marker prefix rather than data. GETDATE()
                ' takes the timestamp from the database server, and RowUpdateVersion + 1 reads the
                ' row's own current counter, so each successful update raises it by exactly one
                ' (for example 4 becomes 5).
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' The WHERE text references @RowID, which the builder does not supply. The
                ' parameter is added separately after the command is built, and the command would
                ' fail without it.
                cmd_ = _
                    Build_Update_Command(TableName_, _
                    New Object() {IsActive, CR_Contact_ID, EmailAdrs, IsPrimary, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}, _
                    New Object() {IsActive_, CR_Contact_ID_, EmailAdrs_, IsPrimary_, SortIndex_, RowDesc_, UserID_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}, _
                    "(RowID = @RowID)")

                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.Parameters.AddWithValue("@RowID", RowID_)

                myRowsAffect = cmd_.ExecuteNonQuery()
                If myRowsAffect > 0 Then
                    Ret_ = True
                End If

            Catch ex As SqlClient.SqlException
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
                cmd_.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Changes only SortIndex. No audit stamps are written and RowUpdateVersion is not
        ''' incremented, so a renumbering pass does not look like a user edit. Returns False when no
        ''' row has RowID_.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Int64, _
            ByVal SortIndex_ As Decimal) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand
            Dim myRowsAffect As Int32

            Try

                cmd_ = _
                    Build_Update_Command(TableName_, _
                    New Object() {SortIndex}, _
                    New Object() {SortIndex_}, _
                    "(RowID = @RowID)")

                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.Parameters.AddWithValue("@RowID", RowID_)

                myRowsAffect = cmd_.ExecuteNonQuery()
                If myRowsAffect > 0 Then
                    Ret_ = True
                End If

            Catch ex As SqlClient.SqlException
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
                cmd_.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Clears IsPrimary on every email of the contact, with no company or RowID filter. Returns
        ''' True even when the contact has no rows. Running it before Insert_ or Update_ with
        ''' IsPrimary_ = True on the same Transaction_ leaves the contact with a single primary
        ''' email.
        ''' </summary>
        Public Function Update_IsPrimary_To_False(ByVal CR_Contact_ID_ As Int64) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                cmd_ = _
                    Build_Update_Command(TableName_, _
                    New Object() {IsPrimary}, _
                    New Object() {False}, _
                    "(CR_Contact_ID = @CR_Contact_ID)")

                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_
                cmd_.Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)

                cmd_.ExecuteNonQuery()

                Ret_ = True

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
                End With
            Finally
                cmd_.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Deletes by primary key through Build_Delete_Command. The key column and value are passed
        ''' as parallel arrays, as in the other builders. Returns True only when a row was actually
        ''' removed, so deleting an already-missing row gives False.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean

            Dim Ret_ As Boolean = False
            Dim cmd_ As New SqlClient.SqlCommand
            Dim myRowsAffect As Int32

            Try

                cmd_ = _
                    Build_Delete_Command(TableName_, _
                    New Object() {RowID}, _
                    New Object() {RowID_})

                cmd_.Connection = Connection_
                cmd_.Transaction = Transaction_

                myRowsAffect = cmd_.ExecuteNonQuery()
                If myRowsAffect > 0 Then
                    Ret_ = True
                End If

            Catch ex As SqlClient.SqlException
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
                cmd_.Dispose()
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Reads one row by primary key, with no company filter, on a fresh connection from
        ''' PublicVariables.CnString rather than Connection_. The query therefore does not run
        ''' inside the caller's Transaction_.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable

            Dim DT_ As New DataTable
            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter

            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                ' The connection is opened explicitly and closed in Finally, so its lifetime
                ' covers only this one fill.
                cn_.Open()

                cmd_ = _
                    Build_SelectAll_Command(TableName_, "RowID = @RowID")

                cmd_.Connection = cn_
                cmd_.Parameters.AddWithValue("@RowID", RowID_)
                DA_.SelectCommand = cmd_
                DA_.Fill(DS_)

            Catch ex As SqlClient.SqlException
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
                cmd_.Dispose()
                DA_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            ' If Fill never ran because an exception occurred, DS_ has no tables and the caller
            ' gets the empty DT_ with no columns or rows. CanEdit and CanDelete treat that the
            ' same as "row not found".
            Return If(DS_.Tables.Count > 0, DS_.Tables(0), DT_)

        End Function

        ''' <summary>
        ''' Lists a contact's emails in the current company, with the inserting and updating users'
        ''' names added as InsertedBy_N and UpdatedBy_N. Where_ and SortFileds_ are raw SQL
        ''' fragments from the caller. An error returns an empty table and fills Err_.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
            ByVal CR_Contact_ID_ As Int64, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String) As DataTable

            Dim DT_ As New DataTable
            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter

            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim sqlIsActive_ As String = ""

                ' An IsActive_ value matching none of the three cases leaves the filter empty,
                ' which behaves like All.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        sqlIsActive_ = ""
                    Case ERP_Common.Enums.IsActive.OnlyIsActive
                        sqlIsActive_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.OnlyNotIsActive
                        sqlIsActive_ = "and (A.IsActive=0)"
                End Select

                ' The inner query is built first and then wrapped as derived table Q. This lets
                ' the caller's Where_ and SortFileds_ refer to the joined alias columns such as
                ' InsertedBy_N by plain name.
                Dim sql_ As String = ""
                sql_ &= "SELECT A.*" & vbCrLf
                sql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                sql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                sql_ &= "FROM CR_Emails A " & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                sql_ &= "WHERE (1=1)" & vbCrLf
                sql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sql_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                sql_ &= sqlIsActive_ & vbCrLf

                Dim strSql_ As String = ""
                ' READ UNCOMMITTED lets the list read rows that other sessions have not yet
                ' committed, and it does not wait on their locks.
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & sql_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended verbatim after "WHERE (1=1)", so it must be empty or start
                ' with AND/OR. For example, Where_ = "AND (IsPrimary = 1)" with SortFileds_ = ""
                ' returns only primary emails ordered by SortIndex ascending.
                strSql_ &= Where_ & vbCrLf
                ' Calling Trim on a Nothing SortFileds_ throws, which the general handler catches,
                ' so the method then returns an empty table. Callers pass "" for the default
                ' order.
                If SortFileds_.Trim.Length > 0 Then
                    strSql_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    strSql_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                With cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                DA_.SelectCommand = cmd_
                DA_.Fill(DS_)

            Catch ex As SqlClient.SqlException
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
                cmd_.Dispose()
                DA_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return If(DS_.Tables.Count > 0, DS_.Tables(0), DT_)

        End Function

        ''' <summary>
        ''' Returns the contact's emails whose IsPrimary is set, in the current company. The query
        ''' has no ORDER BY, so if more than one row is flagged their order is unspecified. The
        ''' IsActive_ and Where_ filters work as in Select_All.
        ''' </summary>
        Public Function Select_Contact_Primary_Record(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
            ByVal CR_Contact_ID_ As Int64, _
            ByVal Where_ As String) As DataTable

            Dim DT_ As New DataTable
            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter

            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim sqlIsActive_ As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        sqlIsActive_ = ""
                    Case ERP_Common.Enums.IsActive.OnlyIsActive
                        sqlIsActive_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.OnlyNotIsActive
                        sqlIsActive_ = "and (A.IsActive=0)"
                End Select

                Dim sql_ As String = ""
                sql_ &= "SELECT A.*" & vbCrLf
                sql_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                sql_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                sql_ &= "FROM CR_Emails A " & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                sql_ &= "WHERE (1=1)" & vbCrLf
                sql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sql_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                ' SQL Server converts the string 'True' to 1 when it is compared with a bit
                ' column, so this matches rows whose flag is set.
                sql_ &= "AND (A.IsPrimary = 'True')" & vbCrLf
                sql_ &= sqlIsActive_ & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & sql_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                With cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                DA_.SelectCommand = cmd_
                DA_.Fill(DS_)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
                End With
            Finally
                cmd_.Dispose()
                DA_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return If(DS_.Tables.Count > 0, DS_.Tables(0), DT_)

        End Function

        ''' <summary>
        ''' Same filtering and ordering rules as Select_All, but returns only RowID and SortIndex. A
        ''' caller can walk the ordered rows and pass new consecutive values to Update_SortIndex.
        ''' The joins on SC_UserInfo contribute no columns here.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
            ByVal CR_Contact_ID_ As Int64, _
            ByVal Where_ As String, _
            ByVal SortFileds_ As String) As DataTable

            Dim DT_ As New DataTable
            Dim DS_ As New DataSet
            Dim DA_ As New SqlClient.SqlDataAdapter

            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim sqlIsActive_ As String = ""

                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        sqlIsActive_ = ""
                    Case ERP_Common.Enums.IsActive.OnlyIsActive
                        sqlIsActive_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.OnlyNotIsActive
                        sqlIsActive_ = "and (A.IsActive=0)"
                End Select

                Dim sql_ As String = ""
                sql_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                sql_ &= "FROM CR_Emails A " & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                sql_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                sql_ &= "WHERE (1=1)" & vbCrLf
                sql_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                sql_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                sql_ &= sqlIsActive_ & vbCrLf

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT * FROM " & vbCrLf
                strSql_ &= "(" & sql_ & ")Q" & vbCrLf
                strSql_ &= "WHERE (1=1) " & vbCrLf
                strSql_ &= Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    strSql_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    strSql_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                With cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With
                DA_.SelectCommand = cmd_
                DA_.Fill(DS_)

            Catch ex As SqlClient.SqlException
                ' Err_.ErrRutine records "Select_RowIDs" for this method, so search logs by that
                ' name.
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
                cmd_.Dispose()
                DA_.Dispose()
                If cn_.State = ConnectionState.Open Then cn_.Close()
            End Try

            Return If(DS_.Tables.Count > 0, DS_.Tables(0), DT_)

        End Function

        ''' <summary>
        ''' Computes the next SortIndex for a contact as the highest existing value plus one.
        ''' Inactive rows are counted too. It runs on its own connection outside Transaction_ under
        ''' READ UNCOMMITTED, so it also sees uncommitted rows.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Int64) As Decimal

            ' Ret_ is Int64 although the function returns Decimal, so any fraction is lost. With
            ' an existing maximum of 2.5, the query yields 3.5, and CType to Int64 rounds half to
            ' even, giving 4.
            Dim Ret_ As Int64 = 1
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' ISNULL covers the empty case: a contact with no emails gets MAX = NULL, so the
                ' result is 0 + 1 = 1. With existing values 1, 2 and 5, the result is 6.
                strSql_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                strSql_ &= "FROM CR_Emails A" & vbCrLf
                strSql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                strSql_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                With cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                ' 1 is the fallback handed to GetNumericValue for the scalar. On an exception Ret_
                ' keeps its initial 1, so a failed lookup still returns 1 with Err_ filled.
                Ret_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar, 1), Int64)

            Catch ex As SqlClient.SqlException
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
                ' The command reference is dropped rather than disposed. Closing the connection is
                ' what releases the server resources.
                cmd_ = Nothing
                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If
            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Looks up the contact that owns an email row. It returns -1 when the row is missing
        ''' (ExecuteScalar yields Nothing) or when an error occurs, so check Err_ to tell these
        ''' apart.
        ''' </summary>
        Public Function Get_CR_Contact_ID(ByVal RowID_ As Int64) As Int64

            Dim Ret_ As Int64 = -1
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT A.CR_Contact_ID " & vbCrLf
                strSql_ &= "FROM CR_Emails A" & vbCrLf
                strSql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                ' CommandTimeout is in seconds, so this single-row lookup may wait up to 2000
                ' seconds before timing out.
                cmd_.CommandTimeout = 2000
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Ret_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar, -1), Int64)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With

            Finally
                cmd_ = Nothing

                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If

            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Returns the user RowID stored in InsertedBy for the email row, or -1 when the row is
        ''' missing or the query fails. CanEdit and CanDelete compare this value with the current
        ''' user.
        ''' </summary>
        Public Function Get_InsertedBy(ByVal RowID_ As Int64) As Int64

            Dim Ret_ As Int64 = -1
            Dim cn_ As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim cmd_ As New SqlClient.SqlCommand

            Try

                Dim strSql_ As String = ""
                strSql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                strSql_ &= "SELECT A.InsertedBy " & vbCrLf
                strSql_ &= "FROM CR_Emails A" & vbCrLf
                strSql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                strSql_ &= vbCrLf

                cn_.Open()
                cmd_.Connection = cn_
                cmd_.CommandTimeout = 2000
                cmd_.CommandType = CommandType.Text
                cmd_.CommandText = strSql_
                cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Ret_ = CType(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(cmd_.ExecuteScalar, -1), Int64)

            Catch ex As SqlClient.SqlException
                With PublicVariables.Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = Err.Number & "/" & ex.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_InsertedBy"
                End With

            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_InsertedBy"
                End With

            Finally
                cmd_ = Nothing

                If cn_.State = ConnectionState.Open Then
                    cn_.Close()
                End If

            End Try

            Return Ret_

        End Function

        ''' <summary>
        ''' Decides whether the current user may edit the row. The row must exist, and then either
        ''' the user holds the edit-all permission or is the one who inserted it. On refusal the
        ''' reason is left in Err_.ErrDesc and shown only if IsShowErrMsg_ is True.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Ret_ As Boolean = False

            ' Clearing first ensures that any description found later was produced by this check,
            ' not left over from an earlier call.
            PublicVariables.Err_.ClearErr()

            ' If Select_By_RowID itself fails, it also returns zero rows. This message then
            ' overwrites the database error it had recorded.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

            ElseIf Not General.Functions.IsAccess(ERP_Common.Enums.EnumUserForms.CR_SearchContacts_Edit_All, False) _
            AndAlso Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
                ' The ownership message is written only if nothing is already in ErrDesc. A
                ' database error recorded by Get_InsertedBy therefore survives and is what the
                ' user sees.
                If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                    "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
            Else
                Ret_ = True
            End If

            If Ret_ = False And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Ret_

        End Function

        ''' <summary>
        ''' Same decision as CanEdit, but checks the delete-all permission and fills in the
        ''' delete-specific messages. The existence check, the owner fallback and the way errors are
        ''' kept all follow the same order.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim Ret_ As Boolean = False

            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            ElseIf Not General.Functions.IsAccess(ERP_Common.Enums.EnumUserForms.CR_SearchContacts_Delete_All, False) _
            AndAlso Get_InsertedBy(RowID_) <> PublicVariables.CurrentUserInfo_.RowID Then
                If String.IsNullOrEmpty(PublicVariables.Err_.ErrDesc) Then PublicVariables.Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & _
                    "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
            Else
                Ret_ = True
            End If

            ' And evaluates both operands, but both are plain Booleans, so the result is the same
            ' as with AndAlso.
            If Ret_ = False And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return Ret_

        End Function


    End Class
End Namespace
