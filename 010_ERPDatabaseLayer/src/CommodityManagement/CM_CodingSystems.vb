Imports ERP_DatabaseLayer.CommodityManagement
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Data
Imports ERP_Common
Imports ERP_Common.Enums
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder

Namespace CommodityManagement
    ''' <summary>
    ''' Data access for the CM_CodingSystems table. Insert_, Update_, Update_IsDefault and Delete_
    ''' run on the Connection and Transaction supplied by the caller. The Select and Get methods
    ''' open their own connection from CnString. No method rethrows: failures are written to Err_
    ''' and the method returns its default result.
    ''' </summary>
    Public Class CM_CodingSystems
        Inherits Object

        ''' <summary>
        ''' Prefix joined with the method name to fill Err_.ErrRutine, so each logged error names
        ''' the class and routine it came from.
        ''' </summary>
        Private Const ClassFullName_ = "ERP_DatabaseLayer.CommodityManagement.CM_CodingSystems."
        'TableName
        Public Const TableName_ = "CM_CodingSystems"

        'Fields Of Table
        Public Const RowID = "RowID" 'bigint
        ''' <summary>
        ''' Column-name constants used to build the field arrays passed to SQL_Builder. The trailing
        ''' comments give each column's SQL type.
        ''' </summary>
        Public Const GN_Company_ID = "GN_Company_ID" 'bigint
        Public Const RowName = "RowName" 'nvarchar
        Public Const IsDefault = "IsDefault" 'bit
        Public Const IsActive = "IsActive" 'bit
        Public Const RowDesc = "RowDesc" 'nvarchar
        Public Const InsertedBy = "InsertedBy" 'int
        Public Const UpdatedBy = "UpdatedBy" 'int
        Public Const FDateInsert = "FDateInsert" 'nchar
        Public Const FDateUpdate = "FDateUpdate" 'nchar
        Public Const FTimeInsert = "FTimeInsert" 'nvarchar
        Public Const FTimeUpdate = "FTimeUpdate" 'nvarchar
        Public Const InsertServerDateTime = "InsertServerDateTime" 'datetime
        Public Const UpdateServerDateTime = "UpdateServerDateTime" 'datetime
        Public Const RowUpdateVersion = "RowUpdateVersion" 'bigint
        Public Const UniqueIdentifierValue = "UniqueIdentifierValue" 'nvarchar

        '// متغیر خصوصی تراکنش
        Private Transaction_ As SqlTransaction
        ''' <summary>
        ''' Read by Insert_, Update_, Update_IsDefault and Delete_ when they build their commands.
        ''' If it is Nothing, those commands run outside any transaction.
        ''' </summary>
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal value As SqlTransaction)
                Transaction_ = value
            End Set
        End Property

        '// متغیر خصوصی ارتباط
        Private Connection_ As SqlConnection
        ''' <summary>
        ''' Connection for the write methods. The parameterless constructor leaves it Nothing, so it
        ''' must be set before calling any write method.
        ''' </summary>
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal value As SqlConnection)
                Connection_ = value
            End Set
        End Property

        '// سازنده کلاس با تراکنش
        Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            ' Stores the caller's connection and transaction without opening or committing either.
            ' The caller keeps ownership and decides when to commit or roll back.
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        '// سازنده کلاس بدون تراکنش
        Sub New()
        End Sub

        '******************************************************* Insert_
        Public Function Insert_( _
                                    ByVal RowName_ As String, _
                                    ByVal RowDesc_ As String, _
                                    ByVal UniqueIdentifierValue_ As String _
                                ) As Boolean

            ' Stays False unless ExecuteNonQuery returns without throwing, so any caught error
            ' makes the method report failure.
            Dim myRes As Boolean = False
            Dim myCmdSql As New SqlCommand
            Try

                ' Company and user come from the current session, not from parameters, so a new
                ' row always belongs to the logged-in company and user.
                Dim myGN_Company_ID As Integer = CurrentCompanyInfo_.RowID
                Dim myInsertedBy As Integer = CurrentUserInfo_.RowID
                ' Client-side date and time strings. The server-time columns are not set here.
                Dim myFDateInsert As String = strFarsiDate
                Dim myFTimeInsert As String = MyFormatTime()

                ' Fields_ and Values_ are matched by position, so an entry added to one array must
                ' go at the same index in the other.
                Dim Fields_() As Object = { _
                GN_Company_ID, _
                RowName, _
                RowDesc, _
                UniqueIdentifierValue, _
                InsertedBy, _
                FDateInsert, _
                FTimeInsert}

                ' IsDefault, IsActive and the server-time and version columns are not listed, so
                ' the table itself supplies their values on insert.
                Dim Values_() As Object = { _
                myGN_Company_ID, _
                RowName_, _
                RowDesc_, _
                UniqueIdentifierValue_, _
                myInsertedBy, _
                myFDateInsert, _
                myFTimeInsert}

                ' The builder returns a new command, so connection, transaction and timeout must
                ' be set afterwards on the returned object.
                myCmdSql = SQL_Builder.Build_Insert_Command(TableName_, Fields_, Values_)
                myCmdSql.Connection = Connection_
                myCmdSql.Transaction = Transaction_
                ' 300 seconds for writes, compared with 2000 on the read queries below.
                myCmdSql.CommandTimeout = 300

                myCmdSql.ExecuteNonQuery()

                myRes = True
            Catch ex As SqlException
                ' A SqlException's ErrNumber joins the VB Err.Number and the exception's ErrorCode
                ' with a slash.
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Catch ex As Exception
                ' Non-SQL errors log only the VB Err description and number.
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Insert_"
                End With
            Finally
                ' Runs on both success and failure.
                myCmdSql.Dispose()
            End Try

            ' True only when the statement executed without an exception. The number of rows
            ' affected is not checked, so a missing RowID still returns True.
            Insert_ = myRes
        End Function

        '******************************************************* Update_ Pattern
        Public Function Update_( _
                                        ByVal RowID_ As Long, _
                                        ByVal RowName_ As String, _
                                        ByVal RowDesc_ As String, _
                                        ByVal IsActive_ As Boolean _
                                    ) As Boolean

            ' False unless the update statement executes without throwing.
            Dim myRes As Boolean = False
            Dim myCmdSql As New SqlCommand
            Try

                Dim myUpdatedBy As Integer = CurrentUserInfo_.RowID
                Dim myFDateUpdate As String = strFarsiDate
                Dim myFTimeUpdate As String = MyFormatTime()
                ' Unlike the other entries, these two values are SQL expression text carrying the
                ' <<Sql_Keyword>> prefix. GETDATE() stamps server time, and RowUpdateVersion is
                ' incremented from its current value. Keep the prefix when editing them.
                Dim myUpdateServerDateTime As String = "<<Sql_Keyword>> GETDATE() "
                Dim myRowUpdateVersion As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

                ' IsDefault is not in this list. The default row is changed only through
                ' Update_IsDefault.
                Dim Fields_() As Object = { _
                                RowName, _
                                IsActive, _
                                RowDesc, _
                                UpdatedBy, _
                                FDateUpdate, _
                                FTimeUpdate, _
                                UpdateServerDateTime, _
                                RowUpdateVersion _
                                }

                Dim Values_() As Object = { _
                                RowName_, _
                                IsActive_, _
                                RowDesc_, _
                                myUpdatedBy, _
                                myFDateUpdate, _
                                myFTimeUpdate, _
                                myUpdateServerDateTime, _
                                myRowUpdateVersion _
                                }

                ' The row filter is passed as literal text with a named placeholder. Its value is
                ' bound afterwards on the returned command.
                myCmdSql = SQL_Builder.Build_Update_Command(TableName_, Fields_, Values_, "(RowID = @RowID)")
                myCmdSql.Connection = Connection_
                myCmdSql.Transaction = Transaction_
                myCmdSql.CommandTimeout = 300

                ' This must come after Build_Update_Command, because the builder replaces
                ' myCmdSql. A parameter added earlier would be lost with the old command.
                myCmdSql.Parameters.AddWithValue("@RowID", RowID_)

                myCmdSql.ExecuteNonQuery()

                ' Reports True even if no row matched RowID_.
                myRes = True
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_"
                End With
            Finally
                myCmdSql.Dispose()
            End Try

            Update_ = myRes
        End Function

        '******************************************************* Update_IsDefault
        Public Function Update_IsDefault(ByVal RowID_ As Long) As Boolean
            ' Makes RowID_ the only default coding system for the current company.
            Dim myRes As Boolean = False
            Dim myCmdSql As New SqlCommand
            Try

                Dim SqlStr As String = ""
                ' First statement clears IsDefault on every row of the company. Without it,
                ' setting a new default would leave the old one set too.
                SqlStr &= "UPDATE CM_CodingSystems" & vbCrLf
                SqlStr &= "SET IsDefault = 0" & vbCrLf
                SqlStr &= "WHERE (GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr &= "" & vbCrLf
                ' Second statement sets the chosen row. For example, with company rows 3, 5 and 7
                ' and row 5 as default, a call with 7 first sets all three to 0, then sets 7 to 1.
                SqlStr &= "UPDATE CM_CodingSystems" & vbCrLf
                SqlStr &= "SET IsDefault = 1" & vbCrLf
                SqlStr &= "WHERE (RowID = @RowID)" & vbCrLf
                SqlStr &= "" & vbCrLf

                ' Both UPDATEs go in one batch on the caller's transaction, so a rollback undoes
                ' the clear and the set together.
                myCmdSql.Connection = Me.Connection_
                myCmdSql.Transaction = Me.Transaction_
                myCmdSql.CommandType = CommandType.Text
                myCmdSql.CommandText = SqlStr
                myCmdSql.CommandTimeout = 300

                With myCmdSql
                    .Parameters.AddWithValue("@RowID", RowID_)
                    ' The company comes from the session. Only the clearing statement is filtered
                    ' by it.
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                End With

                ' The two statements run in order within a single round trip.
                myCmdSql.ExecuteNonQuery()

                myRes = True
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Update_IsDefault"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Update_IsDefault"
                End With
            Finally
                myCmdSql.Dispose()
            End Try

            Update_IsDefault = myRes
        End Function


        '******************************************************* Delete_ Pattern
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            ' False unless the delete statement executes without throwing.
            Dim myRes As Boolean = False
            Dim myCmdSql As New SqlCommand
            Try

                ' The delete is keyed on the RowID column alone, with no company condition.
                Dim Fields_() As Object = {RowID}
                Dim Values_() As Object = {RowID_}

                ' The connection, transaction and timeout are set on the builder's returned
                ' command, as in Insert_.
                myCmdSql = SQL_Builder.Build_Delete_Command(TableName_, Fields_, Values_)
                myCmdSql.Connection = Connection_
                myCmdSql.Transaction = Transaction_
                myCmdSql.CommandTimeout = 300

                myCmdSql.ExecuteNonQuery()

                myRes = True
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Delete_"
                End With
            Finally
                myCmdSql.Dispose()
            End Try

            Delete_ = myRes
        End Function

        '******************************************************* Select_By_RowID Pattern
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            ' Fill adds a table to this DataSet only if the query succeeds. The check after the
            ' Try relies on that.
            Dim myDataSet As DataSet = New DataSet()
            Dim myDataAdptr As SqlDataAdapter = New SqlDataAdapter()
            ' Opens its own connection rather than Connection_, so this read runs outside the
            ' caller's transaction.
            Dim myCnSql As SqlConnection = New SqlConnection(CnString)
            Dim myCmdSql As SqlCommand = New SqlCommand()
            Try

                myCnSql.Open()
                ' Selects every column of the table. The filter is by RowID only, not by company.
                myCmdSql = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                myCmdSql.Connection = myCnSql
                ' 2000 seconds, far longer than the 300 used by the write methods.
                myCmdSql.CommandTimeout = 2000
                myCmdSql.Parameters.AddWithValue("@RowID", RowID_)

                myDataAdptr.SelectCommand = myCmdSql
                ' Zero or one row is expected, since the filter is the RowID.
                myDataAdptr.Fill(myDataSet)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_By_RowID"
                End With
            Finally
                ' The finally block closes the connection only if it was opened, so a failure
                ' inside Open itself is also safe to clean up.
                myCmdSql.Dispose()
                myDataAdptr.Dispose()

                If myCnSql.State = ConnectionState.Open Then
                    myCnSql.Close()
                End If
            End Try

            ' On error no table was filled, and the caller gets an empty DataTable instead of
            ' Nothing.
            If myDataSet.Tables.Count = 0 Then Return New DataTable()
            Return myDataSet.Tables(0)
        End Function

        '******************************************************* Select_All Pattern
        Public Function Select_All( _
                ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                ByVal Where_ As String, _
                ByVal SortFileds_ As String _
            ) As DataTable

            ' Same fill-then-check pattern as Select_By_RowID. It returns an empty table on error.
            Dim myDataSet As DataSet = New DataSet()
            Dim myDataAdptr As SqlDataAdapter = New SqlDataAdapter()
            Dim myCnSql As SqlConnection = New SqlConnection(CnString)
            Dim myCmdSql As SqlCommand = New SqlCommand()
            Try

                ' Turns the enum into an extra condition for the inner query. All adds nothing.
                ' For example, Yes makes the inner WHERE read (A.GN_Company_ID = @GN_Company_ID)
                ' and (A.IsActive=1).
                Dim IsActiveStr_ As String = ""
                Select Case IsActive_
                    Case ERP_Common.Enums.IsActive.All
                        IsActiveStr_ = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        ' Each fragment starts with "and" because it is appended right after the
                        ' company condition.
                        IsActiveStr_ = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        IsActiveStr_ = "and (A.IsActive=0)"
                End Select

                Dim SqlStr_1 As String = ""
                ' The inner query adds the names of the inserting and updating users to each row.
                SqlStr_1 &= "SELECT A.*" & vbCrLf
                SqlStr_1 &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                SqlStr_1 &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                SqlStr_1 &= "FROM CM_CodingSystems A " & vbCrLf
                ' LEFT JOIN keeps rows whose InsertedBy or UpdatedBy has no match in SC_UserInfo,
                ' such as a row never updated. Their name column comes back NULL.
                SqlStr_1 &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SqlStr_1 &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                ' Rows are always limited to the current company, whatever Where_ says.
                SqlStr_1 &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SqlStr_1 &= IsActiveStr_ & vbCrLf


                Dim SqlStr_2 As String = ""
                ' READ UNCOMMITTED lets the read skip waiting on locks. It can also return rows
                ' from write transactions that are not yet committed.
                SqlStr_2 &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_2 &= "SELECT * FROM " & vbCrLf
                ' Wrapping the inner query as Q lets Where_ and SortFileds_ refer to the computed
                ' InsertedBy_N and UpdatedBy_N columns.
                SqlStr_2 &= "(" & SqlStr_1 & ")Q" & vbCrLf
                SqlStr_2 &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as given, after WHERE (1=1). It must therefore start with a
                ' connector, for example "AND (Q.IsActive = 1)", or be empty.
                SqlStr_2 &= Where_ & vbCrLf
                ' ORDER BY is added only when SortFileds_ has non-blank text, and the text is used
                ' as given.
                If SortFileds_.Trim.Length > 0 Then SqlStr_2 &= "ORDER BY " & SortFileds_ & vbCrLf
                SqlStr_2 &= "" & vbCrLf

                myCnSql.Open()
                myCmdSql.Connection = myCnSql
                myCmdSql.CommandTimeout = 2000
                myCmdSql.CommandType = CommandType.Text
                myCmdSql.CommandText = SqlStr_2
                ' Only the company ID is bound as a parameter. The other filters are literal SQL
                ' text.
                myCmdSql.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                myDataAdptr.SelectCommand = myCmdSql
                myDataAdptr.Fill(myDataSet)
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Select_All"
                End With
            Finally
                myCmdSql.Dispose()
                myDataAdptr.Dispose()
                If myCnSql.State = ConnectionState.Open Then
                    myCnSql.Close()
                End If
            End Try

            ' If Fill never ran, because of an error before or during it, the DataSet has no
            ' tables.
            If myDataSet.Tables.Count = 0 Then Return New DataTable()
            Return myDataSet.Tables(0)
        End Function

        '******************************************************* IsUnique_RowName 
        Public Function IsUnique_RowName( _
                                            ByVal RowName_ As String, _
                                            ByVal RowID_ As Long _
                                        ) As Boolean

            ' Starts False, so an error makes the name look not unique.
            Dim myRes As Boolean = False
            Dim myCnSql As New SqlConnection(CnString)
            Dim myCmdSql As New SqlCommand
            Try

                ' Counts other rows of the current company whose name matches RowName_ in any of
                ' three spellings.
                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*) " & vbCrLf
                SqlStr_ &= "FROM CM_CodingSystems A" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' The name is compared as given and in the forms produced by GetFarsi and
                ' GetArabic. A name differing only in those character forms therefore counts as a
                ' duplicate.
                SqlStr_ &= "AND ((A.RowName = @RowName)" & vbCrLf
                SqlStr_ &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SqlStr_ &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                ' Excludes the row being edited. For example, if row 4 is named X, checking X with
                ' RowID_ 4 counts 0 and returns True, but with RowID_ 9 it counts 1 and returns
                ' False. For a new row, pass an ID no existing row has.
                SqlStr_ &= "AND (A.RowID <> @RowID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                myCnSql.Open()
                myCmdSql.Connection = myCnSql
                myCmdSql.CommandTimeout = 2000
                myCmdSql.CommandType = CommandType.Text
                myCmdSql.CommandText = SqlStr_
                With myCmdSql
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    ' Both converted spellings are computed from the same input, RowName_.
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' Unique only when the count is exactly 0.
                If CLng(GetNumericValue(myCmdSql.ExecuteScalar, 0)) = 0 Then
                    myRes = True
                Else
                    myRes = False
                End If
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "IsUnique_RowName"
                End With
            Finally
                ' Releases only the reference. The connection is closed below only if it was
                ' opened.
                myCmdSql = Nothing
                If myCnSql.State = ConnectionState.Open Then
                    myCnSql.Close()
                End If
            End Try

            Return myRes
        End Function

        '******************************************************* Get_RowName 
        Public Function Get_RowName(ByVal RowID_ As Long) As String

            ' Returns an empty string if the row is missing or an error occurs.
            Dim myRes As String = ""
            Dim myCnSql As New SqlConnection(CnString)
            Dim myCmdSql As New SqlCommand
            Try

                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT A.RowName " & vbCrLf
                SqlStr_ &= "FROM CM_CodingSystems A" & vbCrLf
                ' Looked up by RowID alone, with no company filter.
                SqlStr_ &= "WHERE (A.RowID = @RowID)" & vbCrLf
                SqlStr_ &= "" & vbCrLf

                myCnSql.Open()
                myCmdSql.Connection = myCnSql
                myCmdSql.CommandTimeout = 2000
                myCmdSql.CommandType = CommandType.Text
                myCmdSql.CommandText = SqlStr_
                myCmdSql.Parameters.AddWithValue("@RowID", RowID_)

                ' GetStringValue receives the scalar result with "" as its fallback.
                myRes = GetStringValue(myCmdSql.ExecuteScalar, "")
            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_RowName"
                End With
            Finally
                myCmdSql = Nothing
                If myCnSql.State = ConnectionState.Open Then
                    myCnSql.Close()
                End If
            End Try

            Return myRes
        End Function

        '******************************************************* Get_Count 
        Public Function Get_Count(ByVal Where_ As String) As Integer

            ' Stays 0 if an exception is caught before the count is read.
            Dim myRes As Integer = 0
            Dim myCnSql As New SqlConnection(CnString)
            Dim myCmdSql As New SqlCommand
            Try

                Dim SqlStr_ As String = ""
                SqlStr_ &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SqlStr_ &= "SELECT COUNT(*) " & vbCrLf
                SqlStr_ &= "FROM CM_CodingSystems A" & vbCrLf
                SqlStr_ &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' Where_ is appended as given after the company condition, so it must begin with
                ' AND or OR and use alias A, for example "AND (A.IsActive = 1)".
                SqlStr_ &= Where_ & vbCrLf
                SqlStr_ &= "" & vbCrLf

                myCnSql.Open()
                myCmdSql.Connection = myCnSql
                myCmdSql.CommandTimeout = 2000
                myCmdSql.CommandType = CommandType.Text
                myCmdSql.CommandText = SqlStr_

                myCmdSql.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                ' The fallback passed to GetNumericValue is -1, while a caught error leaves the
                ' result at 0.
                myRes = CInt(GetNumericValue(myCmdSql.ExecuteScalar, -1))

            Catch ex As SqlException
                With Err_
                    .ErrDesc = ex.Message
                    .ErrNumber = CStr(Err.Number) & "/" & CStr(ex.ErrorCode)
                    .ErrRutine = ClassFullName_ & "Get_Count"
                End With
            Catch ex As System.Exception
                With Err_
                    .ErrDesc = Err.Description
                    .ErrNumber = CStr(Err.Number)
                    .ErrRutine = ClassFullName_ & "Get_Count"
                End With
            Finally
                myCmdSql = Nothing
                If myCnSql.State = ConnectionState.Open Then
                    myCnSql.Close()
                End If
            End Try
            ' The count is limited to the current company in every case.
            Return myRes
        End Function

    End Class
End Namespace
