Option Explicit On

Imports System.Data.SqlClient
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.FarsiDate
Imports ERP_Common
Imports ERP_Common.PublicVariables

Namespace CRM
    ''' <summary>
    ''' Data access for the CR_ContactAddresses table. Insert_, the Update_ methods and Delete_ run
    ''' on the Connection and Transaction the caller sets. The Select and Get methods open their own
    ''' connection from CnString each time. Every method records a failure in Err_. The write
    ''' methods and Get methods then return False or -1, while Select_All,
    ''' Select_Contact_Primary_Record and Select_RowIDsFor_RenumberSortIndex rethrow.
    ''' </summary>
    Public Class CR_ContactAddresses

        ''' <summary>
        ''' Prefix joined to the method name in each catch block to fill Err_.ErrRutine, for example
        ''' "ERP_DatabaseLayer.CRM.CR_ContactAddresses.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CRM.CR_ContactAddresses."
        ''' <summary>
        ''' Table name passed to Build_Insert_Command, Build_Update_Command, Build_Delete_Command
        ''' and Build_SelectAll_Command. The hand-written SQL in the Select and Get methods spells
        ''' the table name out again, so renaming the table means changing both places.
        ''' </summary>
        Public Const TableName_ As String = "CR_ContactAddresses"

        'Fields Of CR_ContactAddresses Table
        'Key Fields
        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' Column-name constants used to fill the Columns_ arrays. Each must match a real column
        ''' name, because the builders receive these strings as column names.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CR_Contact_ID As String = "CR_Contact_ID"
        Public Const GN_AddressType_ID As String = "GN_AddressType_ID"
        Public Const GN_Country_ID As String = "GN_Country_ID"
        Public Const GN_Province_ID As String = "GN_Province_ID"
        Public Const GN_City_ID As String = "GN_City_ID"
        Public Const Adrs As String = "Adrs"
        Public Const PelakNo As String = "PelakNo"
        Public Const PostalCode As String = "PostalCode"
        Public Const IsPrimary As String = "IsPrimary"
        Public Const SortIndex As String = "SortIndex"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        'System Information Fields
        Public Const InsertedBy As String = "InsertedBy"
        ''' <summary>
        ''' Audit columns. Insert_ fills InsertedBy, FDateInsert and FTimeInsert. Update_ fills
        ''' UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime and RowUpdateVersion.
        ''' Update_SortIndex and Update_IsPrimary_To_False change none of them.
        ''' </summary>
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        ''' <summary>
        ''' Written only by Insert_. Update_ does not list it, so the value given at insert time
        ''' stays on the row.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#Region "Transaction and Connection"

        ''' <summary>
        ''' Supplied by the caller and used only by the write methods, so several writes can share
        ''' one transaction. The read methods ignore both fields.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Me.Transaction_ = Value
            End Set
        End Property

        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Me.Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor for writes. The connection must be open and, when a transaction is
        ''' given, it must belong to that connection, because the commands run on exactly these
        ''' objects.
        ''' </summary>
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. The read methods still work, but a write
        ''' method then runs its command with no connection: ADO.NET throws, the catch fills Err_,
        ''' and the method returns False unless the properties are set first.
        ''' </summary>
        Sub New()

        End Sub

#End Region

        ''' <summary>
        ''' Adds one address row for the current company. Country, province and city are typed
        ''' Object so that a -1 can be replaced by DBNull. The result is True whenever
        ''' ExecuteNonQuery does not throw.
        ''' </summary>
        Public Function Insert_(ByVal CR_Contact_ID_ As Long, ByVal GN_AddressType_ID_ As Long, ByVal GN_Country_ID_ As Object, ByVal GN_Province_ID_ As Object, ByVal GN_City_ID_ As Object, ByVal Adrs_ As String, ByVal PelakNo_ As String, ByVal PostalCode_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim Rtn_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                ' The -1 sentinel means "no value". For example, GN_City_ID_ = -1 stores NULL in
                ' GN_City_ID, while GN_City_ID_ = 12 stores 12. All three columns follow the same
                ' rule.
                If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
                If GN_Province_ID_ = -1 Then GN_Province_ID_ = DBNull.Value
                If GN_City_ID_ = -1 Then GN_City_ID_ = DBNull.Value

                '------------------------------------------------------------------------------------------------------------------------------- 
                Dim CompanyID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim UserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                ' Date and time are taken on the client as strings, through strFarsiDate and
                ' MyFormatTime, and stored in FDateInsert and FTimeInsert.
                Dim SaveDate_ As String = strFarsiDate
                Dim SaveTime_ As String = MyFormatTime()
                '-------------------------------------------------------------------------------------------------------------------------------

                Dim Columns_() As Object = {GN_Company_ID _
                ,CR_Contact_ID _
                ,GN_AddressType_ID _
                ,GN_Country_ID _
                ,GN_Province_ID _
                ,GN_City_ID _
                ,Adrs _
                ,PelakNo _
                ,PostalCode _
                ,IsPrimary _
                ,SortIndex _
                ,RowDesc _
                ,InsertedBy _
                ,FDateInsert _
                ,FTimeInsert _
                ,UniqueIdentifierValue _
                }

                Dim Values_() As Object = {CompanyID_ _
                ,CR_Contact_ID_ _
                ,GN_AddressType_ID_ _
                ,GN_Country_ID_ _
                ,GN_Province_ID_ _
                ,GN_City_ID_ _
                ,Adrs_ _
                ,PelakNo_ _
                ,PostalCode_ _
                ,IsPrimary_ _
                ,SortIndex_ _
                ,RowDesc_ _
                ,UserID_ _
                ,SaveDate_ _
                ,SaveTime_ _
                ,UniqueIdentifierValue_ _
                }

                ' Replaces the SqlCommand created at declaration with the one returned by the
                ' builder. That returned command is the one the Finally block disposes.
                Cmd_ = Build_Insert_Command(TableName_, Columns_, Values_)

                ' Both assignments are needed. A SqlCommand whose connection has an open local
                ' transaction must carry that same transaction, or ExecuteNonQuery throws.
                Cmd_.Connection = Me.Connection_
                Cmd_.Transaction = Me.Transaction_

                ' The affected-row count is ignored here, unlike in Update_. Any run that does not
                ' throw counts as success.
                Cmd_.ExecuteNonQuery()

                Rtn_ = True

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on success and on failure, so the builder's command is always released.
                Cmd_.Dispose()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Rewrites every editable column of one row, including IsActive. GN_Company_ID and
        ''' UniqueIdentifierValue are left unchanged. It returns True only when at least one row
        ''' matched RowID_, so an unknown RowID gives False without an Err_ entry being written.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal CR_Contact_ID_ As Long, ByVal GN_AddressType_ID_ As Long, ByVal GN_Country_ID_ As Object, ByVal GN_Province_ID_ As Object, ByVal GN_City_ID_ As Object, ByVal Adrs_ As String, ByVal PelakNo_ As String, ByVal PostalCode_ As String, ByVal IsPrimary_ As Boolean, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            Dim Rtn_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try
                ' Same -1 to DBNull mapping as Insert_. Passing -1 therefore clears a location
                ' column that previously held a value.
                If GN_Country_ID_ = -1 Then GN_Country_ID_ = DBNull.Value
                If GN_Province_ID_ = -1 Then GN_Province_ID_ = DBNull.Value
                If GN_City_ID_ = -1 Then GN_City_ID_ = DBNull.Value

                '------------------------------------------------------------------------------------------------------------------------------- 
                Dim UserID_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim SaveDate_ As String = strFarsiDate
                Dim SaveTime_ As String = MyFormatTime()
                ' Unlike the other values, these two strings hold SQL expressions behind a marker
                ' prefix: server GETDATE() and the row's current RowUpdateVersion plus one.
                ' Build_Update_Command receives them in the same Values_ array as the data values.
                Dim ServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                '-------------------------------------------------------------------------------------------------------------------------------

                Dim Columns_() As Object = {IsActive _
                ,CR_Contact_ID _
                ,GN_AddressType_ID _
                ,GN_Country_ID _
                ,GN_Province_ID _
                ,GN_City_ID _
                ,Adrs _
                ,PelakNo _
                ,PostalCode _
                ,IsPrimary _
                ,SortIndex _
                ,RowDesc _
                ,UpdatedBy _
                ,FDateUpdate _
                ,FTimeUpdate _
                ,UpdateServerDateTime _
                ,RowUpdateVersion _
                }

                Dim Values_() As Object = {IsActive_ _
                ,CR_Contact_ID_ _
                ,GN_AddressType_ID_ _
                ,GN_Country_ID_ _
                ,GN_Province_ID_ _
                ,GN_City_ID_ _
                ,Adrs_ _
                ,PelakNo_ _
                ,PostalCode_ _
                ,IsPrimary_ _
                ,SortIndex_ _
                ,RowDesc_ _
                ,UserID_ _
                ,SaveDate_ _
                ,SaveTime_ _
                ,ServerDateTime_ _
                ,RowUpdateVersion_ _
                }

                ' The WHERE text refers to @RowID, which the builder is not given a value for. The
                ' parameter added two lines later is required; without it the statement fails when
                ' executed.
                Cmd_ = Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")

                Cmd_.Connection = Me.Connection_
                Cmd_.Transaction = Me.Transaction_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                ' Counts matched rows. For example, RowID_ = 55 with no such row affects 0 rows
                ' and returns False, while an existing row returns True.
                If Cmd_.ExecuteNonQuery() > 0 Then
                    Rtn_ = True
                End If

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Changes only SortIndex on one row and leaves UpdatedBy, the update date and time fields,
        ''' and RowUpdateVersion as they were. The RowID and SortIndex pairs returned by
        ''' Select_RowIDsFor_RenumberSortIndex fit its arguments directly.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean

            Dim Rtn_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                ' One-column update: Columns_ and Values_ each hold a single entry.
                Dim Columns_() As Object = {SortIndex}
                Dim Values_() As Object = {SortIndex_}
                Cmd_ = Build_Update_Command(TableName_, Columns_, Values_, "(RowID = @RowID)")

                Cmd_.Connection = Me.Connection_
                Cmd_.Transaction = Me.Transaction_

                ' Supplies the @RowID used in the WHERE text passed to Build_Update_Command.
                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                ' False when no row has this RowID, matching Update_.
                If Cmd_.ExecuteNonQuery() > 0 Then
                    Rtn_ = True
                End If

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_SortIndex"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Sets IsPrimary to False on every address of the contact. The filter uses CR_Contact_ID
        ''' alone, not GN_Company_ID. Insert_ and Update_ never clear other rows' primary flags, so
        ''' this call is the step that does it.
        ''' </summary>
        Public Function Update_IsPrimary_To_False(ByVal CR_Contact_ID_ As Long) As Boolean

            Dim Rtn_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                Dim Columns_() As Object = {IsPrimary}
                ' The Boolean False is the value written to the IsPrimary column.
                Dim Values_() As Object = {False}
                Cmd_ = Build_Update_Command(TableName_, Columns_, Values_, "(CR_Contact_ID = @CR_Contact_ID)")

                Cmd_.Connection = Me.Connection_
                Cmd_.Transaction = Me.Transaction_

                Cmd_.Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)

                ' The row count is ignored, so a contact with no addresses still returns True.
                Cmd_.ExecuteNonQuery()

                Rtn_ = True

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_IsPrimary_To_False"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Removes one row. Columns_ and Values_ pair the RowID column with RowID_ for
        ''' Build_Delete_Command, and the result is True only when a row was actually deleted.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Rtn_ As Boolean = False
            Dim Cmd_ As New SqlCommand

            Try

                Dim Columns_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                Cmd_ = Build_Delete_Command(TableName_, Columns_, Values_)

                Cmd_.Connection = Me.Connection_
                ' Same connection and transaction rule as the other write methods. A delete rolled
                ' back with the caller's transaction is undone along with the rest.
                Cmd_.Transaction = Me.Transaction_

                If Cmd_.ExecuteNonQuery() > 0 Then
                    Rtn_ = True
                End If

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                Cmd_.Dispose()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Reads one full row on a fresh connection from CnString, outside Transaction_. Errors are
        ''' recorded in Err_ and swallowed, so an empty table can mean either "not found" or "query
        ''' failed". CanEdit and CanDelete treat both as not found.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Dt_ As New DataSet
            Dim Adp_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Cn_.Open()

                ' The WHERE text has no company filter, so any RowID matches regardless of the
                ' current company.
                Cmd_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")

                Cmd_.Connection = Cn_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Adp_.SelectCommand = Cmd_
                Adp_.Fill(Dt_)

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                Cmd_.Dispose()
                Adp_.Dispose()

                ' Closes only if Open succeeded, so a failed Open does not raise a second error
                ' from the Finally block.
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' If Open or Fill threw before a table was created, the DataSet has no tables. An
            ' empty DataTable is returned, so callers can read Rows.Count without a null check.
            If Dt_.Tables.Count = 0 Then Return New DataTable
            Return Dt_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists a contact's addresses in the current company with display names joined in. Where_
        ''' is inserted verbatim after "WHERE (1=1)", so it must be empty or begin with AND. It may
        ''' use any column of Q, including the _N aliases. After recording Err_, errors are
        ''' rethrown.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim Dt_ As New DataSet
            Dim Adp_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try

                Dim IsActiveCondition_ As String = ""
                ' Maps the enum to an extra SQL condition. All, or any value not listed, adds
                ' nothing; Active adds IsActive=1 and Deactive adds IsActive=0.
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveCondition_ = ""
                    Case Enums.IsActive.Active
                        IsActiveCondition_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.Deactive
                        IsActiveCondition_ = "and (A.IsActive=0)"
                End Select

                '-------------------------------------------------------------------------------------------------------------------------------
                Dim Sql1_ As String = ""
                Sql1_ &= "SELECT A.*" & vbCrLf
                ' Each lookup name is returned as a column with the _N suffix. Callers and Where_
                ' or SortFileds_ expressions can use these names, for example GN_City_ID_N.
                Sql1_ &= ",AT.RowName AS GN_AddressType_ID_N" & vbCrLf
                Sql1_ &= ",CO.RowName AS GN_Country_ID_N" & vbCrLf
                Sql1_ &= ",P.RowName AS GN_Province_ID_N" & vbCrLf
                Sql1_ &= ",CI.RowName AS GN_City_ID_N" & vbCrLf
                Sql1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                Sql1_ &= "FROM CR_ContactAddresses A " & vbCrLf
                ' LEFT JOINs keep address rows whose country, province, city or user is NULL, for
                ' example a city stored as NULL from -1. The matching _N column is then NULL.
                Sql1_ &= "LEFT JOIN GN_AddressType AT ON A.GN_AddressType_ID = AT.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_Country CO ON A.GN_Country_ID = CO.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_Province P ON A.GN_Province_ID = P.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_City CI ON A.GN_City_ID = CI.RowID" & vbCrLf
                ' SC_UserInfo is joined twice under different aliases so that both the inserting
                ' user and the updating user can be named in the same row.
                Sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' "(1=1)" lets each following condition start with AND, including an empty
                ' IsActiveCondition_.
                Sql1_ &= "WHERE (1=1)" & vbCrLf
                Sql1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                Sql1_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf

                Sql1_ &= IsActiveCondition_ & vbCrLf

                Dim Sql_ As String = ""
                ' Lets the read see rows that other sessions have not yet committed, and keeps it
                ' from waiting on their locks.
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as derived table Q is what lets the outer WHERE and
                ' ORDER BY refer to the aliased _N columns by name.
                Sql_ &= "(" & Sql1_ & ")Q" & vbCrLf

                Sql_ &= "WHERE (1=1) " & vbCrLf
                ' Concatenating Nothing in VB yields an empty string, so a Nothing Where_ adds no
                ' condition.
                Sql_ &= Where_ & vbCrLf
                ' With no sort given, rows come back in SortIndex order. SortFileds_ must not be
                ' Nothing, because Trim on Nothing throws, and that error is then rethrown.
                If SortFileds_.Trim.Length > 0 Then
                    Sql_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sql_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                Sql_ &= vbCrLf
                '-------------------------------------------------------------------------------------------------------------------------------

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                With Cmd_
                    ' The company always comes from the current session, so callers cannot list
                    ' another company's addresses through this method.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                Adp_.SelectCommand = Cmd_
                Adp_.Fill(Dt_)

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                ' Rethrows after recording Err_, unlike the write methods. Callers of the Select
                ' methods must handle the exception.
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                Adp_.Dispose()

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Dt_.Tables(0)
        End Function

        ''' <summary>
        ''' Same query as Select_All, limited to rows flagged as primary. It has no ORDER BY, so if
        ''' more than one row is flagged, their order is not defined.
        ''' </summary>
        Public Function Select_Contact_Primary_Record(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String) As DataTable

            Dim Dt_ As New DataSet
            Dim Adp_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try

                Dim IsActiveCondition_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveCondition_ = ""
                    Case Enums.IsActive.Active
                        IsActiveCondition_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.Deactive
                        IsActiveCondition_ = "and (A.IsActive=0)"
                End Select

                '-------------------------------------------------------------------------------------------------------------------------------
                Dim Sql1_ As String = ""
                Sql1_ &= "SELECT A.*" & vbCrLf
                Sql1_ &= ",AT.RowName AS GN_AddressType_ID_N" & vbCrLf
                Sql1_ &= ",CO.RowName AS GN_Country_ID_N" & vbCrLf
                Sql1_ &= ",P.RowName AS GN_Province_ID_N" & vbCrLf
                Sql1_ &= ",CI.RowName AS GN_City_ID_N" & vbCrLf
                Sql1_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Sql1_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                Sql1_ &= "FROM CR_ContactAddresses A " & vbCrLf
                Sql1_ &= "LEFT JOIN GN_AddressType AT ON A.GN_AddressType_ID = AT.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_Country CO ON A.GN_Country_ID = CO.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_Province P ON A.GN_Province_ID = P.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN GN_City CI ON A.GN_City_ID = CI.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Sql1_ &= "WHERE (1=1)" & vbCrLf
                Sql1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                Sql1_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                ' SQL Server converts the string 'True' to bit 1, so this matches rows whose
                ' IsPrimary is 1.
                Sql1_ &= "AND (A.IsPrimary = 'True')" & vbCrLf

                Sql1_ &= IsActiveCondition_ & vbCrLf

                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                Sql_ &= "(" & Sql1_ & ")Q" & vbCrLf

                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf

                Sql_ &= vbCrLf
                '-------------------------------------------------------------------------------------------------------------------------------

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                Adp_.SelectCommand = Cmd_
                Adp_.Fill(Dt_)

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_Contact_Primary_Record"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                Adp_.Dispose()

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Dt_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns only RowID and SortIndex for a contact's addresses, ordered by SortFileds_ or by
        ''' SortIndex. The filtering, Where_ and rethrow rules are the same as in Select_All.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal CR_Contact_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim Dt_ As New DataSet
            Dim Adp_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try

                Dim IsActiveCondition_ As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All
                        IsActiveCondition_ = ""
                    Case Enums.IsActive.Active
                        IsActiveCondition_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.Deactive
                        IsActiveCondition_ = "and (A.IsActive=0)"
                End Select

                '-------------------------------------------------------------------------------------------------------------------------------
                Dim Sql1_ As String = ""
                ' Only these two columns reach Q, so Where_ and SortFileds_ here may refer only to
                ' RowID and SortIndex.
                Sql1_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                Sql1_ &= "FROM CR_ContactAddresses A " & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Sql1_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                Sql1_ &= "WHERE (1=1)" & vbCrLf
                Sql1_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf

                Sql1_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf

                Sql1_ &= IsActiveCondition_ & vbCrLf

                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT * FROM " & vbCrLf
                Sql_ &= "(" & Sql1_ & ")Q" & vbCrLf

                Sql_ &= "WHERE (1=1) " & vbCrLf
                Sql_ &= Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    Sql_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Sql_ &= "ORDER BY SortIndex ASC" & vbCrLf
                End If

                Sql_ &= vbCrLf
                '-------------------------------------------------------------------------------------------------------------------------------

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                Adp_.SelectCommand = Cmd_
                Adp_.Fill(Dt_)

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    ' Err_.ErrRutine is filled with this name.
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_RowIDs"
                End With
                Throw
            Finally
                Cmd_.Dispose()
                Adp_.Dispose()

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Dt_.Tables(0)
        End Function

        ''' <summary>
        ''' Next free sort position for a contact in the current company: the largest SortIndex plus
        ''' one, or 1 when the contact has no rows, because ISNULL turns the MAX of no rows into 0.
        ''' On error Rtn_ keeps its starting value of 1.
        ''' </summary>
        Public Function Get_New_SortIndex(ByVal CR_Contact_ID_ As Long) As Decimal
            Dim Rtn_ As Long = 1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' For example, existing SortIndex values 1, 2 and 3 give 4. A maximum of 3.5 gives
                ' 4.5, which the CLng below rounds to even, giving 4.
                Sql_ &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Sql_ &= "AND (A.CR_Contact_ID = @CR_Contact_ID)" & vbCrLf
                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                With Cmd_
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@CR_Contact_ID", CR_Contact_ID_)
                End With

                ' CLng rounds to a whole number, so the returned Decimal never has a fractional
                ' part, even though SortIndex itself is Decimal.
                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, CDec(1)))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_New_SortIndex"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return CDec(Rtn_)
        End Function

        ''' <summary>
        ''' Reads one column of one row by RowID, with no company filter, on its own connection.
        ''' Rtn_ starts at -1 and stays -1 if anything throws; -1 is also passed to GetNumericValue
        ''' with the scalar.
        ''' </summary>
        Public Function Get_CR_Contact_ID(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.CR_Contact_ID " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                ' SqlCommand.CommandTimeout is in seconds. The same setting appears in each Get_
                ' method that reads by RowID.
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_CR_Contact_ID"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same pattern as Get_CR_Contact_ID, reading GN_AddressType_ID. It gives -1 when an
        ''' exception occurs.
        ''' </summary>
        Public Function Get_GN_AddressType_ID(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.GN_AddressType_ID " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_GN_AddressType_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_GN_AddressType_ID"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same pattern, reading GN_Country_ID. This column can be NULL when Insert_ or Update_ was
        ''' given -1, and ExecuteScalar then returns DBNull to GetNumericValue.
        ''' </summary>
        Public Function Get_GN_Country_ID(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.GN_Country_ID " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_GN_Country_ID"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same pattern, reading GN_Province_ID. It can be NULL under the same -1 rule as the
        ''' country column.
        ''' </summary>
        Public Function Get_GN_Province_ID(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.GN_Province_ID " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_GN_Province_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_GN_Province_ID"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same pattern, reading GN_City_ID. It can be NULL under the same -1 rule as the country
        ''' column.
        ''' </summary>
        Public Function Get_GN_City_ID(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.GN_City_ID " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_GN_City_ID"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_GN_City_ID"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same pattern, reading the inserting user's RowID. CanEdit and CanDelete compare this
        ''' value with CurrentUserInfo_.RowID to decide ownership.
        ''' </summary>
        Public Function Get_InsertedBy(ByVal RowID_ As Long) As Long
            Dim Rtn_ As Long = -1
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cmd_ As New SqlCommand

            Try
                Dim Sql_ As String = ""
                Sql_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_ &= "SELECT A.InsertedBy " & vbCrLf
                Sql_ &= "FROM CR_ContactAddresses A" & vbCrLf
                Sql_ &= "WHERE (A.RowID = @RowID)" & vbCrLf

                Sql_ &= vbCrLf

                Cn_.Open()

                Cmd_.Connection = Cn_
                Cmd_.CommandTimeout = 2000

                Cmd_.CommandType = CommandType.Text
                Cmd_.CommandText = Sql_

                Cmd_.Parameters.AddWithValue("@RowID", RowID_)

                Rtn_ = CLng(GetNumericValue(Cmd_.ExecuteScalar, -1))

            Catch Sql_Ex As SqlException
                With Err_
                    .ErrDesc = Sql_Ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(Sql_Ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_InsertedBy"
                End With
            Catch ex As Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_InsertedBy"
                End With
            Finally
                Cmd_ = Nothing

                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            Return Rtn_
        End Function

        ''' <summary>
        ''' True when the row exists and the user either passes IsAccess for code 98002 or is the
        ''' row's InsertedBy user. For example, user 7 without that access may edit a row inserted
        ''' by 7 but not one inserted by 9. Err_ is cleared first, so it holds only this check's
        ''' outcome.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Rtn_ As Boolean = False
            Err_.ClearErr()

            ' An empty result from Select_By_RowID, whether the row is missing or the query
            ' failed, stops the check here and overwrites any description that call wrote.
            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            ElseIf (Not General.Functions.IsAccess(98002, False)) AndAlso (Not Get_InsertedBy(RowID_) = CurrentUserInfo_.RowID) Then
                ' Keeps a description already written by IsAccess or Get_InsertedBy and uses the
                ' fixed ownership message only when none is present.
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز ویرایش مخاطب های سایر کاربرها را ندارید"
            Else
                Rtn_ = True
            End If

            ' With Boolean operands And acts as a logical and, so the message is shown only when
            ' the check failed and the caller asked for it.
            If Not Rtn_ And IsShowErrMsg_ Then Err_.MsgErr()

            Return Rtn_
        End Function

        ''' <summary>
        ''' Same checks as CanEdit, using code 98005 for IsAccess and the delete versions of the
        ''' messages.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim Rtn_ As Boolean = False
            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            ElseIf (Not General.Functions.IsAccess(98005, False)) AndAlso (Not Get_InsertedBy(RowID_) = CurrentUserInfo_.RowID) Then
                If String.IsNullOrEmpty(Err_.ErrDesc) Then Err_.ErrDesc = "مالک این رکورد کاربر دیگری می باشد" & vbCrLf & vbCrLf & "شما مجوز حذف مخاطب های سایر کاربرها را ندارید"
            Else
                Rtn_ = True
            End If

            ' Shows the message only when the check failed and IsShowErrMsg_ is True.
            If Not Rtn_ And IsShowErrMsg_ Then Err_.MsgErr()

            Return Rtn_
        End Function

    End Class

End Namespace
