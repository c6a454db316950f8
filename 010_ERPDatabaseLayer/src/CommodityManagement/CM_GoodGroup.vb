Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports ERP_Common
Imports ERP_Common.Enums
Imports WelmeviaLibrary.WelmeviaValidation

Namespace CommodityManagement
    ''' <summary>
    ''' Handles data access for goods groups of the current company. Writes run on the Transaction
    ''' and Connection a caller supplies, while reads open their own connection from
    ''' PublicVariables.CnString. The write methods and the two scalar lookups store any failure in
    ''' PublicVariables.Err_ and report it only through their return value. The two select methods
    ''' store the failure and then rethrow it.
    ''' </summary>
    Public Class CM_GoodGroup

#Region "Constants"

        ''' <summary>
        ''' Prefix joined with each method name to fill Err_.ErrRutine, so a failure in Insert_ is
        ''' recorded as "ERP_DatabaseLayer.CommodityManagement.CM_GoodGroup.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.CommodityManagement.CM_GoodGroup."

        Public Const TableName_ As String = "CM_GoodGroup"

        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const CM_Fix_InventoryValuationMethod_ID As String = "CM_Fix_InventoryValuationMethod_ID"
        Public Const RowName As String = "RowName"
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
        Public Const RowUpdateVersion As String = "RowUpdateVersion"
        Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Used by Insert_, Update_ and Delete_. The class only assigns it to commands and never
        ''' commits, rolls back or disposes it, so the caller owns its lifetime.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        ''' <summary>
        ''' Connection for the write methods. They never open or close it, so it must already be
        ''' open, and must belong to the same transaction, before any write is called.
        ''' </summary>
        Private Connection_ As SqlConnection
        Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        ''' <summary>
        ''' Binds the instance to a caller's transaction and connection so that several writes can
        ''' share one unit of work.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Transaction and Connection as Nothing. Such an instance can still use the select
        ''' and lookup methods, which open their own connection, but the properties must be set
        ''' before any write.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Insert"

        ''' <summary>
        ''' Adds a goods group row stamped with the current company and user, and returns True once
        ''' the command runs. Any exception is caught, stored in PublicVariables.Err_ and turned
        ''' into False, so callers must check the result instead of expecting an exception.
        ''' </summary>
        Public Function Insert_(ByVal CM_Fix_InventoryValuationMethod_ID_ As Integer, ByVal RowName_ As String, ByVal RowDesc_ As String _
                                , ByVal UniqueIdentifierValue_ As String) As Boolean

            Const ThisMethodName As String = ClassFullName_ & "Insert_"

            Dim Result As Boolean = False
            Dim oCommand As New SqlCommand

            Try

                ' Company and user come from the session state in PublicVariables rather than from
                ' parameters, so the row is always stamped with whoever is logged in.
                Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)

                Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                ' Date and time are stored as formatted strings from FarsiDate.strFarsiDate and
                ' MyFormatTime, read from the client clock at call time.
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

                ' Names and values are paired by position, so both arrays must keep the same order
                ' and length. Adding a column to one list but not the other shifts every later
                ' value onto the wrong column.
                Dim ParamNames_() As Object = {GN_Company_ID, CM_Fix_InventoryValuationMethod_ID, RowName, RowDesc, UniqueIdentifierValue _
                                                   , InsertedBy, FDateInsert, FTimeInsert}

                Dim ParamValues_() As Object = {GN_Company_ID_, CM_Fix_InventoryValuationMethod_ID_, RowName_, RowDesc_, UniqueIdentifierValue_ _
                                                , InsertedBy_, FDateInsert_, FTimeInsert_}

                oCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ParamNames_, ParamValues_)

                oCommand.Connection = Connection_
                oCommand.Transaction = Transaction_
                ' Writes may run for up to 300 seconds before timing out; the reads below allow
                ' 2000.
                oCommand.CommandTimeout = 300
                oCommand.ExecuteNonQuery()

                ' Reached only when ExecuteNonQuery returns without an exception; the number of
                ' affected rows is not checked.
                Result = True

            Catch ex As SqlException
                ' For SQL errors the stored number joins the VB Err.Number and the exception's
                ' ErrorCode with a slash, so both codes survive in one string.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Finally
                oCommand.Dispose()
            End Try

            Return Result

        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Rewrites the editable columns of the row whose RowID equals RowID_, stamps the current
        ''' user and time, and raises the row version. GN_Company_ID, the insert stamps and
        ''' UniqueIdentifierValue are left untouched. Returns True even when no row matched, because
        ''' ExecuteNonQuery raises no exception when it affects zero rows.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long _
                                , ByVal CM_Fix_InventoryValuationMethod_ID_ As Integer _
                                , ByVal RowName_ As String _
                                , ByVal RowDesc_ As String _
                                , ByVal IsActive_ As Boolean) As Boolean

            Const ThisMethodName As String = ClassFullName_ & "Update_"

            Dim Result As Boolean = False
            Dim oCommand As New SqlCommand

            Try
                Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
                ' This value and the next are SQL text marked with the "<<Sql_Keyword>>" prefix,
                ' not plain data, and they go to the builder in the same arrays as the ordinary
                ' values.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                ' The text is built from the column constant, giving "<<Sql_Keyword>>
                ' (RowUpdateVersion + 1) ", so it names the stored column itself rather than a
                ' version number known on the client.
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (" & RowUpdateVersion & " + 1) "                     ' RowUpdateVersion + 1 

                Dim ParamNames_() As Object = {CM_Fix_InventoryValuationMethod_ID _
                                         , RowName _
                                         , IsActive _
                                         , RowDesc _
                                         , UpdatedBy _
                                         , FDateUpdate _
                                         , FTimeUpdate _
                                         , UpdateServerDateTime _
                                         , RowUpdateVersion}

                Dim ParamValues_() As Object = {CM_Fix_InventoryValuationMethod_ID_ _
                                                , RowName_ _
                                                , IsActive_ _
                                                , RowDesc_ _
                                                , UpdatedBy_ _
                                                , FDateUpdate_ _
                                                , FTimeUpdate_ _
                                                , UpdateServerDateTime_ _
                                                , RowUpdateVersion_}

                ' The filter refers to @RowID, which is bound on the returned command only a few
                ' lines below. That parameter must be added before ExecuteNonQuery, or the
                ' statement fails with an undeclared variable.
                oCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ParamNames_, ParamValues_, "(" & RowID & " = @" & RowID & ")")
                oCommand.Connection = Connection_
                oCommand.Transaction = Transaction_
                oCommand.CommandTimeout = 300

                oCommand.Parameters.AddWithValue("@" & RowID, RowID_)
                oCommand.ExecuteNonQuery()

                Result = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Finally
                oCommand.Dispose()
            End Try

            Return Result

        End Function

#End Region

#Region "Delete"

        ''' <summary>
        ''' Removes the row with the given RowID through the builder's delete command. Like the
        ''' other writes, it returns True whenever execution raises nothing, even if no row had that
        ''' ID, and returns False with Err_ filled otherwise.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Const ThisMethodName As String = ClassFullName_ & "Delete_"

            Dim Result As Boolean = False
            Dim oCommand As New SqlCommand

            Try
                Dim ParamNames_() As Object = {RowID}
                Dim ParamValues_() As Object = {RowID_}
                oCommand = WelmeviaLibrary.WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ParamNames_, ParamValues_)
                oCommand.Connection = Connection_
                oCommand.Transaction = Transaction_
                oCommand.CommandTimeout = 300
                oCommand.ExecuteNonQuery()

                Result = True

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Finally
                oCommand.Dispose()
            End Try

            Return Result

        End Function

#End Region

#Region "SelectAll"

        ''' <summary>
        ''' دریافت محتویات جدول
        ''' </summary>
        ''' <returns>دیتاتیبل</returns>
        ''' <remarks></remarks>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            ' Reads the single row with the given RowID on a fresh connection from
            ' PublicVariables.CnString, ignoring the Transaction and Connection properties, and is
            ' not limited to the current company.
            Const ThisMethodName As String = ClassFullName_ & "Select_By_RowID"

            Dim MyDataSet_ As New DataSet
            Dim MyDataAdapter_ As New SqlDataAdapter
            Dim MyConnection_ As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand_ As New SqlCommand

            Try
                MyConnection_.Open()

                ' RowID_ reaches the query only as the @RowID parameter bound below, never as text
                ' inside the filter.
                MyCommand_ = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)

                MyCommand_.Connection = MyConnection_
                MyCommand_.CommandTimeout = 2000

                MyCommand_.Parameters.AddWithValue("@RowID", RowID_)

                MyDataAdapter_.SelectCommand = MyCommand_
                ' Fill creates a table even for a query that returns zero rows, so an unknown ID
                ' yields an empty table rather than Nothing.
                MyDataAdapter_.Fill(MyDataSet_)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName
                ' The error is recorded for the rest of the program and then rethrown, so the
                ' Return below runs only on success.
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName
                Throw

            Finally
                MyCommand_.Dispose()
                MyDataAdapter_.Dispose()

                ' Closes only when Open succeeded; if Open itself threw, the connection is not
                ' open and nothing is closed.
                If MyConnection_.State = ConnectionState.Open Then
                    MyConnection_.Close()
                End If

            End Try

            Return MyDataSet_.Tables(0)

        End Function

        ''' <summary>
        ''' Returns the current company's goods groups, with display names for the valuation method
        ''' and for the inserting and updating users. Results can be narrowed by active status, by
        ''' caller filter text and by a caller sort.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Const ThisMethodName As String = ClassFullName_ & "Select_All"

            Dim MyDataSet_ As New DataSet
            Dim MyDataAdapter_ As New SqlDataAdapter
            Dim MyConnection_ As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand_ As New SqlCommand

            Try
                Dim wIsActive As String = ""
                ' Maps the enum to extra filter text: for example, IsActive_True appends "and
                ' (A.IsActive=1)". All_IsActiveStatus, or any value not listed, appends nothing,
                ' so every status is returned.
                Select Case IsActive_
                    Case Enums.IsActive.All_IsActiveStatus
                        wIsActive = ""
                    Case Enums.IsActive.IsActive_True
                        wIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.IsActive_False
                        wIsActive = "and (A.IsActive=0)"
                End Select

                Dim _QueryBuilder As New StringBuilder

                _QueryBuilder.Append("SELECT A.*" & vbNewLine)
                ' Columns ending in _N carry captions or user names for display next to the
                ' matching ID columns of A.
                _QueryBuilder.Append(",FIVM.Caption AS CM_Fix_InventoryValuationMethod_ID_N" & vbNewLine)
                _QueryBuilder.Append(",U1.RowName AS InsertedBy_N" & vbNewLine)
                _QueryBuilder.Append(",U2.RowName AS UpdatedBy_N" & vbNewLine)
                _QueryBuilder.Append("FROM CM_GoodGroup A " & vbNewLine)

                ' LEFT JOINs keep groups whose method or user ID has no match; for those rows the
                ' _N columns come back NULL.
                _QueryBuilder.Append("LEFT JOIN CM_Fix_InventoryValuationMethod FIVM ON A.CM_Fix_InventoryValuationMethod_ID = FIVM.RowID" & vbNewLine)

                _QueryBuilder.Append("LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbNewLine)
                _QueryBuilder.Append("LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbNewLine)


                _QueryBuilder.Append("WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine)
                _QueryBuilder.Append(wIsActive & vbNewLine)

                Dim _Query As String = ""
                ' READ UNCOMMITTED lets the read skip waiting on locks held by other transactions,
                ' at the cost of possibly seeing their uncommitted changes.
                _Query = _Query & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _Query = _Query & "SELECT * FROM " & vbNewLine
                ' Wrapping the inner query as derived table Q lets Where_ and SortFileds_ use the
                ' _N aliases, which a WHERE inside the inner query could not reference.
                _Query = _Query & "(" & _QueryBuilder.ToString & ")Q" & vbNewLine
                ' "(1=1)" lets Where_ be appended unchanged, so a non-empty Where_ must begin with
                ' AND or OR, for example "AND IsActive = 1". An empty Where_ adds nothing.
                _Query = _Query & "WHERE (1=1) " & vbNewLine
                _Query = _Query & Where_ & vbNewLine
                ' A blank SortFileds_ leaves the rows unsorted. Nothing makes Trim throw, and that
                ' exception is recorded and rethrown like any other.
                If SortFileds_.Trim.Length > 0 Then
                    _Query = _Query & "ORDER BY " & SortFileds_ & vbNewLine
                End If
                _Query = _Query & vbNewLine

                MyConnection_.Open()

                MyCommand_.Connection = MyConnection_
                MyCommand_.CommandTimeout = 2000

                MyCommand_.CommandType = CommandType.Text
                MyCommand_.CommandText = _Query
                ' The company filter is always applied through this parameter, whatever Where_
                ' contains.
                MyCommand_.Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)

                MyDataAdapter_.SelectCommand = MyCommand_
                MyDataAdapter_.Fill(MyDataSet_)

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName
                Throw

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName
                Throw

            Finally
                MyCommand_.Dispose()
                MyDataAdapter_.Dispose()

                If MyConnection_.State = ConnectionState.Open Then
                    MyConnection_.Close()
                End If

            End Try

            Return MyDataSet_.Tables(0)

        End Function

#End Region

#Region "IsUnique_RowName"

        ''' <summary>
        ''' بررسی یکتا بودن نام گروه کالا
        ''' </summary>
        ''' <returns>True: نام تکراری نیست</returns>
        ''' <remarks></remarks>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean

            ' Counts rows of the current company whose RowName equals the given name or either of
            ' the forms returned by GetFarsi and GetArabic, then reports True only when none
            ' exist.
            Const ThisMethodName As String = ClassFullName_ & "IsUnique_RowName"

            Dim Result As Boolean = False
            Dim MyConnection_ As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand_ As New SqlCommand

            Try
                Dim _Query As String = ""
                _Query = _Query & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _Query = _Query & "SELECT COUNT(*) " & vbNewLine
                _Query = _Query & "FROM CM_GoodGroup A" & vbNewLine
                _Query = _Query & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbNewLine
                _Query = _Query & "AND ((A.RowName = @RowName)" & vbNewLine
                _Query = _Query & "OR (A.RowName = @RowName_Farsi)" & vbNewLine
                _Query = _Query & "OR (A.RowName = @RowName_Arabic))" & vbNewLine
                ' Excluding the row's own ID lets an edit keep its current name. When checking a
                ' new row, pass an ID that no existing row has.
                _Query = _Query & "AND (A.RowID <> @RowID)" & vbNewLine
                _Query = _Query & vbNewLine

                MyConnection_.Open()

                MyCommand_.Connection = MyConnection_
                MyCommand_.CommandTimeout = 2000
                MyCommand_.CommandType = CommandType.Text
                MyCommand_.CommandText = _Query

                With MyCommand_
                    .Parameters.AddWithValue("@GN_Company_ID", PublicVariables.CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))

                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' A count of zero, or the default 0 handed to GetNumericValue, means the name is
                ' free.
                If CLng(GetNumericValue(MyCommand_.ExecuteScalar, 0)) = 0 Then
                    Result = True
                Else
                    Result = False
                End If

            Catch ex As SqlException
                ' On any error Result stays False, so a failed check reports the name as already
                ' taken.
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Finally
                MyCommand_ = Nothing

                If MyConnection_.State = ConnectionState.Open Then
                    MyConnection_.Close()
                End If

            End Try

            Return Result

        End Function

#End Region

#Region "Get_CM_Fix_InventoryValuationMethod_ID"

        ''' <summary>
        ''' استخراج روش ارزش گذاری موجودی برای یک گروه کالایی
        ''' </summary>
        ''' <returns>-1: Error or Not Found</returns>
        ''' <remarks></remarks>
        Public Function Get_CM_Fix_InventoryValuationMethod_ID(ByVal RowID_ As Long) As Integer

            ' Looks up the valuation method ID of one goods group by RowID, without filtering by
            ' company, and returns -1 when the lookup finds nothing or fails.
            Const ThisMethodName As String = ClassFullName_ & "Get_CM_Fix_InventoryValuationMethod_ID"

            Dim Result As Integer = -1
            Dim MyConnection_ As New SqlConnection(PublicVariables.CnString)
            Dim MyCommand_ As New SqlCommand

            Try
                Dim _Query As String = ""
                _Query = _Query & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbNewLine
                _Query = _Query & "SELECT A.CM_Fix_InventoryValuationMethod_ID " & vbNewLine
                _Query = _Query & "FROM CM_GoodGroup A" & vbNewLine
                _Query = _Query & "WHERE (A.RowID = @RowID)" & vbNewLine
                _Query = _Query & vbNewLine

                MyConnection_.Open()

                MyCommand_.Connection = MyConnection_
                MyCommand_.CommandTimeout = 2000
                MyCommand_.CommandType = CommandType.Text
                MyCommand_.CommandText = _Query

                MyCommand_.Parameters.AddWithValue("@RowID", RowID_)

                ' The fallback -1 is handed to GetNumericValue for the scalar result. An exception
                ' leaves Result at its initial -1 as well, so the two cases cannot be told apart
                ' by the return value alone.
                Result = CInt(GetNumericValue(MyCommand_.ExecuteScalar, -1))

            Catch ex As SqlException
                PublicVariables.Err_.ErrDesc = ex.Message
                PublicVariables.Err_.ErrNumber = CStr(Err.Number) & "/" & ex.ErrorCode
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Catch ex As Exception
                PublicVariables.Err_.ErrDesc = Err.Description
                PublicVariables.Err_.ErrNumber = CStr(Err.Number)
                PublicVariables.Err_.ErrRutine = ThisMethodName

            Finally
                ' The command is only dropped here, while the connection is closed whenever it was
                ' opened, matching the cleanup in IsUnique_RowName.
                MyCommand_ = Nothing

                If MyConnection_.State = ConnectionState.Open Then
                    MyConnection_.Close()
                End If

            End Try

            Return Result

        End Function

#End Region

    End Class

End Namespace
