Imports System.Data
Imports System.Data.SqlClient
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.SDate
Imports WelmeviaLibrary.Common
Imports ERP_Common

Namespace Treasury

    ''' <summary>
    ''' مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی 
    ''' </summary>
    Public Class TR_ChequeRecD
        ''' <summary>
        ''' Prefix for the ErrRutine value recorded in PublicVariables.Err_; each catch block
        ''' appends its method name, giving for example
        ''' "ERP_DatabaseLayer.Treasury.TR_ChequeRecD.Get_Max_RowID".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Treasury.TR_ChequeRecD."

        ''' <summary>
        ''' نام جدول متناظر
        ''' </summary>
        Public Const TableName_ As String = "TR_ChequeRecD"

        ''' <summary>
        ''' RowID
        ''' </summary>
        Public Const RowID As String = "RowID"

        ''' <summary>
        ''' GN_Company_ID
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"

        ''' <summary>
        ''' TR_ChequeRecH_ID
        ''' </summary>
        Public Const TR_ChequeRecH_ID As String = "TR_ChequeRecH_ID"

        ''' <summary>
        ''' TR_ChequeRecD_ID
        ''' </summary>
        Public Const TR_ChequeRecD_ID As String = "TR_ChequeRecD_ID"

        ''' <summary>
        ''' TR_Fix_ChequeRecAction_ID
        ''' </summary>
        Public Const TR_Fix_ChequeRecAction_ID As String = "TR_Fix_ChequeRecAction_ID"

        ''' <summary>
        ''' TR_Fix_ChequeType_ID
        ''' </summary>
        Public Const TR_Fix_ChequeType_ID As String = "TR_Fix_ChequeType_ID"

        ''' <summary>
        ''' TR_GuarantyType_ID
        ''' </summary>
        Public Const TR_GuarantyType_ID As String = "TR_GuarantyType_ID"

        ''' <summary>
        ''' TR_GuarantyTypeObverse_ID
        ''' </summary>
        Public Const TR_GuarantyTypeObverse_ID As String = "TR_GuarantyTypeObverse_ID"

        ''' <summary>
        ''' TR_RecPayH_ID
        ''' </summary>
        Public Const TR_RecPayH_ID As String = "TR_RecPayH_ID"

        ''' <summary>
        ''' FDate
        ''' </summary>
        Public Const FDate As String = "FDate"

        ''' <summary>
        ''' TR_Coffer_ID
        ''' </summary>
        Public Const TR_Coffer_ID As String = "TR_Coffer_ID"

        ''' <summary>
        ''' TR_BankAccount_ID
        ''' </summary>
        Public Const TR_BankAccount_ID As String = "TR_BankAccount_ID"

        ''' <summary>
        ''' GN_Person_ID
        ''' </summary>
        Public Const GN_Person_ID As String = "GN_Person_ID"

        ''' <summary>
        ''' TR_Fix_ChequePayToType_ID
        ''' </summary>
        Public Const TR_Fix_ChequePayToType_ID As String = "TR_Fix_ChequePayToType_ID"

        ''' <summary>
        ''' AC_AccountTree_ID_Receiver
        ''' </summary>
        Public Const AC_AccountTree_ID_Receiver As String = "AC_AccountTree_ID_Receiver"

        ''' <summary>
        ''' AC_AccountFloat_ID_Receiver
        ''' </summary>
        Public Const AC_AccountFloat_ID_Receiver As String = "AC_AccountFloat_ID_Receiver"

        ''' <summary>
        ''' RowDesc
        ''' </summary>
        Public Const RowDesc As String = "RowDesc"

        ''' <summary>
        ''' InsertedBy
        ''' </summary>
        Public Const InsertedBy As String = "InsertedBy"

        ''' <summary>
        ''' UpdatedBy
        ''' </summary>
        Public Const UpdatedBy As String = "UpdatedBy"

        ''' <summary>
        ''' FDateInsert
        ''' </summary>
        Public Const FDateInsert As String = "FDateInsert"

        ''' <summary>
        ''' FDateUpdate
        ''' </summary>
        Public Const FDateUpdate As String = "FDateUpdate"

        ''' <summary>
        ''' FTimeInsert
        ''' </summary>
        Public Const FTimeInsert As String = "FTimeInsert"

        ''' <summary>
        ''' FTimeUpdate
        ''' </summary>
        Public Const FTimeUpdate As String = "FTimeUpdate"

        ''' <summary>
        ''' InsertServerDateTime
        ''' </summary>
        Public Const InsertServerDateTime As String = "InsertServerDateTime"

        ''' <summary>
        ''' UpdateServerDateTime
        ''' </summary>
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"

        ''' <summary>
        ''' RowUpdateVersion
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"

        ''' <summary>
        ''' UniqueIdentifierValue
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

        ''' <summary>
        ''' Transaction used by Insert_, Update_ and Delete_ only; the select and aggregate methods
        ''' open their own connections and never enlist in it.
        ''' </summary>
        Private Transaction_ As SqlTransaction

        ''' <summary>
        ''' تراکنش
        ''' </summary>
        ''' <remarks>اگر مقداری برای این پارامتر تعریف شود،دستور در داخل تراکنش اجرا خواهد شد</remarks>
        Public Property Transaction() As SqlTransaction
            Get
                Return Me.Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Me.Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Connection used by Insert_, Update_ and Delete_. These methods never open it themselves,
        ''' so the caller must supply an open connection, and it must be the one that owns
        ''' Transaction when a transaction is set.
        ''' </summary>
        Private Connection_ As SqlConnection

        ''' <summary>
        ''' ارتباط با بانک اطلاعاتی
        ''' </summary>
        ''' <remarks>اگر مقداری برای این پارامتر تعریف شود،دستور با اتصال داده شده اجرا خواهد شد</remarks>
        Public Property Connection() As SqlConnection
            Get
                Return Me.Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Me.Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Use this constructor before any write call; it stores the caller's connection and
        ''' transaction so several writes can share one unit of work.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Me.Transaction_ = _Transaction
            Me.Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, which is enough for the select, aggregate,
        ''' getter and CanEdit methods because they open their own connections. Insert_, Update_ and
        ''' Delete_ on such an instance need the properties set first, or ExecuteNonQuery raises an
        ''' InvalidOperationException that these methods do not catch.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' ثبت رکوردهای مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی
        ''' </summary>
        ''' <remarks>این متد،مقادیر پارامترهای آن را در بانک اطلاعاتی ثبت می نماید</remarks>
        Public Function Insert_( _
                        ByVal TR_ChequeRecH_ID_ As Long _
                        , ByVal TR_Fix_ChequeType_ID_ As Integer _
                        , ByVal TR_GuarantyType_ID_ As Object _
                        , ByVal TR_GuarantyTypeObverse_ID_ As Object _
                        , ByVal TR_Fix_ChequeRecAction_ID_ As Enums.TR_Fix_ChequeRecAction _
                        , ByVal FDate_ As String _
                        , ByVal TR_Coffer_ID_ As Object _
                        , ByVal TR_BankAccount_ID_ As Object _
                        , ByVal GN_Person_ID_ As Object _
                        , ByVal RowDesc_ As String _
                        , ByVal TR_RecPayH_ID_ As Object _
                        , ByVal TR_Fix_ChequePayToType_ID_ As Object _
                        , ByVal AC_AccountTree_ID_Receiver_ As Object _
                        , ByVal AC_AccountFloat_ID_Receiver_ As Object _
                        , ByVal UniqueIdentifierValue_ As String _
                        ) As Boolean
            ' Result_ stays False unless the insert affects at least one row, so a caught
            ' SqlException and a zero-row insert look the same to the caller.
            Dim Result_ As Boolean = False
            Dim Cmd_Insert_ As New SqlCommand

            Try
                ' The new row's TR_ChequeRecD_ID is the highest existing RowID under the same
                ' header, which chains each detail to the latest one before it. Example: if header
                ' 50 already has details 101 and 105, the new row gets TR_ChequeRecD_ID = 105.
                ' Get_Max_RowID uses its own connection, but its READ UNCOMMITTED setting lets it
                ' see rows this transaction inserted and has not yet committed.
                Dim Max_RowID_ As Object = GetNumericValue(Get_Max_RowID(TR_ChequeRecH_ID_), -1)
                ' For the first detail of a header, MAX returns NULL and Get_Max_RowID returns -1,
                ' so the chain column is stored as NULL instead of -1.
                If Max_RowID_ = -1 Then Max_RowID_ = DBNull.Value

                ' -1 is the caller's marker for "no value" in the optional Object parameters; each
                ' one is turned into DBNull so the column is stored as NULL instead of as -1. Any
                ' other value passes through unchanged.
                If TR_Coffer_ID_ = -1 Then TR_Coffer_ID_ = DBNull.Value
                If TR_BankAccount_ID_ = -1 Then TR_BankAccount_ID_ = DBNull.Value
                If GN_Person_ID_ = -1 Then GN_Person_ID_ = DBNull.Value
                If TR_GuarantyType_ID_ = -1 Then TR_GuarantyType_ID_ = DBNull.Value
                If TR_GuarantyTypeObverse_ID_ = -1 Then TR_GuarantyTypeObverse_ID_ = DBNull.Value
                If TR_RecPayH_ID_ = -1 Then TR_RecPayH_ID_ = DBNull.Value
                If AC_AccountTree_ID_Receiver_ = -1 Then AC_AccountTree_ID_Receiver_ = DBNull.Value
                If AC_AccountFloat_ID_Receiver_ = -1 Then AC_AccountFloat_ID_Receiver_ = DBNull.Value
                If TR_Fix_ChequePayToType_ID_ = -1 Then TR_Fix_ChequePayToType_ID_ = DBNull.Value

                ' Company and user come from session-wide PublicVariables, not from parameters, so
                ' the row is stamped with whoever is logged in when the call runs.
                Dim GN_Company_ID_ As Integer = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                ' Insert date and time are built in this process as a Farsi-calendar date string
                ' and a formatted time string, not taken from the server clock.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = Common.MyFormatTime

                ' Column names in this array pair with c_Values by position; index 2
                ' (TR_ChequeRecD_ID) takes Max_RowID_. To add or remove a column, change both
                ' arrays at the same index, or values land in the wrong columns.
                Dim c_FieldsName() As Object = {GN_Company_ID _
                                                , TR_ChequeRecH_ID _
                                                , TR_ChequeRecD_ID _
                                                , FDate _
                                                , TR_Fix_ChequeRecAction_ID _
                                                , TR_Fix_ChequeType_ID _
                                                , TR_GuarantyType_ID _
                                                , TR_GuarantyTypeObverse_ID _
                                                , TR_Coffer_ID _
                                                , TR_BankAccount_ID _
                                                , GN_Person_ID _
                                                , TR_RecPayH_ID _
                                                , TR_Fix_ChequePayToType_ID _
                                                , AC_AccountTree_ID_Receiver _
                                                , AC_AccountFloat_ID_Receiver _
                                                , RowDesc _
                                                , UniqueIdentifierValue _
                                                , InsertedBy _
                                                , FDateInsert _
                                                , FTimeInsert _
                                                }
                ' Values for c_FieldsName in the same order. Parameters that were -1 are now
                ' DBNull, and GN_Company_ID, InsertedBy and the insert date and time come from
                ' session state, not from the caller.
                Dim c_Values() As Object = {GN_Company_ID_ _
                                            , TR_ChequeRecH_ID_ _
                                            , Max_RowID_ _
                                            , FDate_ _
                                            , TR_Fix_ChequeRecAction_ID_ _
                                            , TR_Fix_ChequeType_ID_ _
                                            , TR_GuarantyType_ID_ _
                                            , TR_GuarantyTypeObverse_ID_ _
                                            , TR_Coffer_ID_ _
                                            , TR_BankAccount_ID_ _
                                            , GN_Person_ID_ _
                                            , TR_RecPayH_ID_ _
                                            , TR_Fix_ChequePayToType_ID_ _
                                            , AC_AccountTree_ID_Receiver_ _
                                            , AC_AccountFloat_ID_Receiver_ _
                                            , RowDesc_ _
                                            , UniqueIdentifierValue_ _
                                            , InsertedBy_ _
                                            , FDateInsert_ _
                                            , FTimeInsert_ _
                                            }
                ' The builder returns a new command that replaces the one created above;
                ' Connection and Transaction must be attached after this line because the returned
                ' command does not carry them.
                Cmd_Insert_ = SQL_Builder.Build_Insert_Command(TableName_, c_FieldsName, c_Values)

                ' Attaching Transaction_ makes the insert part of the caller's transaction. It
                ' must belong to Connection_, or execution fails.
                Cmd_Insert_.Connection = Me.Connection_
                Cmd_Insert_.Transaction = Me.Transaction_

                ' ExecuteNonQuery returns the number of affected rows; one inserted row gives
                ' True.
                If Cmd_Insert_.ExecuteNonQuery > 0 Then Result_ = True

            Catch exp_Sql As SqlException
                ' Only SqlException is caught. Its text is turned into a Farsi message and passed
                ' to Msg.ErrSql, and the method returns False instead of throwing; any other
                ' exception type reaches the caller.
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
            Finally
                ' Runs on success and on failure, releasing whichever command Cmd_Insert_ refers
                ' to at that point.
                Cmd_Insert_.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' ویرایش اطلاعات مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی
        ''' </summary>
        Public Function Update_( _
                        ByVal RowID_ As Long _
                        , ByVal FDate_ As String _
                        ) As Boolean
            ' Changes only FDate and the audit columns of one row; the other columns keep their
            ' values. Returns False when no row has this RowID or when a SqlException was caught.
            Dim Result_ As Boolean = False
            Dim Cmd_Update_ As New SqlCommand

            Try

                ' Audit values follow the same rules as in Insert_: user from session state, date
                ' and time computed in this process.
                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = Common.MyFormatTime
                ' These two values are SQL expressions marked with the <<Sql_Keyword>> prefix
                ' rather than data: the server's GETDATE() and the current RowUpdateVersion plus
                ' one. Each successful update therefore raises the row version by exactly 1.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' The names and values arrays pair by position, as in Insert_; RowID is not among
                ' them, so the key column is never changed.
                Dim c_FieldsName() As Object = {FDate _
                                                , UpdatedBy _
                                                , FDateUpdate _
                                                , FTimeUpdate _
                                                , UpdateServerDateTime _
                                                , RowUpdateVersion _
                                                }
                Dim c_Values() As Object = {FDate_ _
                                            , UpdatedBy_ _
                                            , FDateUpdate_ _
                                            , FTimeUpdate_ _
                                            , UpdateServerDateTime_ _
                                            , RowUpdateVersion_ _
                                            }
                ' The WHERE text names @RowID, but the builder is not given its value; the
                ' parameter is added after the connection is attached.
                Cmd_Update_ = SQL_Builder.Build_Update_Command(TableName_, c_FieldsName, c_Values, "(RowID = @RowID)")

                Cmd_Update_.Connection = Me.Connection_
                Cmd_Update_.Transaction = Me.Transaction_
                ' Supplies the value for the @RowID placeholder in the builder's WHERE clause.
                ' Without it the command fails with a missing-parameter SqlException.
                Cmd_Update_.Parameters.AddWithValue("@RowID", RowID_)

                ' If RowID does not exist, zero rows are affected and the method returns False
                ' without an error message.
                If Cmd_Update_.ExecuteNonQuery > 0 Then Result_ = True

            Catch exp_Sql As SqlException
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
            Finally
                Cmd_Update_.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' ویرایش اطلاعات مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی
        ''' </summary>
        Public Function Update_( _
                        ByVal RowID_ As Long _
                        , ByVal RowDesc_ As String _
                        , ByVal FDate_ As String _
                        ) As Boolean
            ' Same flow as the two-argument overload, with RowDesc also overwritten; an empty
            ' RowDesc_ string replaces the stored description.
            Dim Result_ As Boolean = False
            Dim Cmd_Update_ As New SqlCommand

            Try

                Dim UpdatedBy_ As Integer = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = Common.MyFormatTime
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' RowDesc sits at index 1 here and in c_Values; keep both arrays aligned when
                ' editing.
                Dim c_FieldsName() As Object = {FDate _
                                                , RowDesc _
                                                , UpdatedBy _
                                                , FDateUpdate _
                                                , FTimeUpdate _
                                                , UpdateServerDateTime _
                                                , RowUpdateVersion _
                                                }
                Dim c_Values() As Object = {FDate_ _
                                            , RowDesc_ _
                                            , UpdatedBy_ _
                                            , FDateUpdate_ _
                                            , FTimeUpdate_ _
                                            , UpdateServerDateTime_ _
                                            , RowUpdateVersion_ _
                                            }
                ' Only the row with the given RowID is touched; header and sibling rows are
                ' unaffected.
                Cmd_Update_ = SQL_Builder.Build_Update_Command(TableName_, c_FieldsName, c_Values, "(RowID = @RowID)")

                Cmd_Update_.Connection = Me.Connection_
                Cmd_Update_.Transaction = Me.Transaction_
                Cmd_Update_.Parameters.AddWithValue("@RowID", RowID_)

                If Cmd_Update_.ExecuteNonQuery > 0 Then Result_ = True

            Catch exp_Sql As SqlException
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
            Finally
                Cmd_Update_.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' حذف اطلاعات مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی
        ''' </summary>
        Public Function Delete_( _
                        ByVal RowID_ As Long _
                        ) As Boolean
            ' Deletes a single detail row by key. This method applies none of the CanEdit checks
            ' (bank origin, accounting document lock, financial year); callers must run them first
            ' if those rules apply.
            Dim Result_ As Boolean = False
            Dim Cmd_Delete_ As New SqlCommand

            Try

                ' A single name/value pair, RowID, forms the delete condition, so at most the one
                ' row with that key is removed.
                Dim c_FieldsName() As Object = {RowID}
                Dim c_Values() As Object = {RowID_}
                Cmd_Delete_ = SQL_Builder.Build_Delete_Command(TableName_, c_FieldsName, c_Values)

                Cmd_Delete_.Connection = Me.Connection_
                Cmd_Delete_.Transaction = Me.Transaction_

                ' Zero affected rows, for example when the row was already deleted, gives False
                ' and no message.
                If Cmd_Delete_.ExecuteNonQuery > 0 Then Result_ = True

            Catch exp_Sql As SqlException
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
            Finally
                Cmd_Delete_.Dispose()
            End Try

            Return Result_

        End Function

        ''' <summary>
        ''' انتخاب اطلاعات مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی بر اساس کلید
        ''' </summary>
        Public Function Select_By_RowID( _
                        ByVal RowID_ As Long _
                        ) As DataTable
            ' Runs on a private connection built from PublicVariables.CnString, so it neither sees
            ' nor joins the instance's Connection or Transaction.
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            ' This connection is opened here and closed in Finally on every path.
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_Select_ As New SqlCommand

            Try
                Cn_.Open()
                ' Selects all columns of the table for one key; the result has 0 or 1 rows.
                Cmd_Select_ = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Cmd_Select_.Connection = Cn_
                Cmd_Select_.Parameters.AddWithValue("@RowID", RowID_)
                Da_.SelectCommand = Cmd_Select_

                Da_.Fill(Ds_)

            Catch exp_Sql As SqlException
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
                ' Unlike the write methods, this rethrows after passing the message to Msg.ErrSql,
                ' so every getter below that calls this method also propagates SQL errors.
                Throw
            Finally
                Cmd_Select_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' A missing RowID still yields a table, with its columns and no rows; callers test
            ' Rows.Count, not Nothing.
            Return Ds_.Tables(0)

        End Function

        ''' <summary>
        ''' انتخاب اطلاعات مشخصات برگه های چک ورود به صندوق؛وصول و ابطال چک ریالی جهت نمایش
        ''' </summary>
        Public Function Select_All(ByVal TR_ChequeRecH_ID_ As Long, ByVal Where_ As String) As DataTable
            ' Returns every detail row of one header with lookup names, the linked receive/pay
            ' document label and, per action type, the accounting document's header ID, number and
            ' financial-year name. The caller's Where_ can then filter on any of those derived
            ' columns.
            Dim Ds_ As New DataSet
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_Select_ As New SqlCommand

            Try

                ' Despite its name, c_Where holds the whole inner SELECT; it is later wrapped as
                ' subquery Q so Where_ can refer to aliases such as TR_Coffer_ID_N and DocNo.
                Dim c_Where As String = ""
                c_Where &= "SELECT A.*" & vbCrLf

                c_Where &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
                c_Where &= ",FCRA.RowName AS TR_Fix_ChequeRecAction_ID_N " & vbCrLf
                c_Where &= ",FCRA.StatusName " & vbCrLf

                c_Where &= ",BA.RowCode AS TR_BankAccount_ID_C" & vbCrLf
                c_Where &= ",BA.RowName AS TR_BankAccount_ID_N" & vbCrLf

                c_Where &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                c_Where &= ",P.RowName AS GN_Person_ID_N" & vbCrLf

                c_Where &= ",FCT.RowName AS TR_Fix_ChequeType_ID_N " & vbCrLf
                c_Where &= ",FGT.RowName AS TR_GuarantyType_ID_N " & vbCrLf
                c_Where &= ",FGTO.RowName AS TR_GuarantyTypeObverse_ID_N " & vbCrLf
                ' Label made of the receive/pay type name, a space and the document number. With
                ' no linked TR_RecPayH row both joined values are NULL, and under SQL Server's
                ' default NULL concatenation the whole column is NULL.
                c_Where &= ",FRPT.RowName + N' ' + CAST(RPH.DocNo AS NVARCHAR(100)) AS TR_RecPayH_DocNo " & vbCrLf

                c_Where &= vbCrLf

                ' Each CASE picks from the join set that matches the row's action. Action 5 maps
                ' to DD8 and action 6 to DD5, so the join alias numbers do not follow the action
                ' numbers. Actions outside 1 to 10 match no branch and give NULL.
                c_Where &= ",CASE " & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 1 THEN DD1.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 2 THEN DD2.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 3 THEN DD3.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 4 THEN DD4.AC_DocH_ID" & vbCrLf
                ' Action 6 reads from DD5, the set joined below with AC_Fix_AutoDoc_ID 7.
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 6 THEN DD5.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 7 THEN DD6.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 8 THEN DD7.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 5 THEN DD8.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 9 THEN DD9.AC_DocH_ID" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 10 THEN DD10.AC_DocH_ID" & vbCrLf
                c_Where &= "END AS AC_DocH_ID" & vbCrLf

                c_Where &= ",CASE " & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 1 THEN DH1.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 2 THEN DH2.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 3 THEN DH3.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 4 THEN DH4.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 6 THEN DH5.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 7 THEN DH6.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 8 THEN DH7.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 5 THEN DH8.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 9 THEN DH9.DocNo" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 10 THEN DH10.DocNo" & vbCrLf
                c_Where &= "END AS DocNo" & vbCrLf

                c_Where &= ",CASE " & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 1 THEN FY1.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 2 THEN FY2.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 3 THEN FY3.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 4 THEN FY4.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 6 THEN FY5.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 7 THEN FY6.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 8 THEN FY7.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 5 THEN FY8.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 9 THEN FY9.RowName" & vbCrLf
                c_Where &= vbTab & "WHEN A.TR_Fix_ChequeRecAction_ID = 10 THEN FY10.RowName" & vbCrLf
                c_Where &= "END AS AC_FinancialYear_ID_N" & vbCrLf

                c_Where &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                c_Where &= ",U2.RowName AS UpdatedBy_N" & vbCrLf

                ' The base table is aliased A; every LEFT JOIN keeps rows whose lookups are
                ' missing, so a detail never disappears because of a NULL foreign key.
                c_Where &= "FROM TR_ChequeRecD A " & vbCrLf
                c_Where &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                c_Where &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Coffer C ON A.TR_Coffer_ID = C.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Fix_ChequeType FCT ON A.TR_Fix_ChequeType_ID = FCT.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_GuarantyType FGT ON A.TR_GuarantyType_ID = FGT.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_GuarantyTypeObverse FGTO ON A.TR_GuarantyTypeObverse_ID = FGTO.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_BankAccount BA ON A.TR_BankAccount_ID = BA.RowID" & vbCrLf
                c_Where &= "LEFT JOIN GN_Person P ON A.GN_Person_ID = P.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_RecPayH RPH ON A.TR_RecPayH_ID = RPH.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Fix_RecPayType FRPT ON RPH.TR_Fix_RecPayType_ID = FRPT.RowID" & vbCrLf

                c_Where &= vbCrLf

                ' Action 1 is the only one whose document is found by the header ID
                ' (A.TR_ChequeRecH_ID), with auto-doc type 3; the other actions match AutoDocID to
                ' the detail's own RowID. The trailing action test means this join set can match
                ' only rows with action 1.
                c_Where &= "LEFT JOIN AC_DocD DD1 ON A.TR_ChequeRecH_ID = DD1.AutoDocID AND DD1.AC_Fix_AutoDoc_ID = 3 AND DD1.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 1 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH1 ON DD1.AC_DocH_ID = DH1.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY1 ON DH1.AC_FinancialYear_ID = FY1.RowID" & vbCrLf

                c_Where &= vbCrLf

                ' Action 2 maps to auto-doc type 4. Each set from here on repeats the pattern
                ' detail RowID → AC_DocD line with AutoDoc_Recognition = 1 → AC_DocH →
                ' AC_FinancialYear.
                c_Where &= "LEFT JOIN AC_DocD DD2 ON A.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = 4 AND DD2.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 2 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH2 ON DD2.AC_DocH_ID = DH2.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY2 ON DH2.AC_FinancialYear_ID = FY2.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD3 ON A.RowID = DD3.AutoDocID AND DD3.AC_Fix_AutoDoc_ID = 5 AND DD3.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 3 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH3 ON DD3.AC_DocH_ID = DH3.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY3 ON DH3.AC_FinancialYear_ID = FY3.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD4 ON A.RowID = DD4.AutoDocID AND DD4.AC_Fix_AutoDoc_ID = 6 AND DD4.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 4 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH4 ON DD4.AC_DocH_ID = DH4.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY4 ON DH4.AC_FinancialYear_ID = FY4.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD5 ON A.RowID = DD5.AutoDocID AND DD5.AC_Fix_AutoDoc_ID = 7 AND DD5.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 6 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH5 ON DD5.AC_DocH_ID = DH5.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY5 ON DH5.AC_FinancialYear_ID = FY5.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD6 ON A.RowID = DD6.AutoDocID AND DD6.AC_Fix_AutoDoc_ID = 8 AND DD6.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 7 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH6 ON DD6.AC_DocH_ID = DH6.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY6 ON DH6.AC_FinancialYear_ID = FY6.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD7 ON A.RowID = DD7.AutoDocID AND DD7.AC_Fix_AutoDoc_ID = 9 AND DD7.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 8 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH7 ON DD7.AC_DocH_ID = DH7.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY7 ON DH7.AC_FinancialYear_ID = FY7.RowID" & vbCrLf

                c_Where &= vbCrLf

                ' Action 5 uses auto-doc type 12, not 5 or 6; the types used are 3 to 9 and 12 to
                ' 14, and Select_For_AutoDoc and CanEdit rely on the same pairing.
                c_Where &= "LEFT JOIN AC_DocD DD8 ON A.RowID = DD8.AutoDocID AND DD8.AC_Fix_AutoDoc_ID = 12 AND DD8.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 5 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH8 ON DD8.AC_DocH_ID = DH8.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY8 ON DH8.AC_FinancialYear_ID = FY8.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD9 ON A.RowID = DD9.AutoDocID AND DD9.AC_Fix_AutoDoc_ID = 13 AND DD9.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 9 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH9 ON DD9.AC_DocH_ID = DH9.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY9 ON DH9.AC_FinancialYear_ID = FY9.RowID" & vbCrLf

                c_Where &= vbCrLf

                c_Where &= "LEFT JOIN AC_DocD DD10 ON A.RowID = DD10.AutoDocID AND DD10.AC_Fix_AutoDoc_ID = 14 AND DD10.AutoDoc_Recognition = 1 AND A.TR_Fix_ChequeRecAction_ID = 10 " & vbCrLf
                c_Where &= "LEFT JOIN AC_DocH DH10 ON DD10.AC_DocH_ID = DH10.RowID" & vbCrLf
                c_Where &= "LEFT JOIN AC_FinancialYear FY10 ON DH10.AC_FinancialYear_ID = FY10.RowID" & vbCrLf

                c_Where &= vbCrLf

                ' The header filter is a real parameter inside the subquery, so it is applied
                ' before the caller's Where_.
                c_Where &= "WHERE (A.TR_ChequeRecH_ID = @TR_ChequeRecH_ID)" & vbCrLf

                c_Where &= vbCrLf

                Dim c_Sql As String = ""
                ' READ UNCOMMITTED lets this read go ahead without waiting on locks, so rows
                ' written by transactions that are still open can appear in the result.
                c_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                c_Sql &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as Q turns every computed alias into an ordinary column for
                ' the outer WHERE.
                c_Sql &= "(" & c_Where & ")Q" & vbCrLf
                c_Sql &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or begin
                ' with AND or OR, and it may use only the column names of Q.
                c_Sql &= Where_ & vbCrLf
                c_Sql &= vbCrLf

                Cn_.Open()
                Cmd_Select_.Connection = Cn_
                Cmd_Select_.CommandType = CommandType.Text
                Cmd_Select_.CommandText = c_Sql
                Cmd_Select_.Parameters.AddWithValue("@TR_ChequeRecH_ID", TR_ChequeRecH_ID_)

                Da_.SelectCommand = Cmd_Select_

                Da_.Fill(Ds_)

            Catch exp_Sql As SqlException
                Msg.ErrSql(Msg.GetFarsiException(exp_Sql))
            Finally
                Cmd_Select_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' A caught SqlException leaves the DataSet with no tables; an empty DataTable is
            ' returned instead of failing on Tables(0). Unlike Select_By_RowID, the error is not
            ' rethrown.
            If Ds_.Tables.Count = 0 Then Return New DataTable
            Return Ds_.Tables(0)

        End Function

        ''' <summary>
        ''' Get Min(RowID) WHERE TR_ChequeRecH_ID = except filter
        ''' </summary>
        Public Function Get_Min_RowID(ByVal TR_ChequeRecH_ID_ As Long) As Long
            ' -1 is the result for both "header has no details" and "the query failed", so callers
            ' cannot tell them apart without checking PublicVariables.Err_.
            Get_Min_RowID = -1
            ' Runs outside the instance's Connection and Transaction, on a new connection that is
            ' closed in Finally.
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_GetID_ As New SqlCommand
            Try
                Dim c_Sql As String = ""
                c_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                ' MIN over no rows gives NULL, which reaches the conversion below as DBNull.
                c_Sql &= "SELECT MIN(A.RowID) " & vbCrLf
                c_Sql &= "FROM TR_ChequeRecD A" & vbCrLf
                c_Sql &= "WHERE (A.TR_ChequeRecH_ID = @TR_ChequeRecH_ID)" & vbCrLf
                c_Sql &= vbCrLf

                Cn_.Open()
                Cmd_GetID_.Connection = Cn_
                Cmd_GetID_.CommandType = CommandType.Text
                Cmd_GetID_.CommandText = c_Sql
                Cmd_GetID_.Parameters.AddWithValue("@TR_ChequeRecH_ID", TR_ChequeRecH_ID_)

                ' GetNumericValue is given -1 as its fallback, so a DBNull result becomes -1
                ' before conversion. Example: a header with details 101 and 105 returns 101.
                Get_Min_RowID = Convert.ToInt64(GetNumericValue(Cmd_GetID_.ExecuteScalar, -1))

            Catch exp_DB As SqlException
                ' SQL errors are only recorded in PublicVariables.Err_ and nothing is shown or
                ' rethrown. ErrNumber joins the VB error number and the SqlException's ErrorCode
                ' with "/".
                With PublicVariables.Err_
                    .ErrDesc = exp_DB.Message
                    .ErrNumber = Err.Number & "/" & exp_DB.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Min_RowID"
                End With
            Catch exp As Exception
                ' Any other exception is recorded the same way but with the VB Err description and
                ' number; the return value stays -1.
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Min_RowID"
                End With
            Finally
                Cmd_GetID_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Get Max(RowID) WHERE TR_ChequeRecH_ID = except filter
        ''' </summary>
        Public Function Get_Max_RowID(ByVal TR_ChequeRecH_ID_ As Long) As Long
            ' Same pattern as Get_Min_RowID; Insert_ relies on this result to fill
            ' TR_ChequeRecD_ID for the new row.
            Get_Max_RowID = -1
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_GetID_ As New SqlCommand
            Try

                Dim c_Sql As String = ""
                c_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                c_Sql &= "SELECT MAX(A.RowID) " & vbCrLf
                c_Sql &= "FROM TR_ChequeRecD A" & vbCrLf
                c_Sql &= "WHERE (A.TR_ChequeRecH_ID = @TR_ChequeRecH_ID)" & vbCrLf
                c_Sql &= vbCrLf

                Cn_.Open()
                Cmd_GetID_.Connection = Cn_
                Cmd_GetID_.CommandType = CommandType.Text
                Cmd_GetID_.CommandText = c_Sql
                Cmd_GetID_.Parameters.AddWithValue("@TR_ChequeRecH_ID", TR_ChequeRecH_ID_)

                ' An empty header gives NULL, which becomes -1; Insert_ then stores NULL.
                Get_Max_RowID = Convert.ToInt64(GetNumericValue(Cmd_GetID_.ExecuteScalar, -1))

            Catch exp_DB As SqlException
                With PublicVariables.Err_
                    .ErrDesc = exp_DB.Message
                    .ErrNumber = Err.Number & "/" & exp_DB.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Max_RowID"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Max_RowID"
                End With
            Finally
                Cmd_GetID_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Get Count(RowID) WHERE TR_ChequeRecH_ID = except filter
        ''' </summary>
        Public Function Get_Count_RowID(ByVal TR_ChequeRecH_ID_ As Long) As Long
            ' For this method -1 can only mean failure, since COUNT never returns NULL: a header
            ' with no details gives 0.
            Get_Count_RowID = -1
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_GetID_ As New SqlCommand
            Try

                Dim c_Sql As String = ""
                c_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                c_Sql &= "SELECT COUNT(A.RowID) " & vbCrLf
                c_Sql &= "FROM TR_ChequeRecD A" & vbCrLf
                c_Sql &= "WHERE (A.TR_ChequeRecH_ID = @TR_ChequeRecH_ID)" & vbCrLf
                c_Sql &= vbCrLf

                Cn_.Open()
                Cmd_GetID_.Connection = Cn_
                Cmd_GetID_.CommandType = CommandType.Text
                Cmd_GetID_.CommandText = c_Sql
                Cmd_GetID_.Parameters.AddWithValue("@TR_ChequeRecH_ID", TR_ChequeRecH_ID_)

                ' Example: a header with details 101 and 105 returns 2.
                Get_Count_RowID = Convert.ToInt64(GetNumericValue(Cmd_GetID_.ExecuteScalar, -1))

            Catch exp_DB As SqlException
                With PublicVariables.Err_
                    .ErrDesc = exp_DB.Message
                    .ErrNumber = Err.Number & "/" & exp_DB.ErrorCode
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Get_Count_RowID"
                End With
            Finally
                Cmd_GetID_ = Nothing
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try
        End Function

        ''' <summary>
        ''' Lists detail rows of one action type that still have no automatic accounting document
        ''' line, belong to the current company and are not linked to a TR_RecPayH record. Errors
        ''' are recorded in PublicVariables.Err_ and an empty table is returned.
        ''' </summary>
        Public Function Select_For_AutoDoc(ByVal TR_Fix_ChequeRecAction_ID_ As Enums.TR_Fix_ChequeRecAction, ByVal Where_ As String) As DataTable
            Dim Ds_ As New DataSet
            Dim Dt_ As New DataTable
            Dim Da_ As New SqlDataAdapter
            Dim Cn_ As New SqlConnection(PublicVariables.CnString)
            Dim Cmd_Select_ As New SqlCommand

            Try

                Dim c_Where As String = ""
                ' The columns returned come from the detail row (A), its header (CRH) and lookups
                ' through the header's person and coffer, not the detail's own GN_Person_ID and
                ' TR_Coffer_ID.
                c_Where &= "SELECT A.RowID" & vbCrLf
                c_Where &= ",A.FDate" & vbCrLf
                c_Where &= ",A.RowDesc" & vbCrLf
                c_Where &= ",A.TR_ChequeRecD_ID" & vbCrLf
                c_Where &= ",FCRA.StatusName" & vbCrLf
                c_Where &= ",CRH.FDate1" & vbCrLf
                c_Where &= ",CRH.FDate2 " & vbCrLf
                c_Where &= ",CRH.BankName " & vbCrLf
                c_Where &= ",CRH.ShobeName " & vbCrLf
                c_Where &= ",CRH.BankAccountNo " & vbCrLf
                c_Where &= ",CRH.Serial " & vbCrLf
                c_Where &= ",CRH.Babat " & vbCrLf
                c_Where &= ",CRH.Tot " & vbCrLf
                c_Where &= ",CRH.RowDesc AS TR_ChequeRecH_RowDesc" & vbCrLf
                c_Where &= ",P.RowCode AS GN_Person_ID_C" & vbCrLf
                c_Where &= ",P.RowName AS GN_Person_ID_N" & vbCrLf
                c_Where &= ",C.RowName AS TR_Coffer_ID_N" & vbCrLf
                c_Where &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                c_Where &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                c_Where &= "FROM TR_ChequeRecD A " & vbCrLf
                c_Where &= "LEFT JOIN TR_ChequeRecH CRH ON A.TR_ChequeRecH_ID = CRH.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Fix_ChequeRecAction FCRA ON A.TR_Fix_ChequeRecAction_ID = FCRA.RowID" & vbCrLf
                c_Where &= "LEFT JOIN GN_Person P ON CRH.GN_Person_ID = P.RowID" & vbCrLf
                c_Where &= "LEFT JOIN TR_Coffer C ON CRH.TR_Coffer_ID = C.RowID" & vbCrLf
                c_Where &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                c_Where &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf

                ' Adds the AC_DocD join for this action under the alias DD, with the same auto-doc
                ' type numbers as Select_All. The WHERE below tests DD.RowID, so each action this
                ' method is called for needs a case here.
                Select Case TR_Fix_ChequeRecAction_ID_
                    Case Enums.TR_Fix_ChequeRecAction.DocumentarySet
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 4 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.Documentary
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 5 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.Returned
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 6 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.BackMoneyBank
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 12 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.Cancel
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 7 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.SendBankCollection
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 8 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.SendBankOrganization
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 9 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.SendAccessories
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 13 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                    Case Enums.TR_Fix_ChequeRecAction.MoveAccount
                        c_Where &= "LEFT JOIN AC_DocD DD ON A.RowID = DD.AutoDocID AND DD.AC_Fix_AutoDoc_ID = 14 AND DD.AutoDoc_Recognition = 1" & vbCrLf
                End Select

                ' Header-level auto-doc lines (type 3, keyed by the header RowID) are joined as
                ' DD2; nothing in the SELECT list or the WHERE clause reads from DD2.
                c_Where &= "LEFT JOIN AC_DocD DD2 ON CRH.RowID = DD2.AutoDocID AND DD2.AC_Fix_AutoDoc_ID = 3 AND DD2.AutoDoc_Recognition = 1" & vbCrLf

                ' A LEFT JOIN with no match leaves DD.RowID NULL, so this keeps exactly the rows
                ' for which no document line of this type exists yet.
                c_Where &= "WHERE (DD.RowID IS NULL)" & vbCrLf
                c_Where &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                c_Where &= "AND (A.TR_Fix_ChequeRecAction_ID = @TR_Fix_ChequeRecAction_ID)" & vbCrLf
                ' Rows already tied to a receive/pay document are left out.
                c_Where &= "AND (A.TR_RecPayH_ID IS NULL)" & vbCrLf
                c_Where &= vbCrLf

                Dim c_Sql As String = ""
                ' Same READ UNCOMMITTED read and Q wrapping as Select_All; Where_ must be empty or
                ' start with AND or OR.
                c_Sql &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                c_Sql &= "SELECT * FROM " & vbCrLf
                c_Sql &= "(" & c_Where & ")Q" & vbCrLf
                c_Sql &= "WHERE (1=1) " & vbCrLf
                c_Sql &= Where_ & vbCrLf
                c_Sql &= vbCrLf

                Cn_.Open()
                Cmd_Select_.Connection = Cn_
                Cmd_Select_.CommandType = CommandType.Text
                Cmd_Select_.CommandText = c_Sql
                With Cmd_Select_
                    ' The company comes from session state, so the list is limited to the company
                    ' that is currently selected.
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@TR_Fix_ChequeRecAction_ID", TR_Fix_ChequeRecAction_ID_)
                End With

                Da_.SelectCommand = Cmd_Select_

                Da_.Fill(Ds_)
                ' Dt_ is replaced only on success; after any exception the empty table created at
                ' the start is returned.
                Dt_ = Ds_.Tables(0)

            Catch exp_Sql As SqlException
                With PublicVariables.Err_
                    .ErrDesc = exp_Sql.Message
                    .ErrNumber = Err.Number & "/" & exp_Sql.ErrorCode
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
            Catch exp As Exception
                With PublicVariables.Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = Err.Number
                    .ErrRutine = ClassFullName_ & "Select_For_AutoDoc"
                End With
            Finally
                Cmd_Select_.Dispose()
                Da_.Dispose()
                If Cn_.State = ConnectionState.Open Then Cn_.Close()
            End Try

            ' Never returns Nothing: either the query result or an empty table without columns.
            Return Dt_
        End Function

        ''' <summary>
        ''' Reads one column via Select_By_RowID, a full database round trip. A missing row or a
        ''' NULL link both give -1, and SQL errors propagate from Select_By_RowID.
        ''' </summary>
        Public Function Get_TR_RecPayH(ByVal RowID_ As Long) As Long
            Get_TR_RecPayH = -1
            Dim Dt_ As DataTable
            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                ' GetNumericValue maps a DBNull column to the -1 fallback before Convert.ToInt64.
                Get_TR_RecPayH = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(TR_RecPayH_ID), -1))
            End If
        End Function

        ''' <summary>
        ''' Header ID of a detail row, or -1 when the row is missing; Get_BN_Account_ID,
        ''' Get_BN_Loan_ID and CanEdit depend on it.
        ''' </summary>
        Public Function Get_TR_ChequeRecH_ID(ByVal RowID_ As Long) As Long
            Get_TR_ChequeRecH_ID = -1
            Dim Dt_ As DataTable
            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                Get_TR_ChequeRecH_ID = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(TR_ChequeRecH_ID), -1))
            End If
        End Function

        ''' <summary>
        ''' Delegates to TR_ChequeRecH using the detail's header ID. When the detail is missing, -1
        ''' is passed on as the header ID.
        ''' </summary>
        Public Function Get_BN_Account_ID(ByVal RowID_ As Long) As Long
            Get_BN_Account_ID = -1
            Dim ChequeRedH_ As New TR_ChequeRecH
            ' Two queries run here: one to find the header ID, then the header's own lookup.
            Get_BN_Account_ID = ChequeRedH_.Get_BN_Account_ID(Get_TR_ChequeRecH_ID(RowID_))
        End Function

        ''' <summary>
        ''' Stored receiver account-tree ID, or -1 when the row is missing or the column is NULL
        ''' (Insert_ stores NULL for a -1 argument).
        ''' </summary>
        Public Function Get_AC_AccountTree_ID_Receiver(ByVal RowID_ As Long) As Long
            Get_AC_AccountTree_ID_Receiver = -1
            Dim Dt_ As DataTable
            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                Get_AC_AccountTree_ID_Receiver = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(AC_AccountTree_ID_Receiver), -1))
            End If
        End Function

        ''' <summary>
        ''' Same pattern for the receiver's float account; -1 for a missing row or NULL.
        ''' </summary>
        Public Function Get_AC_AccountFloat_ID_Receiver(ByVal RowID_ As Long) As Long
            Get_AC_AccountFloat_ID_Receiver = -1
            Dim Dt_ As DataTable
            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                Get_AC_AccountFloat_ID_Receiver = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(AC_AccountFloat_ID_Receiver), -1))
            End If
        End Function

        ''' <summary>
        ''' Pay-to type as a Long; -1 covers both a missing row and a NULL column.
        ''' </summary>
        Public Function Get_TR_Fix_ChequePayToType_ID(ByVal RowID_ As Long) As Long
            Get_TR_Fix_ChequePayToType_ID = -1
            Dim Dt_ As DataTable
            Dt_ = Select_By_RowID(RowID_)
            If Dt_.Rows.Count > 0 Then
                Get_TR_Fix_ChequePayToType_ID = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(TR_Fix_ChequePayToType_ID), -1))
            End If
        End Function

        ''' <summary>
        ''' Same two-step delegation as Get_BN_Account_ID, asking the header for its loan link.
        ''' </summary>
        Public Function Get_BN_Loan_ID(ByVal RowID_ As Long) As Long
            Get_BN_Loan_ID = -1
            Dim ChequeRedH_ As New TR_ChequeRecH
            Get_BN_Loan_ID = ChequeRedH_.Get_BN_Loan_ID(Get_TR_ChequeRecH_ID(RowID_))
        End Function

        ''' <summary>
        ''' Decides whether a detail row may be edited. It is refused when the row is missing, when
        ''' its header is tied to an account or loan through TR_ChequeRecH, or when its accounting
        ''' document is locked or belongs to another financial year. When IsShowErrMsg_ is True, the
        ''' reason is shown.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            CanEdit = False
            ' Clears any earlier error so that the ErrDesc shown at ShowErr_ is the one set during
            ' this call.
            PublicVariables.Err_.ClearErr()

            'دریافت مشخصات برگه چک
            Dim ChequeRecD_ As New TR_ChequeRecD
            ' Reads the row through a new instance; this works because Select_By_RowID uses its
            ' own connection and not the instance's Connection.
            Dim Dt_ As DataTable
            Dt_ = ChequeRecD_.Select_By_RowID(RowID_)
            Dim TR_Fix_ChequeRecAction_ID_ As Integer = -1
            Dim TR_ChequeRecH_ID_ As Long = -1
            ' Action and header ID stay -1 if their columns are NULL. An unlisted action leaves
            ' AC_DocH_ID_ at -1 below, so the document checks are skipped.
            If Dt_.Rows.Count > 0 Then
                TR_Fix_ChequeRecAction_ID_ = Convert.ToInt32(GetNumericValue(Dt_.Rows(0)(TR_Fix_ChequeRecAction_ID), -1))
                TR_ChequeRecH_ID_ = Convert.ToInt64(GetNumericValue(Dt_.Rows(0)(TR_ChequeRecH_ID), -1))
            Else
                ' A missing row skips all other checks and returns False with this message.
                PublicVariables.Err_.ErrDesc = "عملیات انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
                GoTo ShowErr_
            End If

            ' A header link to an account (and, in the ElseIf, to a loan) only sets ErrDesc.
            ' Control then falls past the Else to ShowErr_, with CanEdit still False.
            If Get_BN_Account_ID(RowID_) <> -1 Then
                PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            ElseIf Get_BN_Loan_ID(RowID_) <> -1 Then
                PublicVariables.Err_.ErrDesc = "برگه انتخاب شده بصورت اتوماتیک از طریق سیستم بانکداری تولید شده است، امکان ویرایش وجود ندارد"
            Else
                'دریافت مشخصات سند حسابداری مربوط به برگه چک
                Dim Doc_ As New Accounting.AC_DocD
                ' DocH_ is used only when a document is found, to read its financial year.
                Dim DocH_ As New Accounting.AC_DocH
                Dim AC_DocH_ID_ As Long = -1
                Dim DocH_Dt_ As DataTable
                ' The auto-doc type must match the one the document was created with. The
                ' opening-inventory action looks the document up by header ID; every other action
                ' uses the detail RowID, the same keys used in Select_All's joins.
                Select Case TR_Fix_ChequeRecAction_ID_
                    Case Enums.TR_Fix_ChequeRecAction.ChequeOpeningInventory
                        ' Here the lookup key is TR_ChequeRecH_ID_, not RowID_.
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeOpeningBank, TR_ChequeRecH_ID_)
                    Case Enums.TR_Fix_ChequeRecAction.DocumentarySet
                        ' From this case on the key is the detail's own RowID_.
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeDocumentarySet, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.Documentary
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.Coupon, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.Returned
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeReturned, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.BackMoneyBank
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeBackMoneyBank, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.Cancel
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeCancel, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.SendBankCollection
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeSendBank, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.SendBankOrganization
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeSendRelatedBank, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.SendAccessories
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeSendAccessories, RowID_)
                    Case Enums.TR_Fix_ChequeRecAction.MoveAccount
                        AC_DocH_ID_ = Doc_.Get_AC_DocH_ID(Enums.AC_Fix_AutoDoc.ChequeMoveAccount, RowID_)
                End Select

                ' -1 means no document exists for this row and action, so there is nothing to
                ' protect and the row is editable.
                If AC_DocH_ID_ <> -1 Then
                    'انتخاب سال مالی برگه چک
                    DocH_Dt_ = DocH_.Select_By_RowID(AC_DocH_ID_)
                    ' Stays -1 if the document header cannot be read. -1 never equals the current
                    ' year's RowID in the check below, so that case is refused as belonging to
                    ' another year.
                    Dim AC_FinancialYear_ID_ As Long = -1
                    If DocH_Dt_.Rows.Count > 0 Then
                        ' The financial year is read by column name from AC_DocH's table; a NULL
                        ' value gives -1.
                        AC_FinancialYear_ID_ = Convert.ToInt64(GetNumericValue(DocH_Dt_.Rows(0)("AC_FinancialYear_ID"), -1))
                    End If

                    'آیا سند بصورت سیستمی قفل شده است
                    If General.Functions.IsLocked(Enums.GN_Fix_LockedRecordsType.AC_DocH, AC_DocH_ID_, False) Then
                        ' The lock check comes first, so a locked document reports the lock even
                        ' when its year also differs.
                        PublicVariables.Err_.ErrDesc = "سند حسابداری انتخاب شده در دست ویرایش می باشد، امکان ادامه عملیات بر روی این سند وجود ندارد"
                        GoTo ShowErr_
                    ElseIf AC_FinancialYear_ID_ <> PublicVariables.CurrentFinancialYearInfo_.RowID Then
                        'آیا دوره مالی سند با دوره مالی جاری مطابقت دارد
                        PublicVariables.Err_.ErrDesc = "سند انتخاب شده مربوط به دوره مالی جاری نمی باشد، امکان ویرایش وجود ندارد"
                        ' Example: a document in year 7 while the current financial year is 8
                        ' lands here and returns False.
                        GoTo ShowErr_
                    End If
                End If

                ' Reached only when no bank link was found and no document blocked the edit.
                CanEdit = True
            End If

' Every refusal path reaches this label, either by GoTo or by falling through after the bank-link
' checks.
ShowErr_:
            ' The message is shown only for a refusal and only when asked; a True result never
            ' shows anything.
            If CanEdit = False And IsShowErrMsg_ = True Then PublicVariables.Err_.MsgErr()

        End Function

    End Class

End Namespace
