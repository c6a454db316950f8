Imports System.Data.SqlClient
Imports ERP_DatabaseLayer.General.Functions
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Msg
Imports ERP_Common.PublicVariables
Imports ERP_Common.Common.Common

Namespace Accounting
    ''' <summary>
    ''' Reads and writes the chart-of-accounts tree stored in AC_AccountTree, where each row points
    ''' to its parent through AC_AccountTree_ID and a top-level row has a NULL parent. Write methods
    ''' run their commands on the Connection and Transaction passed to the constructor or set
    ''' through the properties, so those must be assigned first. Most read methods open their own
    ''' connection from CnString at READ UNCOMMITTED, which lets them see rows the caller's open
    ''' transaction has just written. Insert_ adds a row, Update_FullRowCode then rewrites the
    ''' stored paths and levels of the whole tree under its top-most ancestor, and Insert_Path
    ''' records the ancestor chain through AC_AccountTreePath using those stored levels. Most
    ''' queries are scoped to the company, financial year and user read from CurrentCompanyInfo_,
    ''' CurrentFinancialYearInfo_ and CurrentUserInfo_ at call time, and most failures are recorded
    ''' through Err_ or ErrSql and reported as False, -1, an empty string or an empty table.
    ''' </summary>
    Public Class AC_AccountTree
        ''' <summary>
        ''' Used as Err_.ErrRutine by Get_MAX_RowCode only; every other method that fills ErrRutine
        ''' writes its full routine name as a literal string.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Accounting.AC_AccountTree."
        ''' <summary>
        ''' Table name passed to Build_Insert_Command, Build_Update_Command, Build_Delete_Command,
        ''' Build_SelectAll_Command and Get_RowID_By_UniqueIdentifier. The hand-written queries
        ''' spell AC_AccountTree out literally, so renaming the table means changing this constant
        ''' and every query text.
        ''' </summary>
        Public Const TableName_ As String = "AC_AccountTree"
        ''' <summary>
        ''' Column-name constants. Each one is handed to the command builders as a field name and is
        ''' also used as the column key when values are read from a DataRow, so a constant has to
        ''' match its column exactly.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const AC_FinancialYear_ID As String = "AC_FinancialYear_ID"
        Public Const AC_AccountGroup_ID As String = "AC_AccountGroup_ID"
        ''' <summary>
        ''' Parent pointer: holds the RowID of the parent row, and NULL marks a top-level row. The
        ''' queries find top-level rows with IS NULL and children with equality on this column, and
        ''' the methods convert a -1 argument to NULL before writing it.
        ''' </summary>
        Public Const AC_AccountTree_ID As String = "AC_AccountTree_ID"
        Public Const RowCode As String = "RowCode"
        ''' <summary>
        ''' Written next to RowCode and recomputed from it with GetRowCodeSort whenever Insert_,
        ''' Update_Kol or Update_ store a code. It is the default order of Select_All_Kol and the
        ''' key Get_MAX_RowCode maximises.
        ''' </summary>
        Public Const RowCodeSort As String = "RowCodeSort"
        Public Const RowName As String = "RowName"
        ''' <summary>
        ''' Dash-joined chain of RowCode values from the top-level row down to this row, for example
        ''' 1-01-005. Insert_ first stores the bare RowCode here, and Update_FullRowCode then
        ''' replaces it with the full chain.
        ''' </summary>
        Public Const FullRowCode As String = "FullRowCode"
        Public Const FullRowName As String = "FullRowName"
        ''' <summary>
        ''' Depth of the row, counted from 1 at the top-level row. It is written by
        ''' Update_FullRowCode and read back by Insert_Path, Get_RowLevel and the level filters.
        ''' </summary>
        Public Const RowLevel As String = "RowLevel"
        Public Const HasAccountFloat As String = "HasAccountFloat"
        Public Const HasProject As String = "HasProject"
        Public Const HasExpenseCenter As String = "HasExpenseCenter"
        Public Const AC_Fix_RemainedType_ID As String = "AC_Fix_RemainedType_ID"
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
        ''' Update_Kol, Update_ and the three Update_Has methods each raise this column by one
        ''' through a marked SQL expression. Update_FullRowCode and Update_Transfer_RowID leave it
        ''' unchanged.
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        ''' <summary>
        ''' Insert_ writes a caller-supplied value here and then looks the new row up by that value,
        ''' so each insert needs a value that no other row already holds.
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#Region "Transfer"
        ''' <summary>
        ''' Column name used only by Update_Transfer_RowID and Get_RowID_By_Transfer_RowID. It is
        ''' not part of the insert or update field lists.
        ''' </summary>
        Public Const Transfer_RowID As String = "Transfer_RowID"
        ''' <summary>
        ''' Stores the connection and transaction that every write command of this instance is
        ''' attached to, including those of the AC_AccountTreePath object that Insert_Path creates.
        ''' The read methods ignore both and open their own connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection and Transaction unset. They have to be assigned through the properties
        ''' before any write method is called, but the read methods work without them.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "Field Property & Members"
        ''' <summary>
        ''' Transaction shared by Insert_, the Update_ methods, Delete_ and Insert_Path. Each method
        ''' reads this field at the moment it builds a command.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' A new value assigned here only affects commands built after the assignment, because each
        ''' method copies the field onto its command just before executing it.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property


        ''' <summary>
        ''' Connection used for every write command. It has to be the connection that Transaction
        ''' belongs to, because each write command is given both.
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

#Region "Public Sub & Function"
        ''' <summary>
        ''' Adds an account row and completes it in two more steps on the same transaction.
        ''' Update_FullRowCode rewrites the paths and levels of the tree under the top-most
        ''' ancestor, and Insert_Path records the ancestor chain. The method returns True only when
        ''' the insert and both steps succeed. Any failure returns False with the message in
        ''' Err_.ErrDesc, and work already done stays in the caller's transaction.
        ''' </summary>
        Public Function Insert_(ByVal AC_AccountGroup_ID_ As Object, ByVal AC_AccountTree_ID_ As Object, ByVal AC_Fix_RemainedType_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
            Dim Result_ As Boolean = False
            ' Created up front so the Finally block always has an object to dispose. It is
            ' replaced by the command the builder returns.
            Dim Command_ As New SqlCommand
            Try

                'Validation
                '...............................................
                If AC_AccountGroup_ID_ = -1 Then
                    ' The parameter is declared as Object so a -1 from the caller can be replaced
                    ' by DBNull.Value and written as SQL NULL, meaning no group.
                    AC_AccountGroup_ID_ = DBNull.Value
                End If

                ' A -1 parent is stored as NULL, which makes the new row a top-level account for
                ' every IS NULL root query in this class.
                If AC_AccountTree_ID_ = -1 Then
                    AC_AccountTree_ID_ = DBNull.Value
                End If

                ' The same -1-to-NULL rule is applied to the remained type, which the list queries
                ' then show with their fallback label.
                If AC_Fix_RemainedType_ID_ = -1 Then
                    AC_Fix_RemainedType_ID_ = DBNull.Value
                End If

                Dim GN_Company_ID_ As Integer
                Dim AC_FinancialYear_ID_ As Integer
                ' Company and financial year are taken from the session globals, not from the
                ' caller, so this method always inserts into the currently selected company and
                ' year.
                GN_Company_ID_ = CurrentCompanyInfo_.RowID
                AC_FinancialYear_ID_ = CurrentFinancialYearInfo_.RowID
                ' Sort key derived from the code by GetRowCodeSort with 10 as the second argument.
                ' Update_Kol and Update_ repeat the same call, so RowCodeSort stays in step with
                ' RowCode as long as all three calls stay identical.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                ' The insert date and time are stored as text computed on the client by
                ' FarsiDate.strFarsiDate and MyFormatTime, not taken from the server clock.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()

                ' The field and value arrays are matched by position, fifteen entries each. A new
                ' column has to be inserted at the same index in both arrays.
                Dim FieldsList_() As Object = {GN_Company_ID, AC_FinancialYear_ID, _
                                                AC_AccountGroup_ID, AC_AccountTree_ID, _
                                                RowCode, RowCodeSort, RowName, _
                                                FullRowCode, FullRowName, AC_Fix_RemainedType_ID, RowDesc, _
                                                InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}

                ' FullRowCode and FullRowName start out as the bare RowCode and RowName.
                ' Update_FullRowCode replaces them a few steps later with the dash-joined path, so
                ' code 005 placed under 1-01 ends up stored as 1-01-005.
                Dim ValuesList_() As Object = {GN_Company_ID_, AC_FinancialYear_ID_, _
                                               AC_AccountGroup_ID_, AC_AccountTree_ID_, _
                                               RowCode_, RowCodeSort_, RowName_, _
                                               RowCode_, RowName_, AC_Fix_RemainedType_ID_, RowDesc_, _
                                               InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                Command_ = Build_Insert_Command(TableName_, FieldsList_, ValuesList_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                ' If no row was affected, the method returns False without attempting the path
                ' steps.
                If Command_.ExecuteNonQuery = 0 Then Exit Function

                'آماده نمودن فیلد فول کد و فول نیم
                Dim AC_AccountTree_RowID_ As Long
                ' The new RowID is found through the UniqueIdentifierValue_ just written. This is
                ' why that value must be distinct: a duplicate could return another row's id.
                AC_AccountTree_RowID_ = CType(Get_RowID_By_UniqueIdentifier(TableName_, UniqueIdentifierValue_), Int64)

                ' This step has to run before Insert_Path, because it stores RowLevel for the new
                ' row and Insert_Path reads RowLevel back from each row on the chain. Passing
                ' False and -1 leaves the AC_Fix_RemainedType_ID of the rewritten rows unchanged.
                If Update_FullRowCode(AC_AccountTree_RowID_, False, -1) = False Then Exit Function
                ' The path step's result becomes the method's result. A failure there returns
                ' False even though the account row and its paths have already been written inside
                ' the transaction.
                Result_ = Insert_Path(AC_AccountTree_RowID_)
                Return Result_
            Catch SqlExp As SqlException
                ' Both catch blocks only set Err_.ErrDesc, and the function then returns its
                ' default value False.
                Err_.ErrDesc = SqlExp.Message
            Catch Exp As Exception
                Err_.ErrDesc = Exp.Message
            Finally
                Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Writes an account's group, code, sort key, name, remained type, active flag and
        ''' description, together with the update audit fields. It writes AC_AccountGroup_ID but not
        ''' the parent pointer. FullRowCode, FullRowName and RowLevel are not rewritten here; only
        ''' Update_FullRowCode rewrites them. Returns True when at least one row was updated.
        ''' </summary>
        Public Function Update_Kol(ByVal RowID_ As Long, ByVal AC_AccountGroup_ID_ As Object, ByVal AC_Fix_RemainedType_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            Dim Command_ As New SqlCommand
            Try

                'Validation
                '...............................................
                If AC_AccountGroup_ID_ = -1 Then
                    ' A group of -1 is stored as NULL.
                    AC_AccountGroup_ID_ = DBNull.Value
                End If


                ' A remained type of -1 is stored as NULL, which the list queries show with their
                ' fallback label.
                If AC_Fix_RemainedType_ID_ = -1 Then
                    AC_Fix_RemainedType_ID_ = DBNull.Value
                End If

                ' Recomputed with the same GetRowCodeSort call as Insert_, so the stored sort key
                ' follows the new code.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)

                ' UpdatedBy, FDateUpdate and FTimeUpdate come from the session user and the client
                ' clock, while UpdateServerDateTime below is taken on the server.
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' The text after the <<Sql_Keyword>> marker is a SQL expression, not data.
                ' GETDATE() supplies the server time, and RowUpdateVersion + 1 raises the row's
                ' stored version by one.
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Twelve fields matched by position with the twelve values below. A field added to
                ' one array has to be added at the same index in the other.
                Dim FieldsList_() As Object = {AC_AccountGroup_ID, RowCode, RowCodeSort, _
                                               RowName, AC_Fix_RemainedType_ID, IsActive, RowDesc, _
                                               UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesList_() As Object = {AC_AccountGroup_ID_, RowCode_, RowCodeSort_, _
                                               RowName_, AC_Fix_RemainedType_ID_, IsActive_, RowDesc_, _
                                               UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


                ' The @RowID named in the filter text gets its value from the AddWithValue call a
                ' few steps below.
                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)

                ' When no row is affected, for example because RowID_ is unknown, the result stays
                ' False and no error is recorded.
                If Command_.ExecuteNonQuery > 0 Then
                    Result_ = True
                End If

            Catch SqlExp As SqlException
                ' Only SqlException is caught. Other exceptions, such as the one ExecuteNonQuery
                ' raises when no Connection was assigned, propagate to the caller.
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Performs the same update as Update_Kol, except that it writes the parent pointer
        ''' AC_AccountTree_ID instead of AC_AccountGroup_ID. Giving a row a new parent here does not
        ''' refresh its FullRowCode, FullRowName or RowLevel, nor its AC_AccountTreePath entries.
        ''' Within this class those are written only by Update_FullRowCode and by Insert_ through
        ''' Insert_Path.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Object, ByVal AC_Fix_RemainedType_ID_ As Object, ByVal RowCode_ As String, ByVal RowName_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
            Dim Result_ As Boolean = False

            Dim Command_ As New SqlCommand
            Try

                'Validation
                '...............................................
                If AC_AccountTree_ID_ = -1 Then
                    ' A parent of -1 is stored as NULL, which turns the row into a top-level
                    ' account.
                    AC_AccountTree_ID_ = DBNull.Value
                End If


                ' A remained type of -1 is stored as NULL.
                If AC_Fix_RemainedType_ID_ = -1 Then
                    AC_Fix_RemainedType_ID_ = DBNull.Value
                End If

                ' Same GetRowCodeSort call and argument as in Insert_ and Update_Kol.
                Dim RowCodeSort_ = GetRowCodeSort(RowCode_, 10)

                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' GETDATE() and RowUpdateVersion + 1 are evaluated on the server, as in
                ' Update_Kol.
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Same twelve-entry layout as Update_Kol, with AC_AccountTree_ID in the first
                ' position in place of the group.
                Dim FieldsList_() As Object = {AC_AccountTree_ID, RowCode, RowCodeSort, _
                                               RowName, AC_Fix_RemainedType_ID, IsActive, RowDesc, _
                                               UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesList_() As Object = {AC_AccountTree_ID_, RowCode_, RowCodeSort_, _
                                               RowName_, AC_Fix_RemainedType_ID_, IsActive_, RowDesc_, _
                                               UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}


                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                ' The row to change is identified only by RowID; company and year are not part of
                ' the filter.
                Command_.Parameters.AddWithValue("@RowID", RowID_)

                ' Zero affected rows leaves the result False without recording an error.
                If Command_.ExecuteNonQuery > 0 Then
                    Result_ = True
                End If

            Catch SqlExp As SqlException
                ' As in Update_Kol, only SqlException is caught here.
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Sets the HasAccountFloat flag, after checks that run only when GN_AppSetting's
        ''' Get_AC_HasAccountFloatValidation returns True. Setting the flag is refused when the row
        ''' has direct children in the current company and year, or when
        ''' AC_DocD.IsExist_AC_AccountTree_ID_Without_Any_AccountFloat reports True for it. Clearing
        ''' it is refused when the With_Any_AccountFloat check reports True. A refusal stores a
        ''' Farsi message in Err_.ErrDesc and returns False. A completed update returns True.
        ''' </summary>
        Public Function Update_HasAccountFloat(ByVal RowID_ As Long, ByVal HasAccountFloat_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                ' Both helper objects are created before validation. AC_DocD answers the posting
                ' checks, and GN_AppSetting supplies the switch that turns the checks on.
                Dim AC_DocD_ As New AC_DocD
                Dim GN_AppSetting_ As New ERP_DatabaseLayer.General.GN_AppSetting

                '****** Step 1 : Validation
                '***************************************

                If GN_AppSetting_.Get_AC_HasAccountFloatValidation() Then
                    'اعتبار سنجی
                    If HasAccountFloat_ Then
                        ' One or more direct children in the current company and year blocks
                        ' setting the flag. Only the level directly below the row is counted.
                        If Get_Count_SubNodes(RowID_) > 0 Then
                            Err_.ErrDesc = "حساب دارای شناور باید در آخرین سطح حسابها باشد"
                            Exit Function
                        End If
                        ' Setting the flag is also refused when AC_DocD reports entries for this
                        ' account under its Without_Any_AccountFloat check. The message stored in
                        ' that case spans two lines.
                        If AC_DocD_.IsExist_AC_AccountTree_ID_Without_Any_AccountFloat(RowID_) Then
                            Err_.ErrDesc = "این حساب بدون حساب شناور گردش داشته است" & vbCrLf & _
                                           "حساب دارای شناور نباید بدون حساب شناور گردش داشته باشد"
                            Exit Function
                        End If
                    End If
                End If


                ' This check covers the opposite direction and reads the setting again. It is
                ' reached only when the flag is being cleared.
                If GN_AppSetting_.Get_AC_HasAccountFloatValidation Then
                    'اعتبار سنجی
                    If Not HasAccountFloat_ Then
                        ' Clearing the flag is refused when AC_DocD reports entries for this
                        ' account under its With_Any_AccountFloat check.
                        If AC_DocD_.IsExist_AC_AccountTree_ID_With_Any_AccountFloat(RowID_) Then
                            Err_.ErrDesc = "این حساب با حساب شناور گردش داشته است" & vbCrLf & _
                                           "امکان بدون شناور کردن حساب موجود نیست"
                            Exit Function
                        End If
                    End If
                End If


                '****** Step 2 : Update
                '***************************************
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                ' The audit values are prepared the same way as in Update_Kol: the user, the
                ' client date and time, the server time and a version increment.
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Six fields and six values, matched by position. Only the flag and the audit
                ' columns are written.
                Dim FieldsList_() As Object = {HasAccountFloat, _
                                               UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesList_() As Object = {HasAccountFloat_, _
                                              UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                ' The affected-row count is ignored, so an unknown RowID_ still reaches Return
                ' True.
                Command_.ExecuteNonQuery()
                Return True
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                ' ErrNumber joins the VB Err number and the SqlException error code with a slash
                ' between them.
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasAccountFloat"
            Catch Exp As Exception
                ' For a non-SQL exception, the description and number are read from the VB Err
                ' object, which VB fills from the exception caught by this Catch.
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasAccountFloat"
            Finally
                Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Sets the HasProject flag using the same pattern as Update_HasAccountFloat, except that
        ''' no application setting is consulted: the checks always run. Setting the flag is refused
        ''' when the row has direct children or when AC_DocD's Without_Any_Project check reports
        ''' True. Clearing it is refused when the With_Any_Project check reports True. Returns True
        ''' after the update and False after a refusal or an exception.
        ''' </summary>
        Public Function Update_HasProject(ByVal RowID_ As Long, ByVal HasProject_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim AC_DocD_ As New AC_DocD
                '****** Step 1 : Validation
                '***************************************
                'اعتبار سنجی
                If HasProject_ Then
                    ' Direct children in the current company and year block setting the flag;
                    ' deeper descendants are not counted separately.
                    If Get_Count_SubNodes(RowID_) > 0 Then
                        Err_.ErrDesc = "حساب دارای پروژه باید در آخرین سطح حسابها باشد"
                        Exit Function
                    End If
                    ' The second check for setting the flag asks AC_DocD about entries of this
                    ' account under its Without_Any_Project test.
                    If AC_DocD_.IsExist_AC_AccountTree_ID_Without_Any_Project(RowID_) Then
                        Err_.ErrDesc = "این حساب بدون پروژه گردش داشته است" & vbCrLf & _
                                       "حساب دارای پروژه نباید بدون پروژه گردش داشته باشد"
                        Exit Function
                    End If
                End If


                'اعتبار سنجی
                If Not HasProject_ Then
                    ' Clearing the flag depends only on AC_DocD's With_Any_Project test for this
                    ' RowID.
                    If AC_DocD_.IsExist_AC_AccountTree_ID_With_Any_Project(RowID_) Then
                        Err_.ErrDesc = "این حساب با پروژه گردش داشته است" & vbCrLf & _
                                       "امکان بدون پروژه کردن حساب موجود نیست"
                        Exit Function
                    End If
                End If

                '****** Step 2 : Update
                '***************************************
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Only HasProject and the five audit columns are written; the row's code, name and
                ' paths are unchanged.
                Dim FieldsList_() As Object = {HasProject, _
                                               UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesList_() As Object = {HasProject_, _
                                               UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                ' The affected-row count is not checked, so an unknown RowID_ also returns True.
                Command_.ExecuteNonQuery()
                Return True
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                ' Same error format as the other Update_Has methods: the VB Err number, a slash,
                ' then the SqlException error code.
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasProject"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasProject"
            Finally
                Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Sets the HasExpenseCenter flag with the same unconditional checks as Update_HasProject,
        ''' using AC_DocD's ExpenseCenter variants. Setting the flag is refused for a row with
        ''' direct children or with entries reported by the Without_Any_ExpenseCenter check.
        ''' Clearing it is refused when the With_Any_ExpenseCenter check reports True. Returns True
        ''' after the update and False after a refusal or an exception.
        ''' </summary>
        Public Function Update_HasExpenseCenter(ByVal RowID_ As Long, ByVal HasExpenseCenter_ As Boolean) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim AC_DocD_ As New AC_DocD
                '****** Step 1 : Validation
                '***************************************
                'اعتبار سنجی
                If HasExpenseCenter_ Then
                    ' Direct children in the current company and year block setting the flag.
                    If Get_Count_SubNodes(RowID_) > 0 Then
                        Err_.ErrDesc = "حساب دارای مرکز هزینه باید در آخرین سطح حسابها باشد"
                        Exit Function
                    End If
                    ' Refused when AC_DocD's Without_Any_ExpenseCenter check reports entries for
                    ' this account.
                    If AC_DocD_.IsExist_AC_AccountTree_ID_Without_Any_ExpenseCenter(RowID_) Then
                        Err_.ErrDesc = "این حساب بدون مرکز هزینه گردش داشته است" & vbCrLf & _
                                       "حساب دارای مرکز هزینه نباید بدون مرکز هزینه گردش داشته باشد"
                        Exit Function
                    End If
                End If


                'اعتبار سنجی
                If Not HasExpenseCenter_ Then
                    ' Refused when AC_DocD's With_Any_ExpenseCenter check reports entries for this
                    ' account.
                    If AC_DocD_.IsExist_AC_AccountTree_ID_With_Any_ExpenseCenter(RowID_) Then
                        Err_.ErrDesc = "این حساب با مرکز هزینه گردش داشته است" & vbCrLf & _
                                       "امکان بدون مرکز هزینه کردن حساب موجود نیست"
                        Exit Function
                    End If
                End If

                '****** Step 2 : Update
                '***************************************
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                Dim UpdateServerDateTime_ = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' Only HasExpenseCenter and the audit columns are written.
                Dim FieldsList_() As Object = {HasExpenseCenter, _
                                               UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}

                Dim ValuesList_() As Object = {HasExpenseCenter_, _
                                               UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)
                ' The update's row count is discarded, so True is returned whether or not RowID_
                ' matched a row.
                Command_.ExecuteNonQuery()
                Return True
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasExpenseCenter"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_HasExpenseCenter"
            Finally
                Command_.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Rewrites FullRowCode, FullRowName and RowLevel of every row in the tree that contains
        ''' RowID_. It climbs to the top-most ancestor with Get_MostUpperRowID, loads that ancestor
        ''' and all its descendants with paths computed by
        ''' Select_AccountAndSubAccountsForUpdateFullRowCode, and updates each row on Connection_
        ''' and Transaction_. When IsUpdate_AC_Fix_RemainedType_ID_Recursively_ is True, every one
        ''' of those rows also receives AC_Fix_RemainedType_ID_, with -1 stored as NULL. The method
        ''' stops with False at the first update that affects no row.
        ''' </summary>
        Public Function Update_FullRowCode(ByVal RowID_ As Long, ByVal IsUpdate_AC_Fix_RemainedType_ID_Recursively_ As Boolean, ByVal AC_Fix_RemainedType_ID_ As Integer) As Boolean
            Dim Result_ As Boolean = False
            Dim IsError_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim MostUpperRowID_ As Long
                ' Starting from the top-most ancestor rather than from RowID_ means the whole tree
                ' is rewritten. For a new leaf under 1-01, the top-level row 1, all its other
                ' branches and the new leaf are all updated.
                MostUpperRowID_ = Get_MostUpperRowID(RowID_)
                ' The read runs on its own connection. The READ UNCOMMITTED setting in that query
                ' lets it see a row that Insert_ has just added inside the still-open transaction.
                Dim DataTable_ As DataTable = Select_AccountAndSubAccountsForUpdateFullRowCode(MostUpperRowID_)

                For I As Integer = 0 To DataTable_.Rows.Count - 1
                    Dim tmp_RowID_ As Long
                    ' -1 is the default passed to GetNumericValue for a RowID cell it cannot read
                    ' as a number.
                    tmp_RowID_ = CType(GetNumericValue(DataTable_.Rows(I)(RowID), Decimal.MinusOne), Int64)

                    Dim full_RowCode_ As String
                    ' The path text comes from the recursive query, not from the row's stored
                    ' value, so the stored columns are brought in line with the current parent
                    ' pointers.
                    full_RowCode_ = GetStringValue(DataTable_.Rows(I)(FullRowCode), "")

                    Dim full_RowName_ As String
                    full_RowName_ = GetStringValue(DataTable_.Rows(I)(FullRowName), "")

                    Dim RowLevel_ As Integer
                    ' RowLevel here is the depth counted from the top-level row as 1, which
                    ' matches the stored meaning because the query starts at the top-most
                    ' ancestor.
                    RowLevel_ = CType(GetNumericValue(DataTable_.Rows(I)(RowLevel), Decimal.MinusOne), Int32)

                    ' Base field list. The remained-type column is appended only in recursive
                    ' mode, so fields and values stay aligned by index.
                    Dim FieldsList_() As Object = {FullRowCode, FullRowName, RowLevel}

                    If IsUpdate_AC_Fix_RemainedType_ID_Recursively_ Then
                        ' ReDim Preserve grows the array by one slot and keeps the first three
                        ' entries. The same growth is applied to ValuesList_ below so both arrays
                        ' keep the same length.
                        ReDim Preserve FieldsList_(UBound(FieldsList_) + 1)
                        FieldsList_(UBound(FieldsList_)) = AC_Fix_RemainedType_ID
                    End If


                    Dim ValuesList_() As Object = {full_RowCode_, full_RowName_, RowLevel_}

                    If IsUpdate_AC_Fix_RemainedType_ID_Recursively_ Then
                        ReDim Preserve ValuesList_(UBound(ValuesList_) + 1)
                        ' CObj on both branches gives the If operator a common Object type, so
                        ' DBNull.Value and an Integer can be returned from the same expression.
                        ValuesList_(UBound(ValuesList_)) = If(AC_Fix_RemainedType_ID_ = -1, CObj(DBNull.Value), CObj(AC_Fix_RemainedType_ID_))
                    End If

                    ' The command from the previous iteration is disposed before a new one is
                    ' built. On the first pass this disposes the empty command created at the top.
                    Command_.Dispose()
                    Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                    Command_.Connection = Connection_
                    Command_.Transaction = Transaction_
                    Command_.Parameters.AddWithValue("@RowID", tmp_RowID_)
                    ' Zero affected rows, for example for a row deleted after the read, ends the
                    ' loop so the method returns False. Rows already updated in this pass stay
                    ' updated inside the transaction.
                    If Command_.ExecuteNonQuery <= 0 Then ' اجرا نشده است
                        IsError_ = True
                        Exit For
                    End If
                Next
                If IsError_ = False Then
                    Result_ = True
                End If
            Catch SqlExp As SqlException
                ' Only SqlException is caught, including one rethrown from
                ' Select_AccountAndSubAccountsForUpdateFullRowCode or Select_By_RowID. Other
                ' exceptions propagate to the caller.
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

#Region "Transfer"
        ''' <summary>
        ''' Writes only Transfer_RowID for one row. No audit fields are set and RowUpdateVersion is
        ''' not raised. Returns True when at least one row was updated.
        ''' </summary>
        Public Function Update_Transfer_RowID(ByVal RowID_ As Long, ByVal Transfer_RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                ' A single field and value pair. The builder's filter text names @RowID, which
                ' gets its value below.
                Dim FieldsList_() As Object = {Transfer_RowID}
                Dim ValuesList_() As Object = {Transfer_RowID_}

                Command_ = Build_Update_Command(TableName_, FieldsList_, ValuesList_, "(RowID = @RowID)")
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_
                Command_.Parameters.AddWithValue("@RowID", RowID_)

                If Command_.ExecuteNonQuery > 0 Then
                    Result_ = True
                End If
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_Transfer_RowID"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Update_Transfer_RowID"
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Finds a row in the current financial year whose Transfer_RowID equals the argument;
        ''' company is not part of the filter. Returns -1 when nothing matches or the query fails.
        ''' </summary>
        Public Function Get_RowID_By_Transfer_RowID(ByVal Transfer_RowID_ As Long) As Long
            Dim Result_ As Long = -1

            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                ' READ UNCOMMITTED lets this separate connection read rows written under another
                ' open transaction without waiting for its locks.
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' TOP(1) without ORDER BY means that if several rows share the value, the server
                ' picks which one is returned.
                CommandText_ &= "SELECT TOP(1) RowID " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.Transfer_RowID = @Transfer_RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@Transfer_RowID", Transfer_RowID_)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                    End With
                    ' When no row matches, ExecuteScalar returns Nothing, and the result falls
                    ' back to the -1 default passed to GetNumericValue.
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int64)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowID_By_Transfer_RowID"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowID_By_Transfer_RowID"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

#End Region

        ''' <summary>
        ''' Deletes the row with the given RowID on the shared connection and transaction. Returns
        ''' True whenever no SqlException occurs, even if no row matched. Children of the row and
        ''' AC_AccountTreePath entries are not addressed by this command.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim Command_ As New SqlCommand
            Try
                Dim FieldsList_() As Object = {RowID}
                Dim ValuesList_() As Object = {RowID_}

                ' Build_Delete_Command receives RowID as its only field and value, so the row is
                ' selected by RowID alone, across all companies and years.
                Command_ = Build_Delete_Command(TableName_, FieldsList_, ValuesList_)
                Command_.Connection = Connection_
                Command_.Transaction = Transaction_

                Command_.ExecuteNonQuery()
                Result_ = True
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Command_.Dispose()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Loads one row through Build_SelectAll_Command on its own connection. Unlike most readers
        ''' in this class, it rethrows a SqlException after recording it, so Get_AC_AccountTree_ID,
        ''' Get_MostUpperRowID and Insert_Path receive SQL failures as exceptions.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Cn_.Open()
                Cm_ = Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cm_.Connection = Cn_
                ' The row is found by RowID alone, with no company or year filter.
                Cm_.Parameters.AddWithValue("@RowID", RowID_)
                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
                ' Throw rethrows the same exception after ErrSql has recorded it, so callers up to
                ' Update_FullRowCode or Insert_Path handle it.
                Throw
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' Fill creates the result table even when no row matches, so an unknown RowID_ yields
            ' a table with zero rows.
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists top-level rows of the current company and year, optionally limited to one group
        ''' (-1 for any group) and by active state. Each row also carries Count_SubItems, a label
        ''' for the remained type, the group name and the names of the users who inserted and last
        ''' updated it. The query is wrapped as subquery Q so that Where_ and SortFileds_ can refer
        ''' to those computed columns by name.
        ''' </summary>
        Public Function Select_All_Kol(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AC_AccountGroup_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                ' All adds no condition, Active keeps IsActive=1 and None_Active keeps IsActive=0.
                ' Any other enum value also adds no condition.
                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                ' Correlated count of rows whose parent is this row, so only direct children are
                ' counted; a value of 0 marks a row without children.
                Query_ &= ",(SELECT COUNT(*) FROM AC_AccountTree AT WHERE (AT.AC_AccountTree_ID = A.RowID)) AS Count_SubItems" & vbCrLf
                ' Remained-type ids 2 and 3 each get a fixed Farsi label. Every other id, and
                ' NULL, gets the third label.
                Query_ &= ",CASE WHEN A.AC_Fix_RemainedType_ID = 2 THEN N'بدهکار'" & vbCrLf
                Query_ &= vbTab & "WHEN A.AC_Fix_RemainedType_ID = 3 THEN N'بستانکار'" & vbCrLf
                Query_ &= vbTab & "ELSE N'نامشخص'" & vbCrLf
                Query_ &= "END AS AC_Fix_RemainedType_ID_N" & vbCrLf
                Query_ &= ",AG.RowName AS AC_AccountGroup_ID_N" & vbCrLf
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                ' LEFT JOINs keep rows that have no group or whose user id has no SC_UserInfo row;
                ' the joined name columns are then NULL.
                Query_ &= "LEFT JOIN AC_AccountGroup AG ON A.AC_AccountGroup_ID = AG.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Passing -1 turns off the group filter, because the OR branch is then true for
                ' every row.
                Query_ &= "AND ((A.AC_AccountGroup_ID = @AC_AccountGroup_ID) OR (@AC_AccountGroup_ID=-1))" & vbCrLf
                ' Only rows with a NULL parent are listed; children are listed by
                ' Select_All_SubAccounts.
                Query_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is inserted as SQL text after WHERE (1=1), so it has to start with AND or
                ' OR and may use any column of Q, including the computed ones. An empty string
                ' adds nothing.
                CommandText_ &= Where_ & vbCrLf

                ' An empty or blank SortFileds_ falls back to RowCodeSort, the key GetRowCodeSort
                ' derived from RowCode.
                If SortFileds_.Trim.Length > 0 Then
                    CommandText_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    CommandText_ &= "ORDER BY RowCodeSort ASC" & vbCrLf
                End If

                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_AccountGroup_ID", AC_AccountGroup_ID_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ' A SQL error is recorded and not rethrown. If Fill produced no table, an empty
                ' DataTable is returned in its place.
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Lists top-level rows for a company and year given as arguments instead of the session
        ''' values, adding only the group code and name. There is no user name, no child count and
        ''' no ORDER BY, so the server decides the row order.
        ''' </summary>
        Public Function Select_All_Kol_2(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand
            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= ",AG.RowCode AS AC_AccountGroup_ID_C" & vbCrLf
                Query_ &= ",AG.RowName AS AC_AccountGroup_ID_N" & vbCrLf
                Query_ &= "FROM AC_AccountTree A " & vbCrLf
                ' LEFT JOIN keeps rows without a group, whose AC_AccountGroup_ID_C and
                ' AC_AccountGroup_ID_N are then NULL.
                Query_ &= "LEFT JOIN AC_AccountGroup AG ON A.AC_AccountGroup_ID = AG.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf
                Query_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as SQL text after WHERE (1=1) and can use the two group
                ' columns computed in Q.
                CommandText_ &= Where_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        ' Company and year come from the arguments here, so this overload can read
                        ' a year other than the session's current one.
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the direct children of AC_AccountTree_ID_ in a company and year given as
        ''' arguments. Only the table's own columns are returned, with no ordering. Passing -1
        ''' matches no row, because top-level rows store NULL, not -1.
        ''' </summary>
        Public Function Select_All_SubAccounts_2(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal AC_AccountTree_ID_ As Long, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand
            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Equality on the parent pointer returns one level only; grandchildren need
                ' another call with a child's RowID.
                Query_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is inserted as SQL text, so it has to begin with AND or OR.
                CommandText_ &= Where_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the direct children of AC_AccountTree_ID_ in the current company and year. Each
        ''' row carries the same child count and remained-type label as Select_All_Kol, plus the
        ''' parent's code and name from a self-join. The default order follows the stored paths.
        ''' </summary>
        Public Function Select_All_SubAccounts(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal AC_AccountTree_ID_ As Long, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select


                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                ' Children of each listed row, counted one level down; 0 means the row has no
                ' children.
                Query_ &= ",(SELECT COUNT(*) FROM AC_AccountTree AcT WHERE (AcT.AC_AccountTree_ID = A.RowID)) AS Count_SubItems" & vbCrLf
                Query_ &= ",CASE WHEN A.AC_Fix_RemainedType_ID = 2 THEN N'بدهکار'" & vbCrLf
                Query_ &= vbTab & "WHEN A.AC_Fix_RemainedType_ID = 3 THEN N'بستانکار'" & vbCrLf
                Query_ &= vbTab & "ELSE N'نامشخص'" & vbCrLf
                Query_ &= "END AS AC_Fix_RemainedType_ID_N" & vbCrLf
                Query_ &= ",AT.RowCode AS AC_AccountTree_ID_C" & vbCrLf
                Query_ &= ",AT.RowName AS AC_AccountTree_ID_N" & vbCrLf
                Query_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Query_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                ' The self-join on the parent pointer brings in the parent's RowCode and RowName
                ' as AC_AccountTree_ID_C and AC_AccountTree_ID_N.
                Query_ &= "LEFT JOIN AC_AccountTree AT ON A.AC_AccountTree_ID = AT.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Query_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is pasted after WHERE (1=1) and may use Count_SubItems and the other
                ' computed columns of Q.
                CommandText_ &= Where_ & vbCrLf

                If SortFileds_.Trim.Length > 0 Then
                    CommandText_ &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    ' The default order is the stored path and then RowCodeSort, so it follows the
                    ' tree only while FullRowCode is current, that is, while Update_FullRowCode
                    ' has been run after each code or parent change.
                    CommandText_ &= "ORDER BY FullRowCode ASC, RowCodeSort ASC" & vbCrLf
                End If

                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Searches accounts of the current company and year by one code prefix and one name
        ''' fragment. A row matches when its FullRowCode starts with FullRowCode_, with or without
        ''' dashes, or when its FullRowName contains FullRowName_ in the given, GetFarsi or
        ''' GetArabic form. Optional filters keep only rows without children and only accounts used
        ''' in AC_DocD; each of the three DocD id filters is skipped when its argument is -1.
        ''' </summary>
        Public Function ___Select_All_LastNode(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal FullRowCode_ As String, _
                                             ByVal FullRowName_ As String, _
                                             ByVal OnlyShowLastNodes_ As Boolean, _
                                             ByVal OnlyShowHasDocD_ As Boolean, _
                                             ByVal AC_AccountFloat_ID_IN_DocD_ As Long, _
                                             ByVal AC_ExpenseCenter_ID_IN_DocD_ As Long, _
                                             ByVal AC_Project_ID_IN_DocD_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Where_ As String = ""
                Where_ &= vbCrLf
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' Where_ contains only a line break, so this line adds nothing but blank space to
                ' the SQL text.
                CommandText_ &= Where_ & vbCrLf

                CommandText_ &= "SELECT A.* " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID) " & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf

                If OnlyShowLastNodes_ Then
                    ' ISNULL turns the NULL parent pointers of top-level rows into -1. Without it,
                    ' NOT IN against a list containing NULL is never true, and the filter would
                    ' return no rows at all.
                    CommandText_ &= "AND(A.RowID NOT IN (SELECT ISNULL(AT.AC_AccountTree_ID,-1) FROM AC_AccountTree AT))" & vbCrLf
                End If
                If OnlyShowHasDocD_ Then
                    ' Keeps accounts that appear on at least one AC_DocD line of the same company
                    ' and year, after the optional float, expense-center and project conditions
                    ' below.
                    CommandText_ &= "AND (A.RowID IN ( " & vbCrLf
                    CommandText_ &= "SELECT DD.AC_AccountTree_ID" & vbCrLf
                    CommandText_ &= "FROM AC_DocD DD" & vbCrLf
                    CommandText_ &= "WHERE (DD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    CommandText_ &= "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                    ' -1 means that dimension is not filtered. The matching parameter is still
                    ' added below and simply goes unreferenced.
                    If AC_AccountFloat_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_AccountFloat_ID = @AC_AccountFloat_ID_IN_DocD)" & vbCrLf
                    End If

                    If AC_ExpenseCenter_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID_IN_DocD)" & vbCrLf
                    End If

                    If AC_Project_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_Project_ID = @AC_Project_ID_IN_DocD)" & vbCrLf
                    End If
                    ' GROUP BY reduces the list to one entry per account before the IN test.
                    CommandText_ &= "GROUP BY DD.AC_AccountTree_ID" & vbCrLf
                    CommandText_ &= "))" & vbCrLf
                End If
                ' With an empty FullRowCode_ the pattern becomes just '%', which matches every
                ' non-NULL FullRowCode. The OR with the name tests then narrows nothing.
                CommandText_ &= "and  ((A.FullRowCode LIKE N'' + @FullRowCode + '%')" & vbCrLf
                ' Removing dashes lets a code typed without separators match. For example, 101
                ' matches the stored 1-01-005, which becomes 101005.
                CommandText_ &= "or   (REPLACE(A.FullRowCode,'-','') LIKE N'' + @FullRowCode + '%')" & vbCrLf

                ' The name tests are contains matches, tried with the text as given and with its
                ' GetFarsi and GetArabic forms.
                CommandText_ &= "or  ((A.FullRowName LIKE N'%' + @FullRowName + '%')" & vbCrLf
                CommandText_ &= "or  (A.FullRowName LIKE N'%' + @FullRowName_Farsi + '%')" & vbCrLf
                CommandText_ &= "or  (A.FullRowName LIKE N'%' + @FullRowName_Arabic + '%')))" & vbCrLf

                ' The active-state condition is appended after the parenthesised OR group is
                ' closed, so it applies to every match.
                CommandText_ &= IsActiveQuery_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                        .AddWithValue("@FullRowName", FullRowName_)
                        .AddWithValue("@FullRowName_Farsi", GetFarsi(FullRowName_))
                        .AddWithValue("@FullRowName_Arabic", GetArabic(FullRowName_))
                        .AddWithValue("@AC_AccountFloat_ID_IN_DocD", AC_AccountFloat_ID_IN_DocD_)
                        .AddWithValue("@AC_ExpenseCenter_ID_IN_DocD", AC_ExpenseCenter_ID_IN_DocD_)
                        .AddWithValue("@AC_Project_ID_IN_DocD", AC_Project_ID_IN_DocD_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Word-based account search in the current company and year. The search text is trimmed,
        ''' its repeated blanks are reduced with GetRemoveExtraBlank, and it is split on spaces; a
        ''' row must match every word. The leaf-only and DocD filters work as in
        ''' ___Select_All_LastNode, and each word is also compared with RowDesc.
        ''' </summary>
        Public Function Select_All_LastNode(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal SearchValue_ As String, _
                                             ByVal OnlyShowLastNodes_ As Boolean, _
                                             ByVal OnlyShowHasDocD_ As Boolean, _
                                             ByVal AC_AccountFloat_ID_IN_DocD_ As Long, _
                                             ByVal AC_ExpenseCenter_ID_IN_DocD_ As Long, _
                                             ByVal AC_Project_ID_IN_DocD_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                SearchValue_ = SearchValue_.Trim
                SearchValue_ = GetRemoveExtraBlank(SearchValue_)

                ' For an empty search, Split returns one empty element. One set of parameters is
                ' therefore still added below, although no word condition is written.
                Dim QueryArray_ = Split(SearchValue_, " ")
                Dim I_ As Integer


                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Where_ As String = ""
                Where_ &= vbCrLf
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= Where_ & vbCrLf

                CommandText_ &= "SELECT A.* " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID) " & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf

                If OnlyShowLastNodes_ Then
                    ' As in the older search, ISNULL keeps the NULL parents of top-level rows from
                    ' making NOT IN false for every row.
                    CommandText_ &= "AND(A.RowID NOT IN (SELECT ISNULL(AT.AC_AccountTree_ID,-1) FROM AC_AccountTree AT))" & vbCrLf
                End If
                If OnlyShowHasDocD_ Then
                    CommandText_ &= "AND (A.RowID IN ( " & vbCrLf
                    CommandText_ &= "SELECT DD.AC_AccountTree_ID" & vbCrLf
                    CommandText_ &= "FROM AC_DocD DD" & vbCrLf
                    CommandText_ &= "WHERE (DD.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                    CommandText_ &= "AND (DD.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                    ' -1 skips the float condition; the same applies to expense center and project
                    ' below.
                    If AC_AccountFloat_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_AccountFloat_ID = @AC_AccountFloat_ID_IN_DocD)" & vbCrLf
                    End If

                    If AC_ExpenseCenter_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_ExpenseCenter_ID = @AC_ExpenseCenter_ID_IN_DocD)" & vbCrLf
                    End If

                    If AC_Project_ID_IN_DocD_ <> -1 Then
                        CommandText_ &= "AND (DD.AC_Project_ID = @AC_Project_ID_IN_DocD)" & vbCrLf
                    End If
                    CommandText_ &= "GROUP BY DD.AC_AccountTree_ID" & vbCrLf
                    CommandText_ &= "))" & vbCrLf
                End If

                ' The active-state condition is added before the word groups; all of them are
                ' joined with AND.
                CommandText_ &= IsActiveQuery_ & vbCrLf


                ' Each word adds its own AND group, so every extra word narrows the result. For
                ' the search cash 10, a row needs cash and 10 to match, each in at least one of
                ' the six ways, for example cash inside FullRowName and 10 as a code prefix.
                If SearchValue_.Trim.Length > 0 Then
                    For I_ = LBound(QueryArray_) To UBound(QueryArray_)
                        Dim Query_ As String = QueryArray_(I_)
                        CommandText_ &= "AND ( " & vbCrLf
                        ' Parameter names carry the word's index, such as @SearchValue0 or
                        ' @SearchValue_Farsi1, so they line up with the names added in the
                        ' parameter loop below.
                        CommandText_ &= "(A.FullRowCode LIKE N'' + @SearchValue" & I_.ToString & " + '%')" & vbCrLf
                        ' The dashless comparison lets 101 match the stored code 1-01-005, as in
                        ' the older search.
                        CommandText_ &= "OR (REPLACE(A.FullRowCode,'-','') LIKE N'' + @SearchValue" & I_.ToString & " + '%')" & vbCrLf
                        CommandText_ &= "OR (A.FullRowName LIKE N'%' + @SearchValue" & I_.ToString & " + '%')" & vbCrLf
                        CommandText_ &= "OR (A.FullRowName LIKE N'%' + @SearchValue_Farsi" & I_.ToString & " + '%')" & vbCrLf
                        CommandText_ &= "OR (A.FullRowName LIKE N'%' + @SearchValue_Arabic" & I_.ToString & " + '%')" & vbCrLf
                        ' Only the word as given is compared with RowDesc; its GetFarsi and
                        ' GetArabic forms are not.
                        CommandText_ &= "OR (A.RowDesc LIKE N'%' + @SearchValue" & I_.ToString & " + '%')" & vbCrLf
                        CommandText_ &= ") " & vbCrLf
                    Next
                End If
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_AccountFloat_ID_IN_DocD", AC_AccountFloat_ID_IN_DocD_)
                        .AddWithValue("@AC_ExpenseCenter_ID_IN_DocD", AC_ExpenseCenter_ID_IN_DocD_)
                        .AddWithValue("@AC_Project_ID_IN_DocD", AC_Project_ID_IN_DocD_)

                        ' Uses the same index range as the condition loop, so every parameter name
                        ' written into the SQL gets a value.
                        For I_ = LBound(QueryArray_) To UBound(QueryArray_)
                            .AddWithValue("@SearchValue" & I_.ToString, QueryArray_(I_))
                            .AddWithValue("@SearchValue_Farsi" & I_.ToString, GetFarsi(QueryArray_(I_)))
                            .AddWithValue("@SearchValue_Arabic" & I_.ToString, GetArabic(QueryArray_(I_)))
                        Next
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns every row of AC_AccountTree across all companies and financial years, with no
        ''' filter and no ordering.
        ''' </summary>
        Public Function Select_All_ForEncryption() As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try


                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                Query_ &= "WHERE (1=1)" & vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                End With

                Da_.SelectCommand = Cm_
                ' A SQL error is recorded through ErrSql and an empty DataTable is returned
                ' instead of throwing.
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns rows of the current financial year for all companies, optionally limited to one
        ''' RowLevel (-1 for all levels). Where_ is then applied and the result is ordered by the
        ''' stored FullRowCode.
        ''' </summary>
        Public Function Select_All_For_UserInfoRestrictedAccountTree(ByVal Where_ As String, ByVal RowLevel_ As Integer) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try


                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                Query_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf

                ' @RowLevel is always added below but is referenced only when this condition is
                ' written.
                If RowLevel_ <> -1 Then
                    Query_ &= "AND (A.RowLevel = @RowLevel)" & vbCrLf
                End If

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as SQL text after WHERE (1=1), so it has to begin with AND or
                ' OR.
                CommandText_ &= Where_ & vbCrLf
                CommandText_ &= "ORDER BY FullRowCode ASC" & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@RowLevel", RowLevel_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Works like Select_All_For_UserInfoRestrictedAccountTree with an extra search over
        ''' FullRowName and FullRowCode. A blank SearchValue_ adds no search condition. The rows are
        ''' ordered by the stored FullRowCode.
        ''' </summary>
        Public Function Select_All_For_FinancialStatementsD_AccountTree(ByVal Where_ As String, ByVal RowLevel_ As Integer, ByVal SearchValue_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim Query_ As String = ""

                Query_ &= "SELECT A.*" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                Query_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf

                If RowLevel_ <> -1 Then
                    Query_ &= "AND (A.RowLevel = @RowLevel)" & vbCrLf
                End If

                If SearchValue_.Trim.Length > 0 Then
                    ' Here the code test is a contains match, with % on both sides, unlike the
                    ' prefix matches of the LastNode searches. The value is used exactly as
                    ' passed, without GetFarsi or GetArabic forms.
                    Query_ &= "AND ((A.FullRowName LIKE N'%' + @SearchValue + '%') OR (A.FullRowCode LIKE N'%' + @SearchValue + '%'))" & vbCrLf
                End If

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= "WHERE (1=1) " & vbCrLf
                CommandText_ &= Where_ & vbCrLf
                CommandText_ &= "ORDER BY FullRowCode ASC" & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@RowLevel", RowLevel_)
                        ' @SearchValue is added even when the condition above was not written; the
                        ' query then does not reference it.
                        .AddWithValue("@SearchValue", SearchValue_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Returns accounts of the current company and year at exactly RowLevel_ whose FullRowCode
        ''' starts with FullRowCode_, or whose FullRowName contains FullRowName_ in its given,
        ''' GetFarsi or GetArabic form. Unlike ___Select_All_LastNode, there is no dashless code
        ''' test.
        ''' </summary>
        Public Function Select_By_RowLevel(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal FullRowCode_ As String, _
                                             ByVal FullRowName_ As String, _
                                             ByVal RowLevel_ As Integer) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Where_ As String = ""
                Where_ &= vbCrLf
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= Where_ & vbCrLf

                CommandText_ &= "SELECT A.* " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID) " & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID) " & vbCrLf
                ' RowLevel is compared with the stored column, which Update_FullRowCode keeps in
                ' step with the tree.
                CommandText_ &= "AND (A.RowLevel = @RowLevel) " & vbCrLf

                ' An empty FullRowCode_ makes the prefix pattern match every non-NULL path, so the
                ' level and active filters alone decide the result.
                CommandText_ &= "and  ((A.FullRowCode LIKE N'' + @FullRowCode + '%')" & vbCrLf

                CommandText_ &= "or  ((A.FullRowName LIKE N'%' + @FullRowName + '%')" & vbCrLf
                CommandText_ &= "or  (A.FullRowName LIKE N'%' + @FullRowName_Farsi + '%')" & vbCrLf
                CommandText_ &= "or  (A.FullRowName LIKE N'%' + @FullRowName_Arabic + '%')))" & vbCrLf

                CommandText_ &= IsActiveQuery_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                        .AddWithValue("@FullRowName", FullRowName_)
                        .AddWithValue("@FullRowName_Farsi", GetFarsi(FullRowName_))
                        .AddWithValue("@FullRowName_Arabic", GetArabic(FullRowName_))
                        .AddWithValue("@RowLevel", RowLevel_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Finds rows whose path, computed on the fly rather than read from the stored FullRowCode,
        ''' equals FullRowCode_ exactly. A recursive CTE starts from the top-level rows of the
        ''' current company and year at AccountLevel 1 and adds each child with its parent's path, a
        ''' dash and its own code. With codes 1, 01 and 005 down one branch, it yields 1, 1-01 and
        ''' 1-01-005 at levels 1 to 3.
        ''' </summary>
        Public Function ___Select_All_LastNode_ExactlySame_FullRowCode(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal FullRowCode_ As String, _
                                             ByVal OnlyShowLastNodes_ As Boolean) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (CTE.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (CTE.IsActive=0)"
                End Select

                Dim Where_ As String = ""

                Where_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_AccountTree_ID,IsActive, AccountLevel)" & vbCrLf
                Where_ &= "AS " & vbCrLf
                Where_ &= "(" & vbCrLf
                Where_ &= "SELECT AT.RowID " & vbCrLf
                ' The anchor casts to NVARCHAR(4000) because SQL Server requires the anchor and
                ' recursive parts of a CTE to produce the same column types, and the concatenated
                ' path is longer than a single code.
                Where_ &= ",CAST(AT.RowCode AS NVARCHAR(4000)) " & vbCrLf
                Where_ &= ",CAST(AT.RowName AS NVARCHAR(4000)) " & vbCrLf
                Where_ &= ", AT.AC_AccountTree_ID " & vbCrLf
                Where_ &= ", AT.IsActive" & vbCrLf
                Where_ &= ", 1 AS AccountLevel" & vbCrLf
                Where_ &= "FROM dbo.AC_AccountTree AT" & vbCrLf
                Where_ &= "WHERE (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Where_ &= "AND (AT.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Only top-level rows seed the recursion, so AccountLevel counts depth from 1 at
                ' the root.
                Where_ &= "AND (AT.AC_AccountTree_ID IS NULL)" & vbCrLf
                Where_ &= "UNION ALL" & vbCrLf
                Where_ &= "SELECT AT.RowID " & vbCrLf
                Where_ &= ", CTE.FullRowCode + '-' + AT.RowCode " & vbCrLf
                Where_ &= ", CTE.FullRowName + '-' +  AT.RowName " & vbCrLf
                Where_ &= ",AT.AC_AccountTree_ID" & vbCrLf
                Where_ &= ", AT.IsActive" & vbCrLf
                Where_ &= ", CTE.AccountLevel + 1" & vbCrLf
                Where_ &= "FROM CTE " & vbCrLf
                ' Each recursion step joins the rows whose parent is a row already in the CTE,
                ' descending one level at a time.
                Where_ &= "INNER JOIN dbo.AC_AccountTree AT ON  CTE.RowID = AT.AC_AccountTree_ID" & vbCrLf
                Where_ &= ")" & vbCrLf
                Where_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' The leading semicolon makes sure the statement before WITH is terminated, which
                ' T-SQL requires ahead of a common table expression.
                CommandText_ &= ";" & Where_ & vbCrLf

                CommandText_ &= "SELECT CTE.* " & vbCrLf
                CommandText_ &= "FROM CTE" & vbCrLf

                CommandText_ &= "WHERE (1=1) " & vbCrLf

                If OnlyShowLastNodes_ Then
                    ' A row is kept when no CTE row names it as parent. ISNULL keeps the NULL
                    ' parents of top-level rows out of the NOT IN list.
                    CommandText_ &= "AND(CTE.RowID NOT IN (SELECT ISNULL(A.AC_AccountTree_ID,-1) FROM CTE A))" & vbCrLf
                End If

                ' Exact comparison, dashes included: 1-01 does not match 1-01-005.
                CommandText_ &= "AND  (CTE.FullRowCode = @FullRowCode)" & vbCrLf

                CommandText_ &= vbCrLf
                CommandText_ &= vbCrLf
                CommandText_ &= vbCrLf

                ' The active filter uses the CTE alias because this query reads from CTE, not from
                ' the table alias A.
                CommandText_ &= IsActiveQuery_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Returns the same columns as the CTE-based method above, with the stored RowLevel renamed
        ''' to AccountLevel, but compares the stored FullRowCode. It gives the same rows only while
        ''' Update_FullRowCode has kept the stored paths current.
        ''' </summary>
        Public Function Select_All_LastNode_ExactlySame_FullRowCode(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal FullRowCode_ As String, _
                                             ByVal OnlyShowLastNodes_ As Boolean) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (A.IsActive=0)"
                End Select

                Dim Query_ As String = ""

                Query_ &= "SELECT " & vbCrLf
                Query_ &= "A.RowID " & vbCrLf
                Query_ &= ",A.FullRowCode " & vbCrLf
                Query_ &= ",A.FullRowName " & vbCrLf
                Query_ &= ",A.AC_AccountTree_ID" & vbCrLf
                Query_ &= ",A.IsActive" & vbCrLf
                ' The alias keeps the column name the CTE-based method returns, so callers can
                ' read either result the same way.
                Query_ &= ",A.RowLevel AS AccountLevel" & vbCrLf
                Query_ &= "FROM AC_AccountTree A" & vbCrLf
                Query_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf

                If OnlyShowLastNodes_ Then
                    ' GROUP BY makes the parent list distinct before NOT IN, and ISNULL again
                    ' keeps NULL parents from emptying the result.
                    Query_ &= "AND (A.RowID NOT IN(SELECT ISNULL(AT.AC_AccountTree_ID,-1) FROM AC_AccountTree AT GROUP BY AT.AC_AccountTree_ID))" & vbCrLf
                End If
                Query_ &= "AND (A.FullRowCode = @FullRowCode)" & vbCrLf
                Query_ &= IsActiveQuery_ & vbCrLf
                Query_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT * FROM " & vbCrLf
                CommandText_ &= "(" & Query_ & ")Q" & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function
        ''' <summary>
        ''' Finds rows that have a given RowCode of their own at a given depth. The depth is
        ''' computed by the same recursive CTE over the current company and year as above, starting
        ''' at 1 for top-level rows. The CTE carries each row's own RowCode as an extra column so
        ''' the outer query can compare it together with AccountLevel.
        ''' </summary>
        Public Function Select_By_RowCode_And_AccountLevel(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                             ByVal RowCode_ As String, _
                                             ByVal AccountLevel_ As ERP_Common.Enums.AC_AccountLevel) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try

                Dim IsActiveQuery_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveQuery_ = ""
                    Case ERP_Common.Enums.IsActive.Active
                        IsActiveQuery_ = "and (CTE.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.None_Active
                        IsActiveQuery_ = "and (CTE.IsActive=0)"
                End Select


                Dim Where_ As String = ""

                Where_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_AccountTree_ID,IsActive, AccountLevel,RowCode)" & vbCrLf
                Where_ &= "AS " & vbCrLf
                Where_ &= "(" & vbCrLf
                Where_ &= "SELECT AT.RowID " & vbCrLf
                Where_ &= ",CAST(AT.RowCode AS NVARCHAR(4000)) " & vbCrLf
                Where_ &= ",CAST(AT.RowName AS NVARCHAR(4000)) " & vbCrLf
                Where_ &= ", AT.AC_AccountTree_ID " & vbCrLf
                Where_ &= ", AT.IsActive" & vbCrLf
                Where_ &= ", 1 AS AccountLevel" & vbCrLf
                ' The row's own code is carried in addition to the path, so the outer test
                ' compares one segment only, such as 01, rather than the whole 1-01.
                Where_ &= ", AT.RowCode AS RowCode" & vbCrLf
                Where_ &= "FROM dbo.AC_AccountTree AT" & vbCrLf
                Where_ &= "WHERE (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Where_ &= "AND (AT.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Where_ &= "AND (AT.AC_AccountTree_ID IS NULL)" & vbCrLf
                Where_ &= "UNION ALL" & vbCrLf
                Where_ &= "SELECT AT.RowID " & vbCrLf
                Where_ &= ", CTE.FullRowCode + '-' + AT.RowCode " & vbCrLf
                Where_ &= ", CTE.FullRowName + '-' +  AT.RowName " & vbCrLf
                Where_ &= ",AT.AC_AccountTree_ID" & vbCrLf
                Where_ &= ", AT.IsActive" & vbCrLf
                Where_ &= ", CTE.AccountLevel + 1" & vbCrLf
                Where_ &= ", AT.RowCode AS RowCode" & vbCrLf
                Where_ &= "FROM CTE " & vbCrLf
                Where_ &= "INNER JOIN dbo.AC_AccountTree AT ON  CTE.RowID = AT.AC_AccountTree_ID" & vbCrLf
                Where_ &= ")" & vbCrLf
                Where_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= ";" & Where_ & vbCrLf

                CommandText_ &= "SELECT CTE.* " & vbCrLf
                CommandText_ &= "FROM CTE" & vbCrLf

                CommandText_ &= "WHERE (1=1) " & vbCrLf
                ' RowCode matching here is exact, without the GetFarsi or GetArabic forms that the
                ' uniqueness checks use.
                CommandText_ &= "AND  (CTE.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "AND  (CTE.AccountLevel = @AccountLevel)" & vbCrLf
                CommandText_ &= vbCrLf
                CommandText_ &= vbCrLf
                CommandText_ &= IsActiveQuery_ & vbCrLf

                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@RowCode", RowCode_)
                        ' The enum value is passed as the parameter. It is compared with the depth
                        ' counted from 1, so the enum's values have to follow that count.
                        .AddWithValue("@AccountLevel", AccountLevel_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function


        ''' <summary>
        ''' Builds one row's path by walking up instead of down. The anchor is RowID_ at level 1,
        ''' and each recursive step joins the current parent and puts its code and name in front.
        ''' The last step reaches the top-level row and holds the longest path and the highest
        ''' level, which ORDER BY RowLevel DESC with TOP(1) selects. For row 005 under 01 under 1,
        ''' the CTE holds 005 at 1, 01-005 at 2 and 1-01-005 at 3, so the result is 1-01-005 with
        ''' RowLevel 3, the row's depth.
        ''' </summary>
        Public Function Get_FullPathInfo(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try


                Dim Query_ As String = ""

                Query_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_AccountTree_ID, RowLevel)" & vbCrLf
                Query_ &= "AS " & vbCrLf
                Query_ &= "(" & vbCrLf
                Query_ &= "SELECT A.RowID" & vbCrLf
                Query_ &= ",CAST(A.RowCode AS NVARCHAR(4000)) " & vbCrLf
                Query_ &= ",CAST(A.RowName AS NVARCHAR(4000)) " & vbCrLf
                Query_ &= ",A.AC_AccountTree_ID" & vbCrLf
                Query_ &= ", 1 as RowLevel" & vbCrLf
                Query_ &= "FROM dbo.AC_AccountTree A" & vbCrLf
                ' The anchor is the single requested row; company and year are not needed because
                ' RowID identifies it.
                Query_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                Query_ &= "UNION ALL" & vbCrLf
                Query_ &= "SELECT A.RowID" & vbCrLf
                ' The parent's code goes first, followed by the path built so far, so the path
                ' keeps top-to-bottom order while the query climbs upward.
                Query_ &= ",A.RowCode + '-' + CTE.FullRowCode" & vbCrLf
                Query_ &= ",A.RowName + '-' + CTE.FullRowName " & vbCrLf
                Query_ &= ",A.AC_AccountTree_ID" & vbCrLf
                Query_ &= ",CTE.RowLevel + 1" & vbCrLf
                Query_ &= "FROM CTE " & vbCrLf
                ' Joins on the parent pointer of the previous step. The recursion ends at the row
                ' whose parent is NULL, because no row matches that join.
                Query_ &= "INNER JOIN AC_AccountTree A ON CTE.AC_AccountTree_ID = A.RowID" & vbCrLf
                Query_ &= ")" & vbCrLf
                Query_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= ";" & Query_ & vbCrLf
                CommandText_ &= "SELECT TOP(1) " & vbCrLf
                CommandText_ &= "CTE.FullRowCode,CTE.FullRowName,CTE.RowLevel" & vbCrLf
                ' The highest level belongs to the top-level row's step, which is the only step
                ' holding the complete path.
                CommandText_ &= "FROM CTE ORDER BY CTE.RowLevel DESC " & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Returns the distinct AccountLevel values from AC_AccountTree_View for rows of the
        ''' current company and year, in ascending order. The view is joined back to the table by
        ''' RowID only so that the company and year filter can be applied.
        ''' </summary>
        Public Function Get_AccountLevel() As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try


                Dim Query_ As String = ""

                Query_ &= "SELECT A.AccountLevel" & vbCrLf
                Query_ &= "FROM AC_AccountTree_View A" & vbCrLf
                Query_ &= "INNER JOIN AC_AccountTree AT ON A.RowID = AT.RowID" & vbCrLf
                Query_ &= "WHERE (AT.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                Query_ &= "AND (AT.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' GROUP BY returns each level once, no matter how many rows share it.
                Query_ &= "GROUP BY A.AccountLevel" & vbCrLf
                Query_ &= "ORDER BY A.AccountLevel ASC" & vbCrLf
                Query_ &= vbCrLf

                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= Query_ & vbCrLf
                CommandText_ &= vbCrLf

                Cn_.Open()
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Looks up a row by its own code and name under one parent, or among top-level rows when
        ''' AC_AccountTree_ID_ is -1. Code and name each match in the given, GetFarsi or GetArabic
        ''' form. Returns the first RowID that ExecuteScalar reads, or -1 when none matches or the
        ''' query fails.
        ''' </summary>
        Public Function Get_RowID(ByVal RowCode_ As String, ByVal RowName_ As String, ByVal AC_AccountTree_ID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT RowID " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Each value is compared in three forms, so text typed with either character
                ' variant finds the stored row.
                CommandText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                CommandText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                ' -1 cannot be matched with =, because top-level rows store NULL, so that case
                ' uses IS NULL. @AC_AccountTree_ID is still added below and goes unreferenced.
                If AC_AccountTree_ID_ = -1 Then
                    CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                Else
                    CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                End If
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With

                    ' With several matches, ExecuteScalar returns the first column of whichever
                    ' row the server returns first.
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int64)
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns True when no other row (RowID other than RowID_) under the same parent in the
        ''' current company and year has this code in any of its three forms. For a row that is not
        ''' saved yet, pass a RowID_ that no row has, so that every sibling is compared. A failed
        ''' query leaves False, which callers read as not unique.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                ' Excluding RowID_ lets an edited row keep its own code without counting as a
                ' duplicate of itself.
                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                ' Equality never matches a NULL parent, so codes of top-level rows are checked by
                ' IsUnique_RowCode_Kol instead.
                CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                        .AddWithValue("@RowID", RowID_)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With

                    Dim TempResult_ As Long
                    ' COUNT(*) always returns a number; Decimal.Zero is only the default handed to
                    ' GetNumericValue.
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Name counterpart of IsUnique_RowCode: True when no other sibling under the same parent,
        ''' in the current company and year, has this name in its given, GetFarsi or GetArabic form.
        ''' Returns False on a SQL error.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal AC_AccountTree_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                ' As in the code check, this sibling test only covers rows with a non-NULL parent;
                ' top-level names go through IsUnique_RowName_Kol.
                CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                        .AddWithValue("@RowID", RowID_)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Code uniqueness among top-level rows (NULL parent) of the current company and year,
        ''' excluding RowID_. Returns True when the count is 0, and False when the count is positive
        ''' or the query fails.
        ''' </summary>
        Public Function IsUnique_RowCode_Kol(ByVal RowCode_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                ' IS NULL restricts the comparison to top-level rows, the set the sibling
                ' overloads cannot reach with equality.
                CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                        .AddWithValue("@RowID", RowID_)

                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Name uniqueness among top-level rows of the current company and year, excluding RowID_,
        ''' using the three name forms. Returns False on failure.
        ''' </summary>
        Public Function IsUnique_RowName_Kol(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                        .AddWithValue("@RowID", RowID_)

                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Same sibling code check as IsUnique_RowCode, but the company and year come from the
        ''' arguments rather than the session globals.
        ''' </summary>
        Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal AC_AccountTree_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        ' These two values replace CurrentFinancialYearInfo_ and
                        ' CurrentCompanyInfo_ as the scope of the count.
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                        .AddWithValue("@RowID", RowID_)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Same sibling name check as IsUnique_RowName, with company and year taken from the
        ''' arguments.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal AC_AccountTree_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                        .AddWithValue("@RowID", RowID_)
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Top-level code uniqueness like IsUnique_RowCode_Kol, with company and year taken from
        ''' the arguments; note that RowID_ comes last in this overload's parameter list.
        ''' </summary>
        Public Function IsUnique_RowCode_Kol(ByVal RowCode_ As String, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowCode = @RowCode)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowCode = @RowCode_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)

                        .AddWithValue("@RowCode", RowCode_)
                        .AddWithValue("@RowCode_Farsi", GetFarsi(RowCode_))
                        .AddWithValue("@RowCode_Arabic", GetArabic(RowCode_))

                        .AddWithValue("@RowID", RowID_)

                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Top-level name uniqueness like IsUnique_RowName_Kol, with company and year taken from
        ''' the arguments and RowID_ as the last parameter.
        ''' </summary>
        Public Function IsUnique_RowName_Kol(ByVal RowName_ As String, ByVal GN_Company_ID_ As Integer, ByVal AC_FinancialYear_ID_ As Integer, ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf

                CommandText_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", AC_FinancialYear_ID_)
                        .AddWithValue("@GN_Company_ID", GN_Company_ID_)

                        .AddWithValue("@RowName", RowName_)
                        .AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                        .AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                        .AddWithValue("@RowID", RowID_)

                    End With

                    Dim TempResult_ As Long
                    TempResult_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64)
                    If TempResult_ = 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                ErrSql(GetFarsiException(SqlExp))
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns RowID_ and all of its descendants, with the path, name path and depth computed
        ''' from the parent pointers. The anchor is RowID_ at level 1 with its own code and name,
        ''' and each recursive step appends a child's code and name after a dash. Depths are
        ''' relative to RowID_, so they match the stored meaning of RowLevel only when RowID_ is a
        ''' top-level row, which is how Update_FullRowCode calls this method.
        ''' </summary>
        Public Function Select_AccountAndSubAccountsForUpdateFullRowCode(ByVal RowID_ As Long) As DataTable
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(CnString)
            Dim Cm_ As New SqlCommand

            Try
                Dim CommandText_ As String = ""

                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf

                ' The SET statement text already ends in a semicolon, which is why WITH can follow
                ' it directly here.
                CommandText_ &= "WITH CTE (RowID , FullRowCode , FullRowName ,AC_AccountTree_ID,IsActive, RowLevel)" & vbCrLf
                CommandText_ &= "AS" & vbCrLf
                CommandText_ &= "(" & vbCrLf
                CommandText_ &= "SELECT AT.RowID " & vbCrLf
                ' The cast makes the anchor's path column wide enough and of the same type as the
                ' concatenated paths the recursive part produces.
                CommandText_ &= ",CAST(AT.RowCode AS NVARCHAR(4000)) " & vbCrLf
                CommandText_ &= ",CAST(AT.RowName AS NVARCHAR(4000)) " & vbCrLf
                CommandText_ &= ", AT.AC_AccountTree_ID " & vbCrLf
                CommandText_ &= ", AT.IsActive" & vbCrLf
                CommandText_ &= ", 1 AS RowLevel" & vbCrLf
                CommandText_ &= "FROM dbo.AC_AccountTree AT" & vbCrLf
                ' No company or year filter is applied: the starting RowID and the parent pointers
                ' alone decide which rows are returned.
                CommandText_ &= "WHERE AT.RowID = @RowID" & vbCrLf
                CommandText_ &= "UNION ALL" & vbCrLf
                CommandText_ &= "SELECT AT.RowID " & vbCrLf
                CommandText_ &= ", CTE.FullRowCode + '-' + AT.RowCode " & vbCrLf
                CommandText_ &= ", CTE.FullRowName + '-' +  AT.RowName " & vbCrLf
                CommandText_ &= ",AT.AC_AccountTree_ID" & vbCrLf
                CommandText_ &= ", AT.IsActive" & vbCrLf
                CommandText_ &= ", CTE.RowLevel + 1" & vbCrLf
                CommandText_ &= "FROM CTE " & vbCrLf
                CommandText_ &= "INNER JOIN dbo.AC_AccountTree AT ON  CTE.RowID = AT.AC_AccountTree_ID" & vbCrLf
                CommandText_ &= ")" & vbCrLf

                CommandText_ &= "SELECT CTE.* " & vbCrLf
                CommandText_ &= "FROM CTE" & vbCrLf
                CommandText_ &= vbCrLf

                ' The connection is never opened explicitly; SqlDataAdapter.Fill opens a closed
                ' connection itself and closes it again when it is done.
                With Cm_
                    .Connection = Cn_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                End With

                Da_.SelectCommand = Cm_
                Da_.Fill(Ds_)
            Catch SqlExp As SqlException
                ' SQL errors are rethrown without being recorded, so Update_FullRowCode's own
                ' catch records them.
                Throw
            Finally
                Cm_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
            Return Ds_.Tables(0)
        End Function

        ''' <summary>
        ''' Climbs the parent pointers one query at a time through Get_AC_AccountTree_ID until it
        ''' reaches a row with no parent, and returns the last RowID reached. For row 40 whose
        ''' parent is 12, whose parent is the top-level row 3, it reads 12, then 3, then -1, and
        ''' returns 3. A top-level row returns itself. The loop ends only when a row with no parent,
        ''' or no row at all, is reached.
        ''' </summary>
        Public Function Get_MostUpperRowID(ByVal RowID_ As Long) As Long
            Dim Result_ As Long
            Result_ = RowID_
            Dim AC_AccountTree_ID_ As Long
            AC_AccountTree_ID_ = Get_AC_AccountTree_ID(RowID_)
            ' A row with no parent is its own top-most ancestor.
            If AC_AccountTree_ID_ = -1 Then Return Result_
            Result_ = AC_AccountTree_ID_
            Do While Not AC_AccountTree_ID_ = -1
                AC_AccountTree_ID_ = Get_AC_AccountTree_ID(AC_AccountTree_ID_)
                ' Result_ moves only when a parent was found, so it still holds the last real
                ' RowID when the -1 that ends the loop comes back.
                If Not AC_AccountTree_ID_ = -1 Then
                    Result_ = AC_AccountTree_ID_
                End If
            Loop
            Return Result_
        End Function

        ''' <summary>
        ''' Returns a row's parent RowID, read through Select_By_RowID. Returns -1 for a top-level
        ''' row, for an unknown RowID_, or when the cell falls back to the -1 default given to
        ''' GetNumericValue. A SQL error is rethrown by Select_By_RowID, not caught here.
        ''' </summary>
        Public Function Get_AC_AccountTree_ID(ByVal RowID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim DataTable_ As DataTable = Select_By_RowID(RowID_)
            If DataTable_.Rows.Count > 0 Then
                Dim TempResult_ As Long = CType(GetNumericValue(DataTable_.Rows(0)(AC_AccountTree_ID), Decimal.MinusOne), Int64)
                If Not TempResult_ = -1 Then Result_ = TempResult_
            End If
            Return Result_
        End Function

        ''' <summary>
        ''' Records a row's ancestor chain through AC_AccountTreePath on the same connection and
        ''' transaction. It first writes an entry pairing the row with itself at its own level, then
        ''' one entry per ancestor while climbing one Select_By_RowID at a time, each with that
        ''' ancestor's RowLevel. For row 40 at level 3 under 12 (level 2) under 3 (level 1), it
        ''' inserts (40, 3, 40), (40, 2, 12) and (40, 1, 3). The levels are read from the stored
        ''' RowLevel, so Update_FullRowCode has to run first.
        ''' </summary>
        Private Function Insert_Path(ByVal AC_AccountTree_ID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Try
                Dim AC_AccountTreePath_ As New AC_AccountTreePath(Transaction_, Connection_)
                Dim Parent_AC_AccountTree_ID_ As Long = -1
                Dim Level_ As Integer = -1

                Dim DataTable_ As DataTable = Select_By_RowID(AC_AccountTree_ID_)
                If DataTable_.Rows.Count > 0 Then
                    ' The parent pointer and the stored level are read from the new row itself; a
                    ' NULL parent gives -1, and the loop below then writes nothing.
                    Parent_AC_AccountTree_ID_ = CType(GetNumericValue(DataTable_.Rows(0)(AC_AccountTree_ID), Decimal.MinusOne), Int64)
                    Level_ = CType(GetNumericValue(DataTable_.Rows(0)(RowLevel), Decimal.MinusOne), Int32)
                End If

                ' Each entry gets a fresh identifier from Get_UniqueIdentifier.
                Dim UniqueIdentifierValue_ As String = Get_UniqueIdentifier.ToString
                ' The first entry uses the row's own RowID in the ancestor position. A refusal
                ' from AC_AccountTreePath returns False immediately.
                If AC_AccountTreePath_.Insert_( _
                 AC_AccountTree_ID_, _
                 Level_, _
                 AC_AccountTree_ID_, UniqueIdentifierValue_) = False Then Exit Function

                ' Parent_AC_AccountTree_ID_ becomes -1 once the top-level row has been read,
                ' because its NULL parent falls back to -1, and that ends the loop.
                Do While Parent_AC_AccountTree_ID_ > -1
                    DataTable_ = Nothing
                    DataTable_ = Select_By_RowID(Parent_AC_AccountTree_ID_) 'چون شاید این اجرا اولین اجرای این جدول نباشد
                    Dim AC_AccountTree_ParentID_ As Long = -1
                    If DataTable_.Rows.Count > 0 Then
                        ' AC_AccountTree_ParentID_ is the ancestor being recorded in this round,
                        ' while Parent_AC_AccountTree_ID_ moves on to that ancestor's parent for
                        ' the next round.
                        AC_AccountTree_ParentID_ = CType(GetNumericValue(DataTable_.Rows(0)(RowID), Decimal.MinusOne), Int64)
                        Parent_AC_AccountTree_ID_ = CType(GetNumericValue(DataTable_.Rows(0)(AC_AccountTree_ID), Decimal.MinusOne), Int64)
                        Level_ = CType(GetNumericValue(DataTable_.Rows(0)(RowLevel), Decimal.MinusOne), Int32)
                    End If
                    UniqueIdentifierValue_ = Get_UniqueIdentifier.ToString
                    ' Every entry names the original row first, so all entries of one chain share
                    ' it, each paired with a different ancestor and that ancestor's level.
                    If AC_AccountTreePath_.Insert_( _
                     AC_AccountTree_ID_, _
                     Level_, _
                     AC_AccountTree_ParentID_, UniqueIdentifierValue_) = False Then Exit Function
                Loop
                Result_ = True

            Catch SqlExp As SqlException
                ' Only SqlException is caught here. Other exceptions propagate to Insert_, whose
                ' general catch records them.
                ErrSql(GetFarsiException(SqlExp))
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the number of direct children of RowID_ in the current company and year;
        ''' grandchildren are not counted. Returns -1 when the query fails. The Update_Has methods
        ''' block setting their flags when this count is greater than 0.
        ''' </summary>
        Public Function Get_Count_SubNodes(ByVal RowID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@AC_AccountTree_ID", RowID_)
                    End With
                    ' COUNT(*) yields 0 for a row without children, which is different from the -1
                    ' left after an error.
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int64)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_Count_SubNodes"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_Count_SubNodes"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Counts every row of the current company and year whose AC_AccountGroup_ID equals the
        ''' argument, at any depth, since the parent pointer is not part of the filter. Returns -1
        ''' on failure.
        ''' </summary>
        Public Function Get_Count_SubNodes_By_AC_AccountGroup_ID(ByVal AC_AccountGroup_ID_ As Long) As Long
            Dim Result_ As Long = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_AccountGroup_ID = @AC_AccountGroup_ID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_

                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@AC_AccountGroup_ID", AC_AccountGroup_ID_)
                    End With
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int64)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_Count_SubNodes_By_AC_AccountGroup_ID"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_Count_SubNodes_By_AC_AccountGroup_ID"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Reads the stored path, so it is only as current as the last Update_FullRowCode;
        ''' Get_FullPathInfo computes the path from the parent pointers instead. Returns the
        ''' empty-string default passed to GetStringValue when the row is missing or the query
        ''' fails.
        ''' </summary>
        Public Function Get_FullRowCode(ByVal RowID_ As Long) As String
            Dim Result_ As String = ""
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT A.FullRowCode " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    ' CommandTimeout is in seconds, so 2000 allows about 33 minutes before the
                    ' query is abandoned, against the provider's default of 30 seconds.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = GetStringValue(.ExecuteScalar(), "")
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_FullRowCode"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_FullRowCode"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Stored FullRowName of one row, dash-joined from the top-level row down, as written by
        ''' Update_FullRowCode. Returns an empty string when the row is missing or on error.
        ''' </summary>
        Public Function Get_FullRowName(ByVal RowID_ As Long) As String
            Dim Result_ As String = ""
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT A.FullRowName " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    ' The same 2000-second timeout as Get_FullRowCode.
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = GetStringValue(.ExecuteScalar(), "")
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_FullRowName"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_FullRowName"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function
        ''' <summary>
        ''' Reads the stored HasAccountFloat flag. It returns False when the row is missing, when
        ''' the value falls back to the False default given to GetBooleanValue, or when the query
        ''' fails, so a cleared flag and an error look the same to the caller.
        ''' </summary>
        Public Function Get_HasAccountFloat(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT HasAccountFloat " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = GetBooleanValue(.ExecuteScalar(), False)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasAccountFloat"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasAccountFloat"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function


        ''' <summary>
        ''' Stored HasProject flag, with False for a missing row, the GetBooleanValue default, or an
        ''' error.
        ''' </summary>
        Public Function Get_HasProject(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT HasProject " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = GetBooleanValue(.ExecuteScalar(), False)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasProject"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasProject"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Stored HasExpenseCenter flag, with the same False fallbacks as the other flag readers.
        ''' </summary>
        Public Function Get_HasExpenseCenter(ByVal RowID_ As Long) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT HasExpenseCenter " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = GetBooleanValue(.ExecuteScalar(), False)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasExpenseCenter"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_HasExpenseCenter"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns True when at least one row of the current company and year stores exactly this
        ''' path. The comparison uses the stored FullRowCode with its dashes, so 1-01 and 101 are
        ''' different values.
        ''' </summary>
        Public Function IsExist_FullRowCode(ByVal FullRowCode_ As String) As Boolean
            Dim Result_ As Boolean = False
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT COUNT(*) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID) " & vbCrLf
                CommandText_ &= "AND (A.FullRowCode = @FullRowCode) " & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandTimeout = 2000
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                    End With

                    ' Any positive count gives True; a count of 0 or a failed query leaves False.
                    If CType(GetNumericValue(.ExecuteScalar(), Decimal.Zero), Int64) > 0 Then
                        Result_ = True
                    Else
                        Result_ = False
                    End If
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.IsExist_FullRowCode"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.IsExist_FullRowCode"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the first RowID whose stored path equals the argument in the current company and
        ''' year, or -1 when none matches or the query fails.
        ''' </summary>
        Public Function Get_RowID_By_FullRowCode(ByVal FullRowCode_ As String) As Long
            Dim Result_ As Long = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT RowID " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                CommandText_ &= "AND (A.FullRowCode = @FullRowCode)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        .AddWithValue("@FullRowCode", FullRowCode_)
                    End With
                    ' No row found gives Nothing from ExecuteScalar, which becomes the -1 default.
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int64)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowID_By_FullRowCode"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowID_By_FullRowCode"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the stored RowLevel of one row, 1 for a top-level row, or -1 when the row is
        ''' missing or the query fails.
        ''' </summary>
        Public Function Get_RowLevel(ByVal RowID_ As Long) As Integer
            Dim Result_ As Integer = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT A.RowLevel " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int32)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowLevel"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_RowLevel"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the financial year the row belongs to, which can differ from the session's
        ''' current year; -1 when the row is missing or the query fails.
        ''' </summary>
        Public Function Get_AC_FinancialYear_ID(ByVal RowID_ As Long) As Integer
            Dim Result_ As Integer = -1
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT A.AC_FinancialYear_ID " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@RowID", RowID_)
                    End With
                    Result_ = CType(GetNumericValue(.ExecuteScalar(), Decimal.MinusOne), Int32)
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_AC_FinancialYear_ID"
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = "ERP_DatabaseLayer.Accounting.AC_AccountTree.Get_AC_FinancialYear_ID"
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function

        ''' <summary>
        ''' Returns the RowCode of the sibling with the greatest RowCodeSort under
        ''' AC_AccountTree_ID_ (or among top-level rows when -1) in the current company and year.
        ''' Comparing RowCodeSort rather than RowCode bases the choice on the key GetRowCodeSort
        ''' derived. Returns an empty string when there are no siblings or the query fails.
        ''' </summary>
        Public Function Get_MAX_RowCode(ByVal AC_AccountTree_ID_ As Long) As String
            Dim Result_ As String = ""
            Dim SqlConnection_ As New SqlConnection(CnString)
            Dim SqlCommand_ As New SqlCommand
            Try
                Dim CommandText_ As String = ""
                CommandText_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText_ &= "SELECT TOP(1) A.RowCode" & vbCrLf
                CommandText_ &= "FROM AC_AccountTree A" & vbCrLf
                CommandText_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (A.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                ' IS NULL is used for the top-level case in both the outer query and the MAX
                ' subquery, because the two must look at the same set of siblings.
                If AC_AccountTree_ID_ = -1 Then
                    CommandText_ &= "AND (A.AC_AccountTree_ID IS NULL)" & vbCrLf
                Else
                    CommandText_ &= "AND (A.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                End If
                ' The outer row is chosen by equality with the subquery's maximum; if several
                ' siblings share that sort key, TOP(1) returns one of them.
                CommandText_ &= "AND (A.RowCodeSort = " & vbCrLf
                CommandText_ &= "(" & vbCrLf
                CommandText_ &= "SELECT MAX(MAX_RS.RowCodeSort) " & vbCrLf
                CommandText_ &= "FROM AC_AccountTree MAX_RS" & vbCrLf
                CommandText_ &= "WHERE (MAX_RS.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText_ &= "AND (MAX_RS.AC_FinancialYear_ID = @AC_FinancialYear_ID)" & vbCrLf
                If AC_AccountTree_ID_ = -1 Then
                    CommandText_ &= "AND (MAX_RS.AC_AccountTree_ID IS NULL)" & vbCrLf
                Else
                    CommandText_ &= "AND (MAX_RS.AC_AccountTree_ID = @AC_AccountTree_ID)" & vbCrLf
                End If
                CommandText_ &= "))" & vbCrLf
                CommandText_ &= vbCrLf

                SqlConnection_.Open()
                With SqlCommand_

                    .Connection = SqlConnection_
                    .CommandType = CommandType.Text
                    .CommandText = CommandText_
                    With .Parameters
                        .AddWithValue("@AC_FinancialYear_ID", CurrentFinancialYearInfo_.RowID)
                        .AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                        ' @AC_AccountTree_ID is added even for -1, where the text uses IS NULL and
                        ' does not reference it.
                        .AddWithValue("@AC_AccountTree_ID", AC_AccountTree_ID_)
                    End With
                    ' ExecuteScalar returns Nothing when there is no sibling, which becomes the
                    ' empty-string default.
                    Result_ = GetStringValue(.ExecuteScalar(), "").ToString
                End With
            Catch SqlExp As SqlException
                Err_.ErrDesc = SqlExp.Message
                Err_.ErrNumber = Information.Err.Number & "/" & SqlExp.ErrorCode
                ' Here the routine name is only the class prefix, without the method name.
                Err_.ErrRutine = ClassFullName_
            Catch Exp As Exception
                Err_.ErrDesc = Information.Err.Description
                Err_.ErrNumber = Information.Err.Number
                Err_.ErrRutine = ClassFullName_
            Finally
                SqlCommand_ = Nothing
                If SqlConnection_.State = ConnectionState.Open Then SqlConnection_.Close()
            End Try
            Return Result_
        End Function
#End Region
    End Class
End Namespace
