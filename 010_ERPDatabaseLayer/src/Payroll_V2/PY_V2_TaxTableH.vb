Option Explicit On
Imports ERP_Common
Imports System.Data.SqlClient
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Namespace Payroll_V2
    ''' <summary>
    ''' Data access for the PY_V2_TaxTableH table. Insert_, Update_ and Delete_ run on the caller's
    ''' Connection_ and Transaction_, while every select method opens and closes its own connection
    ''' from PublicVariables.CnString. Failures are written into PublicVariables.Err_. The write
    ''' methods and the scalar lookups then return their default result, but the DataTable selects
    ''' rethrow the exception.
    ''' </summary>
    Public Class PY_V2_TaxTableH
        ''' <summary>
        ''' Prefix that each catch block joins with its method name to fill Err_.ErrRutine, for
        ''' example "...PY_V2_TaxTableH.Update_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Payroll.PY_V2_TaxTableH."

#Region "Fields"
        ''' <summary>
        ''' Passed to SQL_Builder by the insert, update, delete and Select_By_RowID methods.
        ''' Select_All, IsUnique_RowName and Get_RowName spell the table name literally in their
        ''' SQL, so a rename has to change both places.
        ''' </summary>
        Public Const TableName_ As String = "PY_V2_TaxTableH"
        ''' <summary>
        ''' رديف - کليد - فيلد متني (نام جدول)+آی دی(عددی)
        ''' </summary>
        Public Const RowID As String = "RowID"
        ''' <summary>
        ''' These column-name constants are the entries of the Fields arrays below, so each one must
        ''' match a database column exactly.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const PY_V2_Fix_TaxGroup_ID As String = "PY_V2_Fix_TaxGroup_ID"
        Public Const RowName As String = "RowName"
        Public Const FDate As String = "FDate"
        ''' <summary>
        ''' MDate holds the Gregorian Date that FarsiDate.En_Date produces from FDate. Insert_ and
        ''' Update_ always write the two together, which keeps them in step.
        ''' </summary>
        Public Const MDate As String = "MDate"
        Public Const IsActive As String = "IsActive"
        Public Const RowDesc As String = "RowDesc"
        Public Const InsertedBy As String = "InsertedBy"
        Public Const UpdatedBy As String = "UpdatedBy"
        Public Const FDateInsert As String = "FDateInsert"
        Public Const FDateUpdate As String = "FDateUpdate"
        Public Const FTimeInsert As String = "FTimeInsert"
        Public Const FTimeUpdate As String = "FTimeUpdate"
        ''' <summary>
        '''  تاريخ و زمان ثبت رکورد بر اساس ساعت سرور 
        '''  لينک با جدول تنظيمات عمومي و فراخواني فانکشن   SHED_GN_Select_CurrentDateTime_Server()
        ''' </summary>
        Public Const InsertServerDateTime As String = "InsertServerDateTime"
        ''' <summary>
        '''  تاريخ و زمان بروزرساني رکورد بر اساس ساعت سرور 
        ''' </summary>
        Public Const UpdateServerDateTime As String = "UpdateServerDateTime"
        ''' <summary>
        ''' RowUpdateVersion 
        '''  بايد به صورت خودکار يکي زياد شود
        ''' </summary>
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        ''' <summary>
        '''  برای ذخیره کردن عدد اتفاقی که هنگام درج رکورد توسط برنامه کلاینت تولید میشود
        ''' </summary>
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Propeties"
        ''' <summary>
        ''' Used only by Insert_, Update_ and Delete_. The select and check methods never enlist in
        ''' this transaction; they read through a separate connection.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Private Connection_ As SqlConnection

        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property
        ''' <summary>
        ''' The class never opens or closes this connection, so the caller must open it before
        ''' calling a write method.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property

        ''' <summary>
        ''' Constructor for write work. Under SqlClient rules, a non-Nothing _Transaction must
        ''' belong to _Connection.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub
        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. That is enough for the select and check
        ''' methods. A write method then fails at ExecuteNonQuery, lands in the generic catch and
        ''' returns False.
        ''' </summary>
        Public Sub New()
        End Sub
#End Region

#Region "insert update delete"
        ''' <summary>
        ''' -- نام توابع و خصوصيات همانند نامگذاري فيلدهاي اين جدول در پايگاه داده است
        ''' </summary>
        ''' <returns>
        ''' در صورتي که عمليات درج با موفقيت انجام شود مقدار بازگشتي تابع برابر درج True     در غير اينصورت برابر   False   خواهد بود 
        ''' </returns>
        Public Function Insert_(ByVal PY_V2_Fix_TaxGroup_ID_ As Int32, _
                                ByVal RowName_ As String, _
                                ByVal FDate_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String _
                               ) As Boolean

            ' Becomes True only when ExecuteNonQuery returns without throwing. The number of
            ' affected rows is not checked.
            Dim mTrue As Boolean = False
            ' Created up front so the Finally block always has a command to dispose, even if an
            ' earlier step throws.
            Dim Comm As New SqlCommand

            Try
                ' Any exception from the date conversion is caught below, and Insert_ returns
                ' False with Err_ filled in.
                Dim MDate_ As Date = FarsiDate.En_Date(FDate_)
                ' The company and the inserting user come from global session state rather than
                ' parameters, so a row is always stamped with the current company and user.
                Dim GN_Company_ID_ As Int32 = PublicVariables.CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                ' The insert date string and time are produced in this process at call time.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' Fields and Values are parallel arrays: Fields(i) names the column that receives
                ' Values(i). Adding a column therefore means adding it at the same position in
                ' both. IsActive, RowUpdateVersion and InsertServerDateTime are not supplied on
                ' insert.
                Dim Fields() As Object = {GN_Company_ID, _
                                          PY_V2_Fix_TaxGroup_ID, _
                                          RowName, _
                                          FDate, _
                                          MDate, _
                                          RowDesc, _
                                          UniqueIdentifierValue, _
                                          InsertedBy, _
                                          FDateInsert, _
                                          FTimeInsert _
                                         }
                Dim Values() As Object = {GN_Company_ID_, _
                                          PY_V2_Fix_TaxGroup_ID_, _
                                          RowName_, _
                                          FDate_, _
                                          MDate_, _
                                          RowDesc_, _
                                          UniqueIdentifierValue_, _
                                          InsertedBy_, _
                                          FDateInsert_, _
                                          FTimeInsert_ _
                                         }
                ' Replaces Comm with the command that the builder makes from the parallel arrays.
                Comm = SQL_Builder.Build_Insert_Command(TableName_, Fields, Values)
                Comm.Connection = Connection_
                Comm.Transaction = Transaction_
                Comm.ExecuteNonQuery()

                ' Reached only if no exception occurred before this point.
                mTrue = True

            Catch Ex As SqlException
                ' For SQL errors, ErrNumber is stored as text that joins the VB Err.Number and the
                ' SqlException ErrorCode with "/".
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch Ex As Exception
                ' For other exceptions, the description and number come from the VB Err object.
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Comm.Dispose()
            End Try

            ' A False result means the caller should read PublicVariables.Err_ for the reason.
            Return mTrue
        End Function


        ''' <summary>
        ''' -- نام توابع و خصوصيات همانند نامگذاري فيلدهاي اين جدول در پايگاه داده است
        ''' </summary>
        ''' <returns>
        ''' در صورتي که عمليات ويرايش با موفقيت انجام شود مقدار بازگشتي تابع برابر درج True     در غير اينصورت برابر   False   خواهد بود
        ''' </returns>
        Public Function Update_(ByVal RowID_ As Int64, _
                                ByVal PY_V2_Fix_TaxGroup_ID_ As Int32, _
                                ByVal RowName_ As String, _
                                ByVal FDate_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal IsActive_ As Boolean _
                               ) As Boolean
            ' Same contract as Insert_: True only if the command runs without an exception.
            Dim mTrue As Boolean = False
            Dim Comm As New SqlCommand

            Try
                Dim MDate_ As Date = FarsiDate.En_Date(FDate_)
                ' The updater comes from the session's current user, not from a parameter.
                Dim UpdatedBy_ As Int32 = PublicVariables.CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' This value is the "<<Sql_Keyword>>" marker followed by an SQL expression rather
                ' than a literal date. How it reaches the SQL depends on
                ' SQL_Builder.Build_Update_Command.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                ' The expression reads the row's current RowUpdateVersion, so each update raises
                ' it by one, for example from 3 to 4.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                ' GN_Company_ID, InsertedBy, the insert date and time, and UniqueIdentifierValue
                ' are absent here, so an update leaves them unchanged. IsActive can only be set
                ' through this method.
                Dim Fields() As Object = {PY_V2_Fix_TaxGroup_ID, _
                                          RowName, _
                                          FDate, _
                                          MDate, _
                                          IsActive, _
                                          RowDesc, _
                                          UpdatedBy, _
                                          FDateUpdate, _
                                          FTimeUpdate, _
                                          UpdateServerDateTime, _
                                          RowUpdateVersion _
                                         }
                Dim Values() As Object = {PY_V2_Fix_TaxGroup_ID_, _
                                          RowName_, _
                                          FDate_, _
                                          MDate_, _
                                          IsActive_, _
                                          RowDesc_, _
                                          UpdatedBy_, _
                                          FDateUpdate_, _
                                          FTimeUpdate_, _
                                          UpdateServerDateTime_, _
                                          RowUpdateVersion_ _
                                         }
                ' The WHERE text names @RowID, and its value is added after the builder returns
                ' the command. If no row matches, zero rows change and the method still returns
                ' True.
                Comm = SQL_Builder.Build_Update_Command(TableName_, Fields, Values, "(RowID = @RowID)")
                Comm.Connection = Connection_
                Comm.Transaction = Transaction_

                ' Must be added to the command the builder returned, because the original Comm
                ' instance was replaced.
                Comm.Parameters.AddWithValue("@RowID", RowID_)

                Comm.ExecuteNonQuery()

                mTrue = True

            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Comm.Dispose()
            End Try

            Return mTrue
        End Function


        ''' <summary>
        ''' بر اساس ليست فيلدهاي ارسالي رکورد حذف مي شود
        ''' </summary>
        ''' <returns>
        ''' در صورتي که عمليات درج با موفقيت انجام شود مقدار بازگشتي تابع برابر درج True     در غير اينصورت برابر   False   خواهد بود
        ''' </returns>
        Public Function Delete_(ByVal RowID_ As Int64) As Boolean
            Dim mTrue As Boolean = False
            Dim Comm As New SqlCommand

            Try
                ' RowID is the only field handed to the delete builder, so exactly the one row
                ' with that key is targeted. A missing row still yields True.
                Dim Fields() As Object = {RowID}
                Dim Values() As Object = {RowID_}
                Comm = SQL_Builder.Build_Delete_Command(TableName_, Fields, Values)
                Comm.Connection = Connection_
                Comm.Transaction = Transaction_

                Comm.ExecuteNonQuery()
                mTrue = True

            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Comm.Dispose()
            End Try

            Return mTrue
        End Function

#End Region


#Region "SELECT"
        ''' <summary>
        ''' Uses a fresh connection, not Connection_. Errors are recorded in Err_ and then rethrown,
        ''' so callers such as CanEdit receive the exception instead of an empty table.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Int64) As DataTable
            Dim Dt_ As New DataTable

            Dim Ds As New DataSet
            Dim Adapt As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Comm As New SqlCommand
            Try
                Cn.Open()
                ' The filter text names @RowID, and its value is added two lines below.
                Comm = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Comm.Connection = Cn
                Comm.Parameters.AddWithValue("@RowID", RowID_)

                Adapt.SelectCommand = Comm
                ' Fill creates the result table even when no row matches, so Tables(0) then has
                ' zero rows. CanEdit and CanDelete depend on that.
                Adapt.Fill(Ds)
            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw
            Finally
                Comm.Dispose()
                Adapt.Dispose()
                ' The connection is closed only if it opened, because Cn.Open itself may be what
                ' failed.
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Where_ and SortFileds_ are appended to the SQL as raw text. Where_ must therefore begin
        ''' with "AND" (or be empty), and SortFileds_ must not be Nothing, because .Trim is called
        ''' on it.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim Ds As New DataSet
            Dim Adapt As New SqlDataAdapter
            Dim Cn As New SqlConnection(PublicVariables.CnString)
            Dim Comm As New SqlCommand

            Try
                Dim mIsActive As String = ""
                ' Maps the enum to an extra AND clause on the inner query. All adds nothing and
                ' returns both active and inactive rows.
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        mIsActive = ""
                    Case ERP_Common.Enums.IsActive.IsActive_Yes
                        mIsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.IsActive_No
                        mIsActive = "and (A.IsActive=0)"
                End Select

                Dim Query_1 As String = ""
                Query_1 &= "SELECT A.*" & vbCrLf
                ' LEFT JOINs keep rows whose tax group or users have no match; those rows return
                ' NULL in the _N display columns.
                Query_1 &= ",FTG.Caption_1 AS PY_V2_Fix_TaxGroup_ID_N" & vbCrLf
                Query_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                Query_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                Query_1 &= "FROM PY_V2_TaxTableH A " & vbCrLf
                Query_1 &= "LEFT JOIN PY_V2_Fix_TaxGroup FTG ON A.PY_V2_Fix_TaxGroup_ID = FTG.RowID" & vbCrLf
                Query_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                Query_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' The always-true condition lets each following optional clause start with AND.
                Query_1 &= "WHERE (1=1)" & vbCrLf
                Query_1 &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                Query_1 &= "" & mIsActive & vbCrLf
                Dim Query_2 As String = ""
                ' The batch reads with READ UNCOMMITTED, so it can return rows that other
                ' transactions have not committed yet.
                Query_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Query_2 &= "SELECT * FROM " & vbCrLf
                ' The inner query is wrapped as derived table Q, so the caller's Where_ and sort
                ' text can refer to alias columns such as InsertedBy_N as well as table columns.
                Query_2 &= "(" & Query_1 & ")Q" & vbCrLf
                Query_2 &= "WHERE (1=1) " & vbCrLf
                Query_2 &= "" & Where_ & vbCrLf
                ' A blank SortFileds_ falls back to ascending RowID order.
                If SortFileds_.Trim.Length > 0 Then
                    Query_2 &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    Query_2 &= "ORDER BY RowID ASC" & vbCrLf
                End If
                Cn.Open()
                Comm.Connection = Cn
                Comm.CommandType = CommandType.Text
                Comm.CommandText = Query_2
                ' Rows are limited to the session's current company through a parameter, not
                ' through Where_.
                Comm.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                Adapt.SelectCommand = Comm
                Adapt.Fill(Ds)
            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw
            Finally
                Comm.Dispose()
                Adapt.Dispose()
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return Ds.Tables(0)
        End Function

        ''' <summary>
        ''' Counts other rows of the current company whose RowName equals the given name or its
        ''' GetFarsi or GetArabic form. RowID_ is excluded so that an edited record does not clash
        ''' with itself. For a new record, pass a RowID_ that no row has.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Int64) As Boolean

            Dim RetVal As Boolean = False
            Dim Cnpublic As New SqlConnection(PublicVariables.CnString)
            Dim Comm As New SqlCommand
            Dim CommandText As String
            Try
                CommandText = ""
                CommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText &= "SELECT COUNT(*) " & vbCrLf
                CommandText &= "FROM PY_V2_TaxTableH A" & vbCrLf
                CommandText &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                CommandText &= "AND ((A.RowName = @RowName)" & vbCrLf
                CommandText &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                CommandText &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                CommandText &= "AND (A.RowID <> @RowID)" & vbCrLf
                CommandText &= "" & vbCrLf

                Cnpublic.Open()


                Comm.Connection = Cnpublic
                ' SqlCommand.CommandTimeout is in seconds, so this allows 2000 seconds.
                Comm.CommandTimeout = 2 * 1000
                Comm.CommandType = CommandType.Text
                Comm.CommandText = CommandText
                With Comm
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", WelmeviaValidation.Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", WelmeviaValidation.Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' COUNT(*) is converted to a number, with 0 as the fallback value.
                Dim RecordsCount As Int64 = WelmeviaValidation.Validating.GetNumericValue(Comm.ExecuteScalar(), 0)
                ' Unique only when no other row matched. If an exception occurs, RetVal stays
                ' False, so a failed check reads as not unique.
                If RecordsCount = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If
            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Comm = Nothing
                If Cnpublic.State = ConnectionState.Open Then Cnpublic.Close()
            End Try
            Return RetVal
        End Function


        ''' <summary>
        ''' Looks up the name by RowID alone, with no company filter. Returns "" when no row exists,
        ''' when RowName is NULL, or after an error.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Int64) As String

            Dim RetVal As String = ""
            Dim Cnpublic As New SqlConnection(PublicVariables.CnString)
            Dim Comm As New SqlCommand
            Dim CommandText As String
            Try
                CommandText = ""
                CommandText &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                CommandText &= "SELECT A.RowName " & vbCrLf
                CommandText &= "FROM PY_V2_TaxTableH A" & vbCrLf
                CommandText &= "WHERE (A.RowID = @RowID)" & vbCrLf
                CommandText &= "" & vbCrLf

                Cnpublic.Open()


                Comm.Connection = Cnpublic
                Comm.CommandTimeout = 2 * 1000
                Comm.CommandType = CommandType.Text
                Comm.CommandText = CommandText
                With Comm
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' GetStringValue turns a missing or NULL scalar into the default "".
                RetVal = WelmeviaValidation.Validating.GetStringValue(Comm.ExecuteScalar(), "")
            Catch Ex As SqlException
                PublicVariables.Err_.ErrDesc = Ex.Message
                PublicVariables.Err_.ErrNumber = Err.Number & "/" & Ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Catch Ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = Err.Number
                PublicVariables.Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Finally
                Comm = Nothing
                If Cnpublic.State = ConnectionState.Open Then Cnpublic.Close()
            End Try
            Return RetVal
        End Function

        ''' <summary>
        ''' Checks only that the row still exists. Err_ is cleared first so that any message left
        ''' afterwards comes from this check. A database error raised by Select_By_RowID propagates
        ''' out of this method instead of returning False.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False

            PublicVariables.Err_.ClearErr()

            Dim Dt_ As DataTable = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                RetVal = True
            End If

            ' The error message is shown only when the check failed and the caller asked for it.
            If Not RetVal And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return RetVal
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a delete-specific message. No other conditions
        ''' block deletion here.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Int64, ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False

            PublicVariables.Err_.ClearErr()

            Dim Dt_ As DataTable = Select_By_RowID(RowID_)
            If Dt_.Rows.Count = 0 Then
                PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                RetVal = True
            End If

            ' The delete message is shown only when the row is missing and IsShowErrMsg_ is True.
            If Not RetVal And IsShowErrMsg_ Then PublicVariables.Err_.MsgErr()
            Return RetVal
        End Function
#End Region

    End Class
End Namespace
