Imports System.Data.SqlClient
Imports System.Data
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL

Namespace Accounting
    ''' <summary>
    ''' Data access for accounting document headers in AC_DocH. Write methods run on the caller's
    ''' Transaction_ and Connection_. Read methods each open their own connection from
    ''' PublicVariables.CnString and close it before returning. Most queries are scoped to
    ''' CurrentCompanyInfo_.RowID and CurrentFinancialYearInfo_.RowID, which are read at call time.
    ''' Write methods catch every exception, record it in Err_ and return False. Many list readers
    ''' record the error and then rethrow. DocNo, ReferenceNo and DocNoFixed proposals are all
    ''' computed as the current maximum plus one within the current company and year.
    ''' </summary>
    Public Class AC_DocH

#Region "Constants"

        ''' <summary>
        ''' Written to Err_.ErrRutine by the handlers that do not spell out their own full routine
        ''' name. It ends with a dot, but the handlers store it unchanged, so it identifies the
        ''' class rather than the method.
        ''' </summary>
        Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_DocH."

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Binds the instance to a caller-owned transaction and connection. Every write method puts
        ''' both on its command, so inserts, updates and deletes made through one instance commit or
        ''' roll back together under the caller's control. Nothing in this class opens, commits,
        ''' rolls back or disposes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)

            Transaction = _Transaction
            Connection = _Connection

        End Sub

        ''' <summary>
        ''' Leaves Transaction_ and Connection_ as Nothing. That is enough for the read methods and
        ''' for CanEdit and CanDelete, which open their own connections. The write methods need both
        ''' properties assigned first; otherwise ExecuteNonQuery fails for lack of a connection, and
        ''' the handler turns that into an Err_ entry and a False result.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Fields"

        ''' <summary>
        ''' Shared by every write method and by the GN_Appendix objects that Delete_ and Delete_WF_
        ''' create. Read methods never use it, so their results do not go through this transaction.
        ''' </summary>
        Dim Transaction_ As SqlTransaction
        Dim Connection_ As SqlConnection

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

#End Region

#Region "Constants Structure"

        ''' <summary>
        ''' Table used by the methods that take no table argument. Insert_, Update_, Update_DocNo
        ''' and Select_By_RowID_and_TableName declare a parameter with the same name. Inside those
        ''' methods the parameter hides this constant, so the table comes from the caller there.
        ''' </summary>
        Public Const TableName_ As String = "AC_DocH"

        ''' <summary>
        ''' Column names used as entries in the name arrays handed to SQL_Builder. The hand-written
        ''' SQL further down spells the same names literally. Each must match the table column
        ''' exactly, so renaming a column means changing both this list and every literal query that
        ''' uses it.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
        Public Const AC_Fix_DocHType_ID As String = "AC_Fix_DocHType_ID"
        Public Const GN_Fix_Systems_ID As String = "GN_Fix_Systems_ID"
        Public Const DocNo As String = "DocNo"
        Public Const FDate As String = "FDate"
        Public Const MDate As String = "MDate"
        Public Const Fixed As String = "Fixed"
        Public Const FixedBy As String = "FixedBy"
        Public Const AC_AcceptDocHRowID_Last As String = "AC_AcceptDocHRowID_Last"
        Public Const DocNo_BeforeRenumbering As String = "DocNo_BeforeRenumbering"
        Public Const DocNoFixed As String = "DocNoFixed"
        Public Const AC_Fix_AutoDoc_ID As String = "AC_Fix_AutoDoc_ID"
        Public Const AutoDocID As String = "AutoDocID"
        Public Const ReferenceNo As String = "ReferenceNo"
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
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "AC_DocD"

        ''' <summary>
        ''' Deletes the AC_DocD lines of one header inside Transaction_. Whether automatic lines are
        ''' included depends on the current user's setting from SC_AppUserSettings. The method
        ''' reports True whenever the statement runs, even when it matched no line. A header with
        ''' zero lines therefore still lets Delete_ continue to the appendix and header steps.
        ''' </summary>
        Private Function Delete_DocD_(ByVal AC_DocH_ID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim AC_AppUserSettings As New ERP_DatabaseLayer.Security.SC_AppUserSettings

                Dim IsCanDeleteAutomaticDocuments_ As Boolean
                ' The setting is read for CurrentUserInfo_.RowID before the SQL text is built,
                ' because it decides which extra WHERE conditions get appended.
                IsCanDeleteAutomaticDocuments_ = AC_AppUserSettings.Get_AC_IsCanDeleteAutomaticDocuments(CurrentUserInfo_.RowID)

                Dim SqlStr As String = ""
                ' The SET statement travels in the same batch as the DELETE. SQL Server keeps a
                ' batch-level SET TRANSACTION ISOLATION LEVEL for the rest of the session, so
                ' later reads on Connection_ also run under READ UNCOMMITTED.
                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "DELETE FROM dbo.AC_DocD" & vbCrLf
                SqlStr = SqlStr & "WHERE (AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
                ' Without the right, only lines whose AC_Fix_AutoDoc_ID and AutoDocID are both
                ' NULL are removed. Example: a header with three lines, one of them carrying an
                ' AutoDocID, loses two lines and keeps the automatic one. With the right, all
                ' three lines go.
                If Not IsCanDeleteAutomaticDocuments_ Then
                    SqlStr = SqlStr & "AND (AC_Fix_AutoDoc_ID IS NULL)" & vbCrLf
                    SqlStr = SqlStr & "AND (AutoDocID IS NULL)" & vbCrLf
                End If
                SqlStr = SqlStr & vbCrLf

                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                ' AddWithValue infers the SQL type from the .NET type, so the Long is sent as
                ' bigint.
                CMD.Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
                CMD.ExecuteNonQuery()

                R = True

            Catch Exp As SqlException
                ' Errors are not rethrown. The message goes into Err_.ErrDesc. Err_.ErrNumber gets
                ' the VB Err.Number and the SqlException.ErrorCode joined with a slash. The
                ' routine name goes into Err_.ErrRutine. R stays False, so the caller sees only
                ' the Boolean and must read Err_ for details.
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Counterpart of Delete_DocD_ for WF_AC_DocD. It removes every line of the header with no
        ''' user-setting lookup and no filter on automatic lines. Like Delete_DocD_, it returns True
        ''' whenever the statement runs, whatever the row count.
        ''' </summary>
        Private Function Delete_DocD_WF_(ByVal AC_DocH_ID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""
                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "DELETE FROM WF_AC_DocD" & vbCrLf
                SqlStr = SqlStr & "WHERE (AC_DocH_ID = @AC_DocH_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                CMD.Parameters.AddWithValue("@AC_DocH_ID", AC_DocH_ID_)
                CMD.ExecuteNonQuery()

                R = True

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "Insert"

        ''' <summary>
        ''' Inserts one header into the caller-named table for the current company, financial year
        ''' and user. DocNo_ comes from the caller, ReferenceNo is drawn here, and MDate is derived
        ''' from FDate_. The insert stamps FDateInsert and FTimeInsert use client-side values. RowID
        ''' is not supplied, and the new RowID is not returned. Columns not listed, such as Fixed,
        ''' DocNoFixed and RowUpdateVersion, get whatever the table supplies. The result is True
        ''' only when the insert reports at least one affected row.
        ''' </summary>
        Public Function Insert_(ByVal TableName_ As String, ByVal DocNo_ As Long, ByVal FDate_ As String _
                                , ByVal AC_Fix_DocHType_ID_ As ERP_Common.Enums.AC_Fix_DocHType, ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems, ByVal AC_Fix_AutoDoc_ID_ As Object, ByVal AutoDocID_ As Object _
                                , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As SqlClient.SqlCommand = Nothing

            Try
                ' FarsiDate.En_Date turns the text date into a Date, so the FDate and MDate
                ' columns are written from the same input and agree. If the conversion throws, the
                ' handlers below catch it before any SQL runs.
                Dim MDate_ As Date = WelmeviaLibrary.FarsiDate.En_Date(FDate_)
                ' -1 is the caller's marker for "no automatic source". Both parameters are Object
                ' so they can be replaced by DBNull.Value and stored as NULL. Example: (-1, -1)
                ' stores NULL and NULL, while (4, 250) stores 4 and 250 unchanged.
                If AC_Fix_AutoDoc_ID_ = -1 Then
                    AC_Fix_AutoDoc_ID_ = DBNull.Value
                End If
                If AutoDocID_ = -1 Then
                    AutoDocID_ = DBNull.Value
                End If
                ' ReferenceNo is computed before the insert, on a separate connection, as the
                ' highest ReferenceNo plus one for the current company and year. Example: existing
                ' references up to 40 give 41, and a year with no references gives 1.
                Dim ReferenceNo_ As Long = Get_New_ReferenceNo()

                ' Company, year and user come from the global current-session objects, not from
                ' arguments. The row is therefore scoped to whatever company and year are active
                ' when this runs.
                Dim _GN_Company_ID As Integer = CurrentCompanyInfo_.RowID
                Dim _AC_FinancialYear_ID As Integer = CurrentFinancialYearInfo_.RowID
                Dim _InsertedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateInsert As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim _FTimeInsert As String = WelmeviaLibrary.Common.Common.MyFormatTime

                ' The two arrays are parallel: position i of FieldsNameArray names the column that
                ' receives position i of FieldsValueArray. So GN_Company_ID gets _GN_Company_ID,
                ' DocNo gets DocNo_, and so on through UniqueIdentifierValue. A column added to
                ' one array needs its value at the same position in the other, or values shift
                ' into the wrong columns.
                Dim FieldsNameArray() As Object = {GN_Company_ID, AC_FinancialYear_ID _
                    , DocNo, FDate, MDate _
                    , AC_Fix_DocHType_ID, GN_Fix_Systems_ID, AC_Fix_AutoDoc_ID, AutoDocID _
                    , ReferenceNo _
                    , RowDesc _
                    , InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                Dim FieldsValueArray() As Object = {_GN_Company_ID, _AC_FinancialYear_ID _
                    , DocNo_, FDate_, MDate_ _
                    , AC_Fix_DocHType_ID_, GN_Fix_Systems_ID_, AC_Fix_AutoDoc_ID_, AutoDocID_ _
                    , ReferenceNo_ _
                    , RowDesc_ _
                    , _InsertedBy, _FDateInsert, _FTimeInsert, UniqueIdentifierValue_}

                ' The builder returns a new command object, replacing the Nothing in CMD. For that
                ' reason the connection and transaction can only be attached after this call.
                CMD = SQL_Builder.Build_Insert_Command(TableName_, FieldsNameArray, FieldsValueArray)
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_

                ' ExecuteNonQuery returns the affected row count; only a positive count sets R. An
                ' exception skips this test and goes straight to the handlers.
                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Insert_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Insert_"
            Finally
                ' CMD starts as Nothing here because it is only created by the builder. The
                ' Nothing test covers a failure before that call, such as a date conversion that
                ' throws.
                If CMD IsNot Nothing Then CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "INSERT_INTO_SELECT_FROM"

        ''' <summary>
        ''' Copies one header row, chosen by RowID_ in TableName_SELECT_, into TableName_INSERT_ on
        ''' the caller's transaction. Every listed column is copied unchanged except ReferenceNo,
        ''' which gets a fresh number, and UniqueIdentifierValue, which gets the caller's value.
        ''' RowID is not in the column list, so the copy does not carry the source RowID. Both table
        ''' names go into the SQL text, so both tables need every listed column, including IsLocked,
        ''' which the constant list above does not name.
        ''' </summary>
        Public Function INSERT_INTO_SELECT_FROM _
                (ByVal TableName_INSERT_ As String, ByVal TableName_SELECT_ As String _
                 , ByVal RowID_ As Long, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""
                ' The INSERT column list and the SELECT list must keep the same count and order.
                ' @ReferenceNo and @UniqueIdentifierValue sit at exactly the positions of
                ' ReferenceNo and UniqueIdentifierValue in the target list.
                SqlStr = SqlStr & "INSERT INTO " & TableName_INSERT_ & vbCrLf
                SqlStr = SqlStr & "(GN_Company_ID, AC_FinancialYear_ID, AC_Fix_DocHType_ID, GN_Fix_Systems_ID, DocNo, ReferenceNo, FDate, MDate, Fixed, FixedBy, AC_AcceptDocHRowID_Last, " & vbCrLf
                SqlStr = SqlStr & "DocNo_BeforeRenumbering, DocNoFixed, AC_Fix_AutoDoc_ID, AutoDocID, RowDesc, " & vbCrLf
                SqlStr = SqlStr & "InsertedBy, UpdatedBy, FDateInsert, FDateUpdate, FTimeInsert, FTimeUpdate, " & vbCrLf
                SqlStr = SqlStr & "InsertServerDateTime, UpdateServerDateTime, RowUpdateVersion, UniqueIdentifierValue, IsLocked)" & vbCrLf
                SqlStr = SqlStr & "SELECT " & vbCrLf
                SqlStr = SqlStr & "GN_Company_ID, AC_FinancialYear_ID, AC_Fix_DocHType_ID, GN_Fix_Systems_ID, DocNo, @ReferenceNo, FDate, MDate, Fixed, FixedBy, AC_AcceptDocHRowID_Last, " & vbCrLf
                SqlStr = SqlStr & "DocNo_BeforeRenumbering, DocNoFixed, AC_Fix_AutoDoc_ID, AutoDocID, RowDesc, " & vbCrLf
                SqlStr = SqlStr & "InsertedBy, UpdatedBy, FDateInsert, FDateUpdate, FTimeInsert, FTimeUpdate, " & vbCrLf
                SqlStr = SqlStr & "InsertServerDateTime, UpdateServerDateTime, RowUpdateVersion, @UniqueIdentifierValue, IsLocked" & vbCrLf
                SqlStr = SqlStr & "FROM " & TableName_SELECT_ & vbCrLf
                SqlStr = SqlStr & "WHERE (RowID = @RowID)" & vbCrLf


                ' 300 seconds, instead of the SqlCommand default of 30.
                CMD.CommandTimeout = 300

                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@RowID", RowID_)
                    .Parameters.AddWithValue("@UniqueIdentifierValue", UniqueIdentifierValue_)
                    ' Get_New_ReferenceNo runs while the parameters are being added, on its own
                    ' connection. It always measures AC_DocH for the current company and year,
                    ' whichever table TableName_INSERT_ names.
                    .Parameters.AddWithValue("@ReferenceNo", Get_New_ReferenceNo())
                End With
                ' The affected count is not checked. The method returns True whenever the
                ' statement runs, including when RowID_ matched nothing and no row was copied.
                CMD.ExecuteNonQuery()

                R = True

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.INSERT_INTO_SELECT_FROM"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.INSERT_INTO_SELECT_FROM"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Rewrites the user-editable header fields of one row in the caller-named table: DocNo,
        ''' FDate with its derived MDate, RowDesc and the document type. Company, year, system and
        ''' AutoDoc columns are left untouched. Each call also stamps UpdatedBy, client-side
        ''' FDateUpdate and FTimeUpdate, and the server time, and increments RowUpdateVersion. An
        ''' unknown RowID_ updates nothing and returns False without writing anything to Err_.
        ''' </summary>
        Public Function Update_(ByVal TableName_ As String, ByVal RowID_ As Long, ByVal DocNo_ As Long _
                                , ByVal FDate_ As String _
                                , ByVal AC_Fix_DocHType_ID_ As ERP_Common.Enums.AC_Fix_DocHType, ByVal RowDesc_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim MDate_ As Date = WelmeviaLibrary.FarsiDate.En_Date(FDate_)

                Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                ' These two values are SQL expressions carried as text behind a <<Sql_Keyword>>
                ' prefix rather than as plain data. GETDATE() takes the server clock, and
                ' (RowUpdateVersion + 1) counts up from the stored value. Example: a row at
                ' version 3 is at version 4 after one call.
                Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsNameArray() As Object = {DocNo, FDate, MDate _
                    , RowDesc _
                    , AC_Fix_DocHType_ID _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim FieldsValueArray() As Object = {DocNo_, FDate_, MDate_ _
                    , RowDesc_ _
                    , AC_Fix_DocHType_ID_ _
                    , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

                ' @RowID appears in the WHERE text passed to the builder, and its value is added
                ' on the next lines. Without that AddWithValue the statement would reference an
                ' undeclared variable, and SQL Server would reject it.
                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Changes only DocNo of one row in the caller-named table, together with the update stamps
        ''' and the version increment; FDate and the rest are left alone. No uniqueness test happens
        ''' here. IsUnique_DocNo is the check this class offers for a number before it is written.
        ''' </summary>
        Public Function Update_DocNo(ByVal TableName_ As String, ByVal RowID_ As Long, ByVal DocNo_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsNameArray() As Object = {DocNo _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim FieldsValueArray() As Object = {DocNo_ _
                    , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_DocNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_DocNo"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Writes DocNo_BeforeRenumbering for one row of the AC_DocH constant table. Unlike the
        ''' other updates, it writes no UpdatedBy, update date, update time or version, so the row's
        ''' edit stamps stay as they were. Example of the order this supports: store the current
        ''' DocNo 17 here, then let Update_DocNo write 5, and 17 remains readable in this column.
        ''' </summary>
        Public Function Update_DocNo_BeforeRenumbering(ByVal RowID_ As Long, ByVal DocNo_BeforeRenumbering_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim FieldsNameArray() As Object = {DocNo_BeforeRenumbering}
                Dim FieldsValueArray() As Object = {DocNo_BeforeRenumbering_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_DocNo_BeforeRenumbering"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_DocNo_BeforeRenumbering"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Marks one AC_DocH row as fixed: Fixed becomes True, FixedBy becomes the current user,
        ''' and DocNoFixed gets the next number. Once Fixed is True, Get_Fixed makes CanEdit and
        ''' CanDelete refuse the row. No update stamps or version change are written. Nothing here
        ''' tests whether the row is already fixed, so a second call on the same row consumes a new
        ''' DocNoFixed.
        ''' </summary>
        Public Function Update_Fixed(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim Fixed_ As Boolean = True
                Dim FixedBy_ As Integer = CurrentUserInfo_.RowID

                ' The number is read on its own connection just before the update. Processing the
                ' rows from Select_For_Fixed in their DocNo order therefore hands out fixed
                ' numbers in DocNo order. Example: with fixed numbers up to 8 in use, unfixed
                ' DocNos 10, 11 and 14 receive 9, 10 and 11. This works because each earlier
                ' update is visible to the next READ UNCOMMITTED read.
                Dim DocNoFixed_ As Long = Get_New_DocNoFixed()

                Dim FieldsNameArray() As Object = {Fixed, DocNoFixed _
                    , FixedBy}

                Dim FieldsValueArray() As Object = {Fixed_, DocNoFixed_ _
                    , FixedBy_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_Fixed"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_Fixed"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Assigns the next ReferenceNo to one AC_DocH row. Select_All_For_Update_ReferenceNo
        ''' supplies RowIDs lacking a reference in ascending DocNo order, so processing them in that
        ''' order makes references follow DocNo. Example: rows with DocNo 3 and 7 and a highest
        ''' existing reference of 20 receive 21 and 22.
        ''' </summary>
        Public Function Update_ReferenceNo(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim ReferenceNo_ As Long = Get_New_ReferenceNo()

                Dim FieldsNameArray() As Object = {ReferenceNo}
                Dim FieldsValueArray() As Object = {ReferenceNo_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_ReferenceNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_ReferenceNo"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Overload that writes the caller's number instead of drawing one. The value is stored as
        ''' given; no uniqueness test is made here.
        ''' </summary>
        Public Function Update_ReferenceNo(ByVal RowID_ As Long, ByVal ReferenceNo_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim FieldsNameArray() As Object = {ReferenceNo}
                Dim FieldsValueArray() As Object = {ReferenceNo_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_ReferenceNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_ReferenceNo"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Recomputes only MDate from the given FDate_ text, without changing FDate or any update
        ''' stamp. Select_All_For_Update_MDate returns RowID and FDate, which are exactly this
        ''' method's two arguments.
        ''' </summary>
        Public Function Update_MDate(ByVal RowID_ As Long, ByVal FDate_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim MDate_ As Date = WelmeviaLibrary.FarsiDate.En_Date(FDate_)

                Dim FieldsNameArray() As Object = {MDate}
                Dim FieldsValueArray() As Object = {MDate_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_MDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_MDate"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Reverses Update_Fixed: Fixed becomes False, and DocNoFixed and FixedBy become NULL.
        ''' Get_New_DocNoFixed keeps counting from the highest number still present. Example: with
        ''' fixed numbers 1 to 5, cancelling 5 makes the next number 5 again, while cancelling 3
        ''' leaves a gap and the next number is still 6.
        ''' </summary>
        Public Function Update_Fixed_Cancel(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim Fixed_ As Boolean = False
                ' DBNull.Value, not Nothing, is what stores NULL. These variables are Object so
                ' the value array can carry it alongside the Boolean.
                Dim DocNoFixed_ As Object = DBNull.Value
                Dim FixedBy_ As Object = DBNull.Value

                Dim FieldsNameArray() As Object = {Fixed, DocNoFixed _
                    , FixedBy}

                Dim FieldsValueArray() As Object = {Fixed_, DocNoFixed_ _
                    , FixedBy_}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_Fixed_Cancel"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Update_Fixed_Cancel"
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Changes only RowDesc of one AC_DocH row, with the usual update stamps and version
        ''' increment. The result is False when RowID_ matches no row.
        ''' </summary>
        Public Function Update_RowDesc(ByVal RowID_ As Long, ByVal RowDesc_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsNameArray() As Object = {RowDesc _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim FieldsValueArray() As Object = {RowDesc_ _
                    , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "Update_FDate"

        ''' <summary>
        ''' Changes the date of one AC_DocH row, keeping FDate and MDate in step by deriving MDate
        ''' from the same text, and stamps the update. DocNo is left as it was. A moved date can
        ''' therefore put the row out of the FDate-then-DocNo order that
        ''' Select_For_Renumbering_DocNo reads.
        ''' </summary>
        Public Function Update_FDate(ByVal RowID_ As Long, ByVal FDate_ As String) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim MDate_ As Date = WelmeviaLibrary.FarsiDate.En_Date(FDate_)

                Dim _UpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim _FDateUpdate As String = WelmeviaLibrary.FarsiDate.strFarsiDate
                Dim _FTimeUpdate As String = WelmeviaLibrary.Common.Common.MyFormatTime
                Dim _UpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim _RowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                Dim FieldsNameArray() As Object = {FDate, MDate _
                    , UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim FieldsValueArray() As Object = {FDate_, MDate_ _
                    , _UpdatedBy, _FDateUpdate, _FTimeUpdate, _UpdateServerDateTime, _RowUpdateVersion}

                CMD = SQL_Builder.Build_Update_Command(TableName_, FieldsNameArray, FieldsValueArray, "(RowID = @RowID)")
                CMD.Connection = Connection_
                CMD.Transaction = Transaction_
                CMD.CommandTimeout = 300
                CMD.Parameters.AddWithValue("@RowID", RowID_)

                If CMD.ExecuteNonQuery > 0 Then
                    R = True
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Removes a header and its dependants inside Transaction_, in a fixed order: lines through
        ''' Delete_DocD_, then AC_DocH appendix records through GN_Appendix, then the header row.
        ''' Each step runs only if the previous one returned True, so a failure stops the chain.
        ''' Whatever already ran stays inside the transaction, and the caller decides whether to
        ''' roll back. True means the header row itself was deleted.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand
            ' Built with this instance's transaction and connection, so the appendix delete
            ' belongs to the same unit of work as the line and header deletes.
            Dim GN_Appendix As New ERP_DatabaseLayer.General.GN_Appendix(Transaction_, Connection_)
            Try

                ' When the user may not delete automatic lines, Delete_DocD_ leaves them in place
                ' but still returns True, so the appendix and header steps are still attempted.
                If Delete_DocD_(RowID_) Then
                    If GN_Appendix.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.AC_DocH, RowID_) Then
                        Dim FieldsNameArray() As Object = {RowID}
                        Dim FieldsValueArray() As Object = {RowID_}

                        CMD = SQL_Builder.Build_Delete_Command(TableName_, FieldsNameArray, FieldsValueArray)
                        CMD.Connection = Connection_
                        CMD.Transaction = Transaction_

                        If CMD.ExecuteNonQuery > 0 Then
                            R = True
                        End If
                    End If
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Delete_"
            Finally
                GN_Appendix = Nothing
                CMD.Dispose()
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Same chain as Delete_, but for the WF_ tables: WF_AC_DocD lines, then WF_AC_DocH
        ''' appendix records, then the WF_AC_DocH row, whose table name is written into the call.
        ''' The last step ignores the affected count, so True comes back even when no WF_AC_DocH row
        ''' had RowID_.
        ''' </summary>
        Public Function Delete_WF_(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False
            Dim CMD As New SqlClient.SqlCommand
            Dim GN_Appendix As New ERP_DatabaseLayer.General.GN_Appendix(Transaction_, Connection_)
            Try

                If Delete_DocD_WF_(RowID_) Then
                    If GN_Appendix.Delete_(ERP_Common.Enums.GN_Fix_AppendixType.WF_AC_DocH, RowID_) Then
                        Dim FieldsNameArray() As Object = {RowID}
                        Dim FieldsValueArray() As Object = {RowID_}

                        CMD = SQL_Builder.Build_Delete_Command("WF_AC_DocH", FieldsNameArray, FieldsValueArray)
                        CMD.Connection = Connection_
                        CMD.Transaction = Transaction_
                        CMD.ExecuteNonQuery()
                        R = True
                    End If
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Delete_"
            Finally
                GN_Appendix = Nothing
                CMD.Dispose()
            End Try

            Return R

        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' Returns every column of one AC_DocH row as a DataTable, read on a fresh connection
        ''' rather than on Transaction_. A RowID_ with no row gives an empty table. CanEdit and
        ''' CanDelete test for that case through Rows.Count.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                CN.Open()
                CMD = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                CMD.Connection = CN
                CMD.Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
                ' Unlike the write methods, the table readers record Err_ and then rethrow. The
                ' caller receives the exception, the Finally block still closes the connection,
                ' and the Return below is not reached.
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            ' After a successful Fill the first table exists even when no row matched, because the
            ' adapter builds it from the result schema.
            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' The same single-row read as Select_By_RowID, but against whichever table the caller
        ''' names; that table needs a RowID column. This suits a table that INSERT_INTO_SELECT_FROM
        ''' copies into.
        ''' </summary>
        Public Function Select_By_RowID_and_TableName(ByVal TableName_ As String, ByVal RowID_ As Long) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                CN.Open()
                CMD = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                CMD.Connection = CN
                CMD.Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' Reads one header plus display values. LEFT JOINs add the year name, the inserting,
        ''' updating and fixing users, and the document type caption; a missing lookup yields NULL
        ''' instead of dropping the row. Correlated subqueries add the line count and the BedTot and
        ''' BesTot sums from AC_DocD. Example: lines (BedTot 500, BesTot 0) and (0, 500) give
        ''' COUNT_DocD 2, SUM_BedTot 500 and SUM_BesTot 500. A header with no lines gives 0, 0, 0
        ''' through COUNT and ISNULL.
        ''' </summary>
        Public Function Select_By_RowID_FullInfo(ByVal RowID_ As Long, ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.*" & vbCrLf
                SqlStr = SqlStr & ",FY.RowName AS AC_FinancialYear_ID_N" & vbCrLf
                SqlStr = SqlStr & ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr = SqlStr & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SqlStr = SqlStr & ",U3.RowName AS FixedBy_N" & vbCrLf
                SqlStr = SqlStr & ",DT.Caption AS AC_Fix_DocHType_ID_N" & vbCrLf
                SqlStr = SqlStr & ",(SELECT COUNT(*) FROM AC_DocD DD WHERE (DD.AC_DocH_ID = A.RowID)) AS COUNT_DocD" & vbCrLf
                SqlStr = SqlStr & ",(SELECT ISNULL(SUM(DD.BedTot),0) FROM AC_DocD DD WHERE (DD.AC_DocH_ID = A.RowID)) AS SUM_BedTot" & vbCrLf
                SqlStr = SqlStr & ",(SELECT ISNULL(SUM(DD.BesTot),0) FROM AC_DocD DD WHERE (DD.AC_DocH_ID = A.RowID)) AS SUM_BesTot" & vbCrLf
                SqlStr = SqlStr & "FROM dbo.AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN AC_FinancialYear FY ON A.AC_FinancialYear_ID = FY.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U3 ON A.FixedBy = U3.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN AC_Fix_DocHType DT ON A.AC_Fix_DocHType_ID = DT.RowID" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                ' The query is wrapped as derived table Q, so Where_ can filter on computed
                ' aliases such as COUNT_DocD. Where_ is appended as raw SQL after WHERE (1=1), so
                ' it must be empty or begin with AND, e.g. "AND SUM_BedTot > 0".
                Dim SqlStr_Where As String = ""
                ' Under READ UNCOMMITTED the read can include rows and totals from transactions
                ' that have not committed yet and may still roll back.
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                CMD.Parameters.AddWithValue("@RowID", RowID_)
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' Lists the headers of the current company and year, with line totals and display names.
        ''' The result is a SelectOutPuts holding two things. dt is the rows read with real
        ''' parameters. SELECT_ is a second, report-ready SQL string with captioned columns and
        ''' calendar breakdowns, which this method builds but never runs. Both wrap the same inner
        ''' query and apply the same Where_ and sort. Errors are recorded, not rethrown, so a failed
        ''' read leaves dt empty.
        ''' </summary>
        Public Function Select_All(ByVal Where_ As String, ByVal SortFileds_ As String) As ERP_Common.General.SelectOutPuts

            Dim SelectOutPuts_ As New ERP_Common.General.SelectOutPuts

            Dim DT As New DataTable
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.*" & vbCrLf
                ' Totals come from one grouped AC_DocD subquery joined to the headers, rather than
                ' per-row subqueries as in Select_By_RowID_FullInfo. The LEFT JOIN keeps headers
                ' without lines, and ISNULL turns their missing totals and count into 0.
                SqlStr = SqlStr & ",ISNULL(DD.BedTot,0) AS Sum_BedTot" & vbCrLf
                SqlStr = SqlStr & ",ISNULL(DD.BesTot,0) AS Sum_BesTot" & vbCrLf
                SqlStr = SqlStr & ",ISNULL(DD.Count_DocD,0) AS Count_DocD" & vbCrLf
                SqlStr = SqlStr & ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr = SqlStr & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SqlStr = SqlStr & ",U3.RowName AS FixedBy_N" & vbCrLf
                SqlStr = SqlStr & ",DT.Caption AS AC_Fix_DocHType_ID_N" & vbCrLf
                SqlStr = SqlStr & ",FS.RowName AS GN_Fix_Systems_ID_N" & vbCrLf
                SqlStr = SqlStr & ",ADL.RowName AS AC_AcceptDocLevel_ID_N" & vbCrLf
                SqlStr = SqlStr & ",ADH.FDateInsert AS ADH_FDateInsert" & vbCrLf
                SqlStr = SqlStr & ",ADH.FTimeInsert AS ADH_FTimeInsert" & vbCrLf
                SqlStr = SqlStr & ",U4.RowName AS ADH_InsertedBy_N" & vbCrLf
                SqlStr = SqlStr & "FROM dbo.AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN " & vbCrLf
                SqlStr = SqlStr & "(" & vbCrLf
                SqlStr = SqlStr & "SELECT A.AC_DocH_ID" & vbCrLf
                SqlStr = SqlStr & ",SUM(A.BedTot) AS BedTot" & vbCrLf
                SqlStr = SqlStr & ",SUM(A.BesTot) AS BesTot" & vbCrLf
                SqlStr = SqlStr & ",COUNT(*) AS Count_DocD" & vbCrLf
                SqlStr = SqlStr & "FROM dbo.AC_DocD A" & vbCrLf
                SqlStr = SqlStr & "WHERE (1=1)" & vbCrLf
                ' Lines are filtered on their own AC_FinancialYear_ID and GN_Company_ID columns.
                ' Only lines carrying the current year and company count toward a header's totals.
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "GROUP BY A.AC_DocH_ID" & vbCrLf
                SqlStr = SqlStr & ")DD" & vbCrLf
                SqlStr = SqlStr & "ON A.RowID = DD.AC_DocH_ID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U3 ON A.FixedBy = U3.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN AC_Fix_DocHType DT ON A.AC_Fix_DocHType_ID = DT.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN GN_Fix_Systems FS ON A.GN_Fix_Systems_ID = FS.RowID" & vbCrLf
                ' AC_AcceptDocHRowID_Last points at one AC_AcceptDocH row. Through it come the
                ' level name, that record's insert date and time, and the user who inserted it. A
                ' header with no such record gets NULL in all four columns.
                SqlStr = SqlStr & "LEFT JOIN AC_AcceptDocH ADH ON A.AC_AcceptDocHRowID_Last = ADH.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN AC_AcceptDocLevel ADL ON ADH.AC_AcceptDocLevel_ID = ADL.RowID" & vbCrLf
                SqlStr = SqlStr & "LEFT JOIN SC_UserInfo U4 ON ADH.InsertedBy = U4.RowID" & vbCrLf
                SqlStr = SqlStr & "WHERE (1=1)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                ' A blank SortFileds_ falls back to DocNo DESC, so the highest numbers come first.
                ' Otherwise the text is pasted after ORDER BY and may name any column of Q, e.g.
                ' "FDate ASC, DocNo ASC". A Nothing value fails at Trim, and the failure is
                ' recorded in Err_.
                If SortFileds_.Trim.Length > 0 Then
                    SqlStr_Where = SqlStr_Where & "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SqlStr_Where = SqlStr_Where & "ORDER BY DocNo DESC" & vbCrLf
                End If
                SqlStr_Where = SqlStr_Where & vbCrLf


                ' SELECT_ reads from the same derived table Q but renames columns to the bracketed
                ' captions and adds calendar columns. Any change to the inner query or filters
                ' therefore affects both dt and this string.
                With SelectOutPuts_
                    .SELECT_ = .SELECT_ & vbCrLf
                    ' SQL Server allows ORDER BY inside a derived table or view only alongside
                    ' TOP. The large TOP keeps the statement valid if a caller nests it inside
                    ' another query, without limiting rows in practice.
                    .SELECT_ = .SELECT_ & "SELECT TOP(999999999)   " & vbCrLf
                    .SELECT_ = .SELECT_ & " RowID AS [کد سیستمی] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",DocNo AS [شماره سند] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",FDate AS [تاریخ] " & vbCrLf
                    ' Date parts are cut from FDate by fixed positions. Characters 1–4 are the
                    ' year, 6–7 the month, 9–10 the day, and 1–7 the year plus month; characters 5
                    ' and 8 are skipped. This relies on a ten-character, zero-padded FDate. A
                    ' month written without its leading zero matches no CASE branch and yields
                    ' NULL.
                    .SELECT_ = .SELECT_ & ",SUBSTRING(FDate,1, 4) AS [سال]" & vbCrLf
                    ' Months map to seasons in blocks of three: 01–03 give the first label and
                    ' season number 1, 04–06 give number 2, 07–09 give number 3, and 10–12 give
                    ' number 4. Example: month '08' falls in the third block, so its season number
                    ' is 3.
                    .SELECT_ = .SELECT_ & ",CASE " & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'بهار'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'بهار'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'بهار'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تابستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'تابستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'تابستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'پائیز'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'پائیز'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'پائیز'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'زمستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'زمستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'زمستان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "END AS [فصل]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",CASE " & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 1" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 1" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 1" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 2" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 2" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 2" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 3" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 3" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 3" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 4" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 4" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 4" & vbCrLf
                    .SELECT_ = .SELECT_ & "END AS [عدد فصل]" & vbCrLf
                    ' One label per month number from 01 to 12; any other two characters produce
                    ' NULL.
                    .SELECT_ = .SELECT_ & ",CASE " & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '01' THEN 'فروردین'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '02' THEN 'اردیبهشت'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '03' THEN 'خرداد'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '04' THEN 'تیر'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '05' THEN 'مرداد'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '06' THEN 'شهریور'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '07' THEN 'مهر'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '08' THEN 'آبان'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '09' THEN 'آذر'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '10' THEN 'دی'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '11' THEN 'بهمن'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN SUBSTRING(FDate,6, 2) = '12' THEN 'اسفند'" & vbCrLf
                    .SELECT_ = .SELECT_ & "END AS [نام ماه]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",SUBSTRING(FDate,6, 2) AS [عدد ماه]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",SUBSTRING(FDate,9, 2) AS [روز]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",SUBSTRING(FDate,1, 7) AS [سال و ماه]" & vbCrLf
                    ' DATENAME returns weekday names in the session language, and these branches
                    ' compare against English names. The weekday name and number columns are
                    ' therefore filled only when the connection runs in English; otherwise they
                    ' come out NULL. The numbering starts the week on Saturday as '01' and ends
                    ' with Friday as '07'.
                    .SELECT_ = .SELECT_ & ",CASE " & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN 'شنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN 'یکشنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Monday' THEN 'دو شنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN 'سه شنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN 'چهارشنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN 'پنجشنبه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Friday' THEN 'جمعه'" & vbCrLf
                    .SELECT_ = .SELECT_ & "END AS [نام روز هفته]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",CASE " & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Saturday' THEN '01'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Sunday' THEN '02'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Monday' THEN '03'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Tuesday' THEN '04'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Wednesday' THEN '05'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Thursday' THEN '06'" & vbCrLf
                    .SELECT_ = .SELECT_ & "	WHEN DATENAME(dw,MDate) = 'Friday' THEN '07'" & vbCrLf
                    .SELECT_ = .SELECT_ & "END AS [عدد روز هفته]" & vbCrLf
                    ' Day of year and week come from MDate through DATENAME, as strings, counted
                    ' in MDate's calendar year rather than from FDate. The week value also depends
                    ' on the session's DATEFIRST setting.
                    .SELECT_ = .SELECT_ & ",DATENAME(dy,MDate) AS [روز سال]" & vbCrLf
                    .SELECT_ = .SELECT_ & ",DATENAME(wk,MDate) AS [هفته]" & vbCrLf
                    .SELECT_ = .SELECT_ & vbCrLf
                    .SELECT_ = .SELECT_ & vbCrLf
                    .SELECT_ = .SELECT_ & ",RowDesc AS [شرح سند] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",Sum_BedTot AS [جمع بدهکار] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",Sum_BesTot AS [جمع بستانکار] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",Count_DocD AS [تعداد آرتیکلها] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",InsertedBy_N AS [ثبت کننده] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",UpdatedBy_N AS [ویرایش کننده] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",FixedBy_N AS [قطعی کننده] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",AC_Fix_DocHType_ID_N AS [نوع سند] " & vbCrLf
                    .SELECT_ = .SELECT_ & ",GN_Fix_Systems_ID_N AS [نام سیستم] " & vbCrLf
                    .SELECT_ = .SELECT_ & vbCrLf
                    .SELECT_ = .SELECT_ & "FROM " & vbCrLf
                    .SELECT_ = .SELECT_ & "(" & SqlStr & ")Q" & vbCrLf
                    .SELECT_ = .SELECT_ & "WHERE (1=1) " & vbCrLf
                    .SELECT_ = .SELECT_ & Where_ & vbCrLf
                    If SortFileds_.Trim.Length > 0 Then
                        .SELECT_ = .SELECT_ & "ORDER BY " & SortFileds_ & vbCrLf
                    Else
                        .SELECT_ = .SELECT_ & "ORDER BY DocNo DESC" & vbCrLf
                    End If
                    .SELECT_ = .SELECT_ & vbCrLf
                    ' SELECT_ is never run with parameters, so the two parameter names are
                    ' replaced in the text by the current IDs. Example: with year ID 4 and company
                    ' ID 2, "(A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" becomes
                    ' "(A.AC_FinancialYear_ID = 4)". The replacement happens after Where_ and the
                    ' sort text are appended, so those names inside Where_ are replaced as well.
                    .SELECT_ = GetStringValue(.SELECT_.Replace("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID), "")
                    .SELECT_ = GetStringValue(.SELECT_.Replace("@GN_Company_ID", CurrentCompanyInfo_.RowID), "")
                End With

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    ' dt, by contrast, is filled through real parameters bound to the same current
                    ' company and year IDs.
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DT)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            ' Assigned after the Try block, so the result always carries a table, empty when the
            ' query failed.
            SelectOutPuts_.dt = DT

            Return SelectOutPuts_

        End Function

        ''' <summary>
        ''' Returns every column of the headers for an explicitly given company and year, not the
        ''' current ones. Rows are filtered by Where_ and ordered by DocNo ascending. Errors are
        ''' rethrown after being recorded.
        ''' </summary>
        Public Function Select_All_For_Convert(ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.*" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (1=1)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & "ORDER BY DocNo ASC" & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Convert"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Convert"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' Returns RowID and FDate of headers whose MDate is NULL or compares equal to an empty
        ''' string. There is no company or year filter, so every company and year in the table is
        ''' included unless Where_ narrows it. No parameters are bound, so Where_ cannot use @
        ''' names.
        ''' </summary>
        Public Function Select_All_For_Update_MDate(ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.RowID, A.FDate " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (ISNULL(A.MDate,N'') = N'')" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Update_MDate"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Update_MDate"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' Lists RowID and DocNo of current company-year headers that still have no ReferenceNo,
        ''' ascending by DocNo. Get_Count_NULL_ReferenceNo counts the same set, without Where_.
        ''' </summary>
        Public Function Select_All_For_Update_ReferenceNo(ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.RowID, A.DocNo " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.ReferenceNo IS NULL)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & "ORDER BY DocNo ASC" & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Update_ReferenceNo"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_All_For_Update_ReferenceNo"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

        ''' <summary>
        ''' One row per distinct FDate in the current company and year, ascending. The ordering
        ''' compares text, which matches date order only for a fixed-width, zero-padded date string.
        ''' </summary>
        Public Function Select_FDate_DISTINCT(ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT DISTINCT A.FDate " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & "ORDER BY FDate ASC" & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_FDate_DISTINCT"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_FDate_DISTINCT"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

#End Region

#Region "Get"

        ''' <summary>
        ''' Proposes the next document number for the current company and year as the highest DocNo
        ''' plus one. Example: DocNos 1, 2 and 9 give 10, and an empty year gives 1 through ISNULL.
        ''' Nothing is reserved; the number is only taken once a row holding it is saved, and
        ''' Insert_ takes DocNo_ from its caller. On a failure R keeps -1 and Err_ holds the error.
        ''' </summary>
        Public Function Get_New_DocNo() As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.DocNo),0) + 1" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                ' GetNumericValue is given 1, the same value the query itself returns for a year
                ' with no headers.
                R = GetNumericValue(CMD.ExecuteScalar, 1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' The same maximum-plus-one rule as Get_New_DocNo, but over ReferenceNo, so the two
        ''' sequences are independent. Example: DocNos running to 50 with references running to 47
        ''' gives 48. MAX skips NULL references. Insert_, INSERT_INTO_SELECT_FROM and
        ''' Update_ReferenceNo call this while the caller's transaction may still be open.
        ''' </summary>
        Public Function Get_New_ReferenceNo() As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                ' This method opens its own connection. READ UNCOMMITTED lets it read rows the
                ' caller's open transaction has written, including references just assigned,
                ' instead of waiting on that transaction's locks. Example: after
                ' Update_ReferenceNo writes 21 and has not committed, the next call here returns
                ' 22.
                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.ReferenceNo),0) + 1" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' The next fixed number over DocNoFixed in the current company and year. MAX skips the
        ''' NULLs of unfixed and cancelled rows. Example: fixed numbers 1 to 6 with every other row
        ''' NULL give 7.
        ''' </summary>
        Public Function Get_New_DocNoFixed() As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.DocNoFixed),0) + 1" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Finds a header's RowID by DocNo within the current company and year, or -1 when nothing
        ''' matches. If several rows share the DocNo, ExecuteScalar takes the first row returned,
        ''' and no ORDER BY decides which one that is.
        ''' </summary>
        Public Function Get_RowID(ByVal DocNo_ As Long) As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT A.RowID " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.DocNo = @DocNo)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@DocNo", DocNo_)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, -1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "IsUnique"

        Public Function IsUnique_AC_Fix_DocHType_ID(ByVal AC_Fix_DocHType_ID_ As ERP_Common.Enums.AC_Fix_DocHType, ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(*) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_Fix_DocHType_ID = @AC_Fix_DocHType_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.RowID <> @RowID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_Fix_DocHType_ID", AC_Fix_DocHType_ID_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' Example: two other headers with this type give R_ = 2, so the result is False;
                ' zero gives True.
                Dim R_ As Long = GetNumericValue(CMD.ExecuteScalar, 0)

                If R_ = 0 Then
                    R = True
                Else
                    R = False
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' The same test as IsUnique_AC_Fix_DocHType_ID, applied to DocNo. It returns True when no
        ''' other header in the current company and year uses the number, excluding the row
        ''' identified by RowID_.
        ''' </summary>
        Public Function IsUnique_DocNo(ByVal DocNo_ As Long, ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(*) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.DocNo = @DocNo)" & vbCrLf
                SqlStr = SqlStr & "AND (A.RowID <> @RowID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@DocNo", DocNo_)
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                Dim R_ As Long = GetNumericValue(CMD.ExecuteScalar, 0)

                If R_ = 0 Then
                    R = True
                Else
                    R = False
                End If

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_RowID_By_GN_Fix_Systems_ID - FDate"

        ''' <summary>
        ''' Finds the header created by a given system on a given FDate in the current company and
        ''' year. MAX picks the highest RowID when several exist, and ISNULL turns "none" into -1.
        ''' FDate_ must match the stored text exactly, because the test is a plain string equality.
        ''' </summary>
        Public Function Get_RowID_By_GN_Fix_Systems_ID(ByVal GN_Fix_Systems_ID_ As ERP_Common.Enums.GN_Fix_Systems _
                                                       , ByVal FDate_ As String) As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.RowID),-1) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Fix_Systems_ID = @GN_Fix_Systems_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.FDate = @FDate)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Fix_Systems_ID", GN_Fix_Systems_ID_)
                    .Parameters.AddWithValue("@FDate", FDate_)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, -1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_RowID_By_AC_Fix_AutoDoc_ID - AutoDocID"

        ''' <summary>
        ''' Finds the header tied to an automatic source, identified by AC_Fix_AutoDoc kind plus
        ''' AutoDocID, in the current company and year. The highest RowID wins, and -1 means none.
        ''' Headers inserted with the -1 "no source" markers hold NULL in these columns, so the
        ''' equality test never matches them.
        ''' </summary>
        Public Function Get_RowID_By_AC_Fix_AutoDoc_ID(ByVal AC_Fix_AutoDoc_ID_ As ERP_Common.Enums.AC_Fix_AutoDoc _
                                                       , ByVal AutoDocID_ As Long) As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.RowID),-1) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_Fix_AutoDoc_ID = @AC_Fix_AutoDoc_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AutoDocID = @AutoDocID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_Fix_AutoDoc_ID", AC_Fix_AutoDoc_ID_)
                    .Parameters.AddWithValue("@AutoDocID", AutoDocID_)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, -1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_First_DocNo"

        ''' <summary>
        ''' Lowest DocNo in the current company and year, or 0 when there are no headers. Together
        ''' with Get_Last_DocNo it brackets the numbering range, e.g. 3 to 120.
        ''' </summary>
        Public Function Get_First_DocNo() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MIN(A.DocNo),0) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Last_DocNo"

        ''' <summary>
        ''' Highest DocNo in the current company and year, or 0 for an empty year. Read against the
        ''' same data, it is one less than Get_New_DocNo.
        ''' </summary>
        Public Function Get_Last_DocNo() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT ISNULL(MAX(A.DocNo),0) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Eftetahieh_Ekhtetamieh_DocNo"

        ''' <summary>
        ''' Returns the DocNo of a header with the given document type in the current company and
        ''' year, or 0 when there is none. TOP(1) has no ORDER BY, so when several headers share the
        ''' type, which one is returned is not fixed. IsUnique_AC_Fix_DocHType_ID is the check this
        ''' class offers for keeping a type to a single header.
        ''' </summary>
        Public Function Get_Eftetahieh_Ekhtetamieh_DocNo(ByVal _AC_Fix_DocHType As ERP_Common.Enums.AC_Fix_DocHType) As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT TOP(1) ISNULL(A.DocNo,0) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_Fix_DocHType_ID = @AC_Fix_DocHType_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_Fix_DocHType_ID", _AC_Fix_DocHType)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Select_DocNo_ForFindingMissing"

        ''' <summary>
        ''' Returns only the DocNo values of the current company and year, ascending, after Where_.
        ''' In this order, gaps show up as neighbours that differ by more than one. Example: 1, 2, 5
        ''' means 3 and 4 are absent.
        ''' </summary>
        Public Function Select_DocNo_ForFindingMissing(ByVal Where_ As String) As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.DocNo" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & "SELECT * FROM " & vbCrLf
                SqlStr_Where = SqlStr_Where & "(" & SqlStr & ")Q" & vbCrLf
                SqlStr_Where = SqlStr_Where & "WHERE (1=1) " & vbCrLf
                SqlStr_Where = SqlStr_Where & Where_ & vbCrLf
                SqlStr_Where = SqlStr_Where & "ORDER BY DocNo ASC" & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

#End Region

#Region "Select_For_Renumbering_DocNo"

        ''' <summary>
        ''' Returns RowID, FDate and DocNo of every current company-year header, ordered by FDate
        ''' and then DocNo, with no Where_. Example: two headers on the same date with DocNo 9 and 4
        ''' come out as 4, then 9. A header with an earlier FDate comes before both, even if its
        ''' DocNo is 30. The query is not wrapped in a derived table, so its ORDER BY needs no TOP.
        ''' </summary>
        Public Function Select_For_Renumbering_DocNo() As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.RowID , A.FDate , A.DocNo" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "ORDER BY FDate ASC,DocNo ASC" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & SqlStr & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                ' 2000 seconds, far above the 30-second default, for reading the whole year in one
                ' query.
                CMD.CommandTimeout = 2000
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Renumbering_DocNo"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Renumbering_DocNo"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

#End Region

#Region "Fixed"

        ''' <summary>
        ''' Headers of the current company and year with no DocNoFixed, ascending by DocNo: the rows
        ''' Update_Fixed would still number. The selection tests DocNoFixed IS NULL, not Fixed,
        ''' while Get_Count_Fixed counts on the Fixed column, so the two look at different columns.
        ''' </summary>
        Public Function Select_For_Fixed() As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.RowID , A.DocNoFixed" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.DocNoFixed IS NULL)" & vbCrLf
                SqlStr = SqlStr & "ORDER BY DocNo ASC" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & SqlStr & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandTimeout = 2000
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Fixed"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Fixed"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

#End Region

#Region "Fixed_Cancel"

        ''' <summary>
        ''' Headers that do carry a DocNoFixed, ascending by that number. These are the rows whose
        ''' fixed state Update_Fixed_Cancel can reset.
        ''' </summary>
        Public Function Select_For_Fixed_Cancel() As DataTable

            Dim DS As New DataSet
            Dim DA As New SqlClient.SqlDataAdapter
            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try

                Dim SqlStr As String = ""

                SqlStr = SqlStr & "SELECT A.RowID , A.DocNoFixed" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.DocNoFixed IS NOT NULL)" & vbCrLf
                SqlStr = SqlStr & "ORDER BY DocNoFixed ASC" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                Dim SqlStr_Where As String = ""
                SqlStr_Where = SqlStr_Where & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_Where = SqlStr_Where & SqlStr & vbCrLf
                SqlStr_Where = SqlStr_Where & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandTimeout = 2000
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr_Where
                With CMD
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With
                DA.SelectCommand = CMD
                DA.Fill(DS)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Fixed_Cancel"
                Throw
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Select_For_Fixed_Cancel"
                Throw
            Finally
                CMD.Dispose()
                DA.Dispose()
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return DS.Tables(0)

        End Function

#End Region

#Region "Get_Fixed"

        ''' <summary>
        ''' Reads Fixed for one RowID on its own connection. A missing row, a NULL value and a
        ''' failed query all come back as False, which is both R's starting value and the value
        ''' passed to GetBooleanValue.
        ''' </summary>
        Public Function Get_Fixed(ByVal RowID_ As Long) As Boolean

            Dim R As Boolean = False

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT Fixed " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                CMD.Parameters.AddWithValue("@RowID", RowID_)
                R = GetBooleanValue(CMD.ExecuteScalar, False)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Fixed"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Fixed"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Count_Fixed"

        ''' <summary>
        ''' Counts headers of the current company and year with Fixed = True. The Boolean parameter
        ''' is sent as a bit, so rows holding False or NULL are not counted.
        ''' </summary>
        Public Function Get_Count_Fixed() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(*) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.Fixed = @Fixed)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@Fixed", True)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_Fixed"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_Fixed"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Count_NULL_ReferenceNo"

        ''' <summary>
        ''' Counts current company-year headers whose ReferenceNo is NULL, the same set
        ''' Select_All_For_Update_ReferenceNo lists. 0 means every header has a reference.
        ''' </summary>
        Public Function Get_Count_NULL_ReferenceNo() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(*) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.ReferenceNo IS NULL)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_NULL_ReferenceNo"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_NULL_ReferenceNo"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Count_NotBalancedDocH"

        ''' <summary>
        ''' Counts headers of the current company and year whose AC_DocD lines have different BedTot
        ''' and BesTot sums. Company and year are taken from the header through the INNER JOIN,
        ''' unlike Select_All, which filters on the lines' own columns. A header with no lines never
        ''' appears in the grouped set, so it is not counted.
        ''' </summary>
        Public Function Get_Count_NotBalancedDocH() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(V.AC_DocH_ID)" & vbCrLf
                SqlStr = SqlStr & "FROM" & vbCrLf
                SqlStr = SqlStr & "(" & vbCrLf
                SqlStr = SqlStr & "SELECT A.AC_DocH_ID" & vbCrLf
                SqlStr = SqlStr & ",SUM(A.BedTot) AS SumBedTot" & vbCrLf
                SqlStr = SqlStr & ",SUM(A.BesTot) AS SumBesTot" & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocD A" & vbCrLf
                SqlStr = SqlStr & "INNER JOIN AC_DocH DH ON A.AC_DocH_ID = DH.RowID" & vbCrLf
                SqlStr = SqlStr & "WHERE (DH.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (DH.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "GROUP BY A.AC_DocH_ID" & vbCrLf
                ' Example: lines (BedTot 100, BesTot 0) and (0, 60) give 100 against 60, so the
                ' header is counted. Lines (100, 0) and (0, 100) balance and are not. If every
                ' value in one column is NULL, that SUM is NULL, the comparison is unknown, and
                ' the header is left out.
                SqlStr = SqlStr & "HAVING SUM(A.BedTot) <> SUM(A.BesTot)" & vbCrLf
                SqlStr = SqlStr & ")V" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                End With
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_NotBalancedDocH"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_Count_NotBalancedDocH"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_RowID_Ekhtetamieh"

        ''' <summary>
        ''' Returns the RowID of the header with AC_Fix_DocHType_ID 3 in the financial year passed
        ''' in, or -1 when there is none. The year comes from the argument rather than the session,
        ''' and no company condition is added, so the year ID alone scopes the search. With several
        ''' matches, ExecuteScalar takes the first row returned.
        ''' </summary>
        Public Function Get_RowID_Ekhtetamieh(ByVal AC_FinancialYear_ID_ As Long) As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT A.RowID " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_Fix_DocHType_ID = 3)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                CMD.Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                R = GetNumericValue(CMD.ExecuteScalar, -1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_RowID_Ekhtetamieh"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_RowID_Ekhtetamieh"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_MIN_FDate - Get_MAX_FDate"

        ''' <summary>
        ''' Earliest FDate for an explicitly given company and year, or an empty string when it has
        ''' no headers, since MIN over no rows is NULL. MIN compares text, so the result is the
        ''' earliest date only for fixed-width, zero-padded values.
        ''' </summary>
        Public Function Get_MIN_FDate(ByVal GN_Company_ID_ As Long, ByVal AC_FinancialYear_ID_ As Long) As String

            Dim R As String = ""

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT MIN(A.FDate) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                End With
                R = GetStringValue(CMD.ExecuteScalar, "")

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MIN_FDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MIN_FDate"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Latest FDate by the same text comparison. With Get_MIN_FDate it gives the span of dates
        ''' a year's headers actually cover; for a year with no headers both return an empty string.
        ''' </summary>
        Public Function Get_MAX_FDate(ByVal GN_Company_ID_ As Long, ByVal AC_FinancialYear_ID_ As Long) As String

            Dim R As String = ""

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT MAX(A.FDate) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                End With
                R = GetStringValue(CMD.ExecuteScalar, "")

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MAX_FDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MAX_FDate"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_MIN_DocNo_By_FDate - Get_MAX_DocNo_By_FDate"

        ''' <summary>
        ''' Lowest DocNo among headers dated exactly FDate_ in the current company and year,
        ''' returned as text. Example: headers 14, 15 and 19 on that date give "14". No header on
        ''' that date gives an empty string rather than 0, so a caller converting to a number has to
        ''' test for that first.
        ''' </summary>
        Public Function Get_MIN_DocNo_By_FDate(ByVal FDate_ As String) As String

            Dim R As String = ""

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT MIN(A.DocNo) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.FDate = @FDate)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate", FDate_)
                End With
                R = GetStringValue(CMD.ExecuteScalar, "")

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MIN_DocNo_By_FDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MIN_DocNo_By_FDate"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

        ''' <summary>
        ''' Highest DocNo on that date, e.g. "19" for the example above. Paired with the minimum it
        ''' bounds the day's numbers, but the range can include numbers from other dates when
        ''' numbering does not follow dates.
        ''' </summary>
        Public Function Get_MAX_DocNo_By_FDate(ByVal FDate_ As String) As String

            Dim R As String = ""

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT MAX(A.DocNo) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                SqlStr = SqlStr & "AND (A.FDate = @FDate)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                With CMD
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    .Parameters.AddWithValue("@FDate", FDate_)
                End With
                R = GetStringValue(CMD.ExecuteScalar, "")

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MAX_DocNo_By_FDate"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_MAX_DocNo_By_FDate"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_Count_DocH_For_FreeVersionMaximum"

        ''' <summary>
        ''' Counts headers of the current company across every financial year; no year condition is
        ''' applied. On an error the result stays 0.
        ''' </summary>
        Public Function Get_Count_DocH_For_FreeVersionMaximum() As Long

            Dim R As Long = 0

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT COUNT(*) " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE  (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                CMD.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                R = GetNumericValue(CMD.ExecuteScalar, 0)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = ClassFullName_
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "Get_GN_Fix_Systems_ID"

        ''' <summary>
        ''' Returns the system ID stored on one header, or -1 when the row is missing or the scalar
        ''' has no value. CanEdit and CanDelete compare this result with GN_Fix_Systems.Bank.
        ''' </summary>
        Public Function Get_GN_Fix_Systems_ID(ByVal RowID_ As Long) As Long

            Dim R As Long = -1

            Dim CN As New SqlClient.SqlConnection(PublicVariables.CnString)
            Dim CMD As New SqlClient.SqlCommand

            Try
                Dim SqlStr As String = ""

                SqlStr = SqlStr & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr = SqlStr & "SELECT A.GN_Fix_Systems_ID " & vbCrLf
                SqlStr = SqlStr & "FROM AC_DocH A" & vbCrLf
                SqlStr = SqlStr & "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr = SqlStr & vbCrLf

                CN.Open()
                CMD.Connection = CN
                CMD.CommandTimeout = 2000
                CMD.CommandType = CommandType.Text
                CMD.CommandText = SqlStr
                CMD.Parameters.AddWithValue("@RowID", RowID_)
                R = GetNumericValue(CMD.ExecuteScalar, -1)

            Catch Exp As SqlException
                Err_.ErrDesc = Exp.Message
                Err_.ErrNumber = Err.Number & "/" & Exp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_GN_Fix_Systems_ID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_DocH.Get_GN_Fix_Systems_ID"
            Finally
                CMD = Nothing
                If CN.State = ConnectionState.Open Then
                    CN.Close()
                End If
            End Try

            Return R

        End Function

#End Region

#Region "CanEdit - CanDelete"

        ''' <summary>
        ''' Decides whether a header may be edited, checking in order that it exists, is not fixed,
        ''' and was not produced by the Bank system. The first failing check writes its message to
        ''' Err_.ErrDesc, and later checks are skipped. Err_ is cleared first so an earlier error is
        ''' not mistaken for this result. Each check opens its own connection. A database error
        ''' inside Select_By_RowID is rethrown to the caller instead of becoming False.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim R As Boolean = False

            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count <= 0 Then

                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"

            ElseIf Get_Fixed(RowID_) Then

                PublicVariables.Err_.ErrDesc = "این سند قطعی شده است ، امکان ویرایش وجود ندارد"

            ElseIf Get_GN_Fix_Systems_ID(RowID_) = ERP_Common.Enums.GN_Fix_Systems.Bank Then

                PublicVariables.Err_.ErrDesc = "این سند از سیستم بانکداری به صورت اتوماتیک ایجاد شده است ، امکان ویرایش وجود ندارد"

            Else

                R = True

            End If

            ' The message is shown through Err_.MsgErr only on refusal and only when IsShowErrMsg_
            ' is True. With False, the caller can read Err_.ErrDesc itself.
            If Not R And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return R

        End Function

        ''' <summary>
        ''' Same pattern as CanEdit, with one extra rule between the fixed test and the Bank test: a
        ''' header for which AC_AcceptDocH.Is_Accepted returns True cannot be deleted. CanEdit has
        ''' no acceptance check. Example: an unfixed, accepted header not created by the Bank system
        ''' passes CanEdit but fails CanDelete with the acceptance message.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim R As Boolean = False

            PublicVariables.Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count <= 0 Then

                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"

            ElseIf Get_Fixed(RowID_) Then

                PublicVariables.Err_.ErrDesc = "این سند قطعی شده است ، امکان حذف وجود ندارد"

            Else

                ' The acceptance lookup is reached only for headers that exist and are not fixed,
                ' so it never runs for a missing RowID_.
                Dim AC_AcceptDocH As New AC_AcceptDocH
                If AC_AcceptDocH.Is_Accepted(RowID_) Then

                    PublicVariables.Err_.ErrDesc = "این سند تایید شده است ، امکان حذف وجود ندارد"

                ElseIf Get_GN_Fix_Systems_ID(RowID_) = ERP_Common.Enums.GN_Fix_Systems.Bank Then

                    PublicVariables.Err_.ErrDesc = "این سند از سیستم بانکداری به صورت اتوماتیک ایجاد شده است ، امکان حذف وجود ندارد"

                Else

                    R = True

                End If


            End If

            If Not R And IsShowErrMsg_ Then
                PublicVariables.Err_.MsgErr()
            End If

            Return R

        End Function

#End Region

    End Class
End Namespace
