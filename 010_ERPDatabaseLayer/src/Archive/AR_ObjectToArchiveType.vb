Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Executer
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary


Namespace Archive
    ''' <summary>
    ''' Data-access class for the AR_ObjectToArchiveType table. Insert_, Update_ and Delete_ run on
    ''' the connection and transaction the caller supplies. The select, lookup and check methods
    ''' each open and close their own connection from PublicVariables.CnString. None of the methods
    ''' throws. On failure each returns its fallback value and leaves the details in
    ''' PublicVariables.Err_.
    ''' </summary>
    Public Class AR_ObjectToArchiveType
        '#######################################################################################################################
#Region "Constructors"
        ''' <summary>
        ''' Prefix for ErrRutine, so a recorded error names this class and the failing method, e.g.
        ''' "ERP_DatabaseLayer.Archive.AR_ObjectToArchiveType.Insert_".
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ObjectToArchiveType."
#End Region

#Region "Table Fields Names"
        ''' <summary>
        ''' Passed to the SQL builders. The hand-written queries in Select_All, IsUnique_RowName and
        ''' Get_RowName spell the table name literally, so renaming the table means changing both.
        ''' </summary>
        Public Const TableName_ As String = "AR_ObjectToArchiveType"

        ''' <summary>
        ''' Column-name constants. They are passed to the SQL builders and also used as DataRow
        ''' keys, as in Get_AR_ArchiveUnit_ID.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const AR_ArchiveUnit_ID As String = "AR_ArchiveUnit_ID"

        Public Const RowName As String = "RowName"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"

        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"

        'Life Time Tracking
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        ''' <summary>
        ''' Of the two tracking columns here, only Update_ writes UpdateServerDateTime and
        ''' RowUpdateVersion. Insert_ never sets them.
        ''' </summary>
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Properties & Fields"
        ''' <summary>
        ''' Shared by Insert_, Update_ and Delete_, which attach them to each command. The caller
        ''' owns both: it opens the connection and commits or rolls back the transaction.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        Public Property Connection As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor for writes. The connection must already be open, and the
        ''' transaction, if any, must belong to that connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

#End Region

        ''' <summary>
        ''' With this constructor, Connection_ stays Nothing. The select and check methods still
        ''' work, but a write gets no connection, fails inside its Try, and returns False.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Adds one row for the current company and the given archive unit and returns True once
        ''' the command has executed. Company, user, and the Farsi-calendar insert date and time are
        ''' filled in here rather than taken from the caller.
        ''' </summary>
        Function Insert_(ByVal AR_ArchiveUnit_ID_ As Long _
         , ByVal RowName_ As String _
         , ByVal RowDesc_ As String _
         , ByVal UniqueIdentifierValue_ As String _
         ) As Boolean

            Dim ret As Boolean = False
            ' This first instance is replaced by the builder's command. It exists so the Finally
            ' block always has an object to dispose, even if the builder throws.
            Dim cmd As New SqlCommand
            Try

                ' CInt raises an exception if the current company or user RowID does not fit an
                ' Integer. That exception lands in the general Catch, and the method returns
                ' False.
                Dim CompanyID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
                Dim UserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' The two arrays are parallel: the nth column name goes with the nth value. Any
                ' new column must be added at the same position in both. IsActive is not set here.
                cmd = Build_Insert_Command(TableName_ _
         , New Object() {GN_Company_ID _
                       , AR_ArchiveUnit_ID _
                       , RowName _
                       , RowDesc _
                       , UniqueIdentifierValue _
                       , InsertedBy _
                       , FDateInsert _
                       , FTimeInsert _
                        } _
         , New Object() {CompanyID_ _
                       , AR_ArchiveUnit_ID_ _
                       , RowName_ _
                       , RowDesc_ _
                       , UniqueIdentifierValue_ _
                       , UserID_ _
                       , FDateInsert_ _
                       , FTimeInsert_ _
                        }
         )

                ' The command is enlisted in the caller's transaction, so the new row commits or
                ' rolls back with the rest of that transaction.
                cmd.Connection = Connection_
                cmd.Transaction = Transaction

                cmd.ExecuteNonQuery()

                ret = True

            Catch Exp_ As SqlException
                ' SQL errors are recorded in the shared PublicVariables.Err_ instead of being
                ' rethrown. ret stays False, so the caller must read Err_ to learn why.
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    ' Combines the Visual Basic error number with the SqlException error code,
                    ' e.g. "5/<ErrorCode>".
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    ' For non-SQL exceptions, the description and number come from the Visual
                    ' Basic Err object, which the Catch fills from the exception.
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Changes name, description and active flag of the row with RowID_, and stamps the current
        ''' user and the Farsi-calendar date and time. Company and archive unit are not changed.
        ''' </summary>
        Function Update_(ByVal RowID_ As Long _
         , ByVal RowName_ As String _
         , ByVal RowDesc_ As String _
         , ByVal IsActive_ As Boolean _
         ) As Boolean

            Dim ret As Boolean = False
            Dim cmd As New SqlCommand
            Try

                Dim UserID_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Unlike the other values, these two are SQL expressions tagged with a marker
                ' prefix rather than data values. They set the server time and raise
                ' RowUpdateVersion by one, e.g. from 3 to 4.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                cmd = Build_Update_Command(TableName_ _
                        , New Object() {RowName _
                                      , IsActive _
                                      , RowDesc _
                                      , UpdatedBy _
                                      , FDateUpdate _
                                      , FTimeUpdate _
                                      , UpdateServerDateTime _
                                      , RowUpdateVersion _
                                       } _
                        , New Object() {RowName_ _
                                      , IsActive_ _
                                      , RowDesc_ _
                                      , UserID_ _
                                      , FDateUpdate_ _
                                      , FTimeUpdate_ _
                                      , UpdateServerDateTime_ _
                                      , RowUpdateVersion_ _
                                       } _
                        , "(RowID = @RowID)"
                )

                cmd.Connection = Connection_
                cmd.Transaction = Transaction

                ' The parameter is added after the builder returns because the hand-written
                ' condition "(RowID = @RowID)" refers to it, and the builder does not add it.
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ' The affected-row count is ignored. An update that matches no row still returns
                ' True.
                cmd.ExecuteNonQuery()

                ret = True

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Deletes by RowID inside the caller's transaction. Unlike Update_, the key column and
        ''' value go to the builder as parallel arrays, not as a condition string. A RowID that
        ''' matches nothing still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim ret As Boolean = False
            Dim cmd As New SqlCommand

            Try

                cmd = Build_Delete_Command(TableName_ _
                        , New Object() {RowID} _
                        , New Object() {RowID_} _
                )

                cmd.Connection = Connection_
                cmd.Transaction = Transaction

                cmd.ExecuteNonQuery()

                ret = True

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                cmd.Dispose()
            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Returns the full row for RowID_ as a DataTable of zero or one rows. CanEdit, CanDelete
        ''' and Get_AR_ArchiveUnit_ID build on it.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            ' This connection is separate from Connection_, so the read runs outside any
            ' transaction held by this instance.
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                cn.Open()

                cmd = Build_SelectAll_Command(TableName_ _
                 , "RowID = @RowID" _
                 )

                cmd.Connection = cn
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                da.SelectCommand = cmd
                da.Fill(ds)

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            ' If Fill never ran because of an error, the DataSet has no table. An empty DataTable
            ' is returned so callers can test Rows.Count without a null check, and the error then
            ' shows only in Err_.
            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Lists the rows of the current company and one archive unit, with the inserting and
        ''' updating users' names added as InsertedBy_N and UpdatedBy_N.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                             , ByVal AR_ArchiveUnit_ID_ As Long _
                             , ByVal Where_ As String _
                             ) As DataTable

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter
            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand

            Try

                Dim Cond_ As String = ""
                ' NotDetermined adds no filter. Any value outside the three cases also leaves
                ' Cond_ empty and returns both active and inactive rows.
                Select Case IsActive_
                    Case Enums.IsActive.NotDetermined
                        Cond_ = ""
                    Case Enums.IsActive.Yes
                        Cond_ = "and (A.IsActive=1)"
                    Case Enums.IsActive.No
                        Cond_ = "and (A.IsActive=0)"
                End Select

                Dim SqS_ As String = ""
                ' WHERE (1=1) lets every following condition, including Cond_, begin with AND.
                ' LEFT JOIN keeps rows whose user ids match no SC_UserInfo row, with a NULL name.
                SqS_ &= "SELECT A.*" & vbNewLine _
                    & ",U1.RowName AS InsertedBy_N" & vbNewLine _
                    & ",U2.RowName AS UpdatedBy_N" & vbNewLine _
                    & "FROM AR_ObjectToArchiveType A " & vbNewLine _
                    & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine _
                    & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine _
                    & "WHERE (1=1)" & vbNewLine _
                    & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine _
                    & "AND (A.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbNewLine
                SqS_ &= Cond_ & vbNewLine

                Dim Sql_ As String = ""
                ' The inner query is wrapped as Q so Where_ can filter on the computed columns
                ' too. Where_ is inserted as raw text and must start with AND, e.g. "AND
                ' (InsertedBy_N = N'x')". An empty Where_ adds no filter. READ UNCOMMITTED lets
                ' the query read rows of uncommitted transactions.
                Sql_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                    & "SELECT * FROM " & vbNewLine _
                    & "(" & SqS_ & ")Q" & vbNewLine _
                    & "WHERE (1=1) " & vbNewLine _
                    & Where_ & vbNewLine _
                    & vbNewLine

                cn.Open()

                cmd.Connection = cn
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_

                With cmd
                    ' Company and archive unit are always bound parameters. Only Cond_ and Where_
                    ' are spliced into the SQL text.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                End With

                da.SelectCommand = cmd
                da.Fill(ds)

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                cmd.Dispose()
                da.Dispose()
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            If ds.Tables.Count = 0 Then Return New DataTable
            Return ds.Tables(0)

        End Function

        ''' <summary>
        ''' Returns True when no other row in the same company and archive unit has this name. For a
        ''' new row, pass a RowID_ that matches no row. For an edit, pass the row's own id so it
        ''' does not count against itself.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal AR_ArchiveUnit_ID_ As Long _
                                   , ByVal RowName_ As String _
                                   , ByVal RowID_ As Long _
                                   ) As Boolean

            Dim ret_ As Boolean = False

            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try

                Dim Sql_ = ""
                ' A name counts as taken if any of three forms matches: as typed, as returned by
                ' GetFarsi, or as returned by GetArabic. Any match makes the COUNT nonzero.
                Sql_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                    & "SELECT COUNT(*) " & vbNewLine _
                    & "FROM AR_ObjectToArchiveType A" & vbNewLine _
                    & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine _
                    & "AND (A.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbNewLine _
                    & "AND ((A.RowName = @RowName)" & vbNewLine _
                          & "OR (A.RowName = @RowName_Farsi)" & vbNewLine _
                          & "OR (A.RowName = @RowName_Arabic))" & vbNewLine _
                    & "AND (A.RowID <> @RowID)" & vbNewLine _
                    & vbNewLine

                cn.Open()

                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_

                With cmd
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' COUNT(*) always returns one row. Only a count of 0 means unique, e.g. a count of
                ' 1 returns False. If an exception occurs, ret_ keeps its initial False, so a
                ' failed check reads as "not unique".
                If CType(GetNumericValue(cmd.ExecuteScalar, 0), Long) = 0 Then
                    ret_ = True
                Else
                    ret_ = False
                End If

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                cmd = Nothing
                ' The connection is closed only if Open succeeded, so an open failure does not
                ' raise a second error here.
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ret_

        End Function

        ''' <summary>
        ''' Returns the RowName of the given row. GetStringValue's fallback of "" is the result when
        ''' no row matches, and ret stays "" on error.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String

            Dim ret As String = ""

            Dim cn As New SqlConnection(PublicVariables.CnString)
            Dim cmd As New SqlCommand
            Try

                Dim Sql_ As String = ""
                Sql_ = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine _
                    & "SELECT A.RowName " & vbNewLine _
                    & "FROM AR_ObjectToArchiveType A" & vbNewLine _
                    & "WHERE (A.RowID = @RowID)" & vbNewLine _
                    & vbNewLine

                cn.Open()

                cmd.Connection = cn
                cmd.CommandTimeout = 2000
                cmd.CommandType = CommandType.Text
                cmd.CommandText = Sql_
                cmd.Parameters.AddWithValue("@RowID", RowID_)

                ret = GetStringValue(cmd.ExecuteScalar, "")

            Catch Exp_ As SqlException
                With PublicVariables.Err_
                    .ErrDesc = Exp_.Message
                    .ErrNumber = Err.Number & "/" & Exp_.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch ex As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                cmd = Nothing
                If cn.State = ConnectionState.Open Then cn.Close()
            End Try

            Return ret

        End Function

        ''' <summary>
        ''' Returns the archive unit of the given row, or -1 when no row is found, when
        ''' Select_By_RowID fails, or when GetNumericValue falls back to its default. -1 therefore
        ''' cannot be a real unit id for callers.
        ''' </summary>
        Public Function Get_AR_ArchiveUnit_ID(ByVal RowID_ As Long) As Long

            Dim ret As Long = -1
            Dim dt As DataTable

            dt = Select_By_RowID(RowID_)
            If dt.Rows.Count > 0 Then
                Dim ID As Long
                ID = CType(GetNumericValue(dt.Rows(0).Item(AR_ArchiveUnit_ID), -1), Long)
                If ID <> -1 Then
                    ret = ID
                End If
            End If

            Return ret

        End Function

        ''' <summary>
        ''' Checks only that the row still exists. Err_ is cleared first so that, on failure,
        ''' ErrDesc holds this method's fixed message rather than an older error.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long _
                       , ByVal IsShowErrMsg_ As Boolean _
                       ) As Boolean

            Dim ret As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                ' This message overwrites any error text Select_By_RowID may have recorded, so a
                ' read failure is reported the same way as a missing row.
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                ret = True
            End If

            ' When the row is missing and IsShowErrMsg_ is True, Err_.MsgErr is called to present
            ' the recorded error. When the check passes, nothing is shown.
            If Not ret And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

            Return ret

        End Function

        ''' <summary>
        ''' Same existence-only check as CanEdit, with its own delete message. It does not look for
        ''' rows in other tables that might still refer to this row.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long _
                       , ByVal IsShowErrMsg_ As Boolean _
                       ) As Boolean

            Dim ret As Boolean = False
            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                ret = True
            End If

            If Not ret And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()

            Return ret

        End Function

    End Class

End Namespace
