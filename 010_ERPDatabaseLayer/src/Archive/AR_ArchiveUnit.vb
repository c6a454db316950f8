Imports System.Data.SqlClient
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.Common

Namespace Archive
    ''' <summary>
    ''' Holds the data access for the AR_ArchiveUnit table. Insert_, Update_ and Delete_ run on the
    ''' caller's Connection and Transaction. The select, uniqueness and name lookups each open their
    ''' own connection from CnString. Every method catches its exceptions, records them in Err_, and
    ''' reports failure through its return value (False, an empty DataTable or "") rather than
    ''' throwing.
    ''' </summary>
    Public Class AR_ArchiveUnit

#Region "Constants"

        ''' <summary>
        ''' Prefix joined to the method name to fill Err_.ErrRutine, so a failure in Insert_ is
        ''' logged as "ERP_DatabaseLayer.Archive.AR_ArchiveUnit.Insert_".
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ArchiveUnit."
        '-------------------------------------------------
        Public Const TableName_ As String = "AR_ArchiveUnit"
        '-------------------------------------------------
        Public Const RowID As String = "RowID"
        ''' <summary>
        ''' These constants are column names handed to SQL_Builder. In each builder call the column
        ''' array and the value array are paired by position, so reordering one array without the
        ''' other writes values into the wrong columns.
        ''' </summary>
        Public Const GN_Company_ID As String = "GN_Company_ID"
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

#Region "Properties"

        ''' <summary>
        ''' The write methods attach this transaction to their commands, so their changes commit or
        ''' roll back with the caller's unit of work. The select and lookup methods never use it.
        ''' </summary>
        Private Transaction_ As SqlTransaction
        Public Property Transaction() As SqlTransaction
            Get
                Return Transaction_
            End Get
            Set(ByVal Value As SqlTransaction)
                Transaction_ = Value
            End Set
        End Property


        ''' <summary>
        ''' Used only by Insert_, Update_ and Delete_. It has to be open and belong to Transaction_
        ''' before those methods run.
        ''' </summary>
        Private Connection_ As SqlConnection
        Public Property Connection() As SqlConnection
            Get
                Return Connection_
            End Get
            Set(ByVal Value As SqlConnection)
                Connection_ = Value
            End Set
        End Property
#End Region

#Region "New"

        ''' <summary>
        ''' Use this constructor when the instance will write. It binds the later Insert_, Update_
        ''' and Delete_ calls to an existing connection and transaction.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, _
                    ByVal _Connection As SqlConnection)

            Transaction_ = _Transaction
            Connection_ = _Connection

        End Sub

        ''' <summary>
        ''' Leaves Connection_ and Transaction_ as Nothing. Reads still work because they open their
        ''' own connection, but the properties must be set before any write method is called.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region "Insert"
        ''' <summary>
        ''' Adds one row for the current company and user. The company id, user id, Farsi date and
        ''' formatted time come from shared state, not from parameters. The result is True once
        ''' ExecuteNonQuery returns without an exception; any exception leaves it False with the
        ''' details in Err_.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, _
                                ByVal RowDesc_ As String, _
                                ByVal UniqueIdentifierValue_ As String) As Boolean


            Dim RetVal As Boolean = False
            ' This placeholder command is replaced by the one SQL_Builder returns. The Finally
            ' block disposes whichever command the variable holds at that point.
            Dim Sql_insert As New SqlCommand
            Try
                '------------------------
                Dim GN_Company_ID_ As Integer = CurrentCompanyInfo_.RowID
                Dim InsertedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()
                '------------------------
                Sql_insert = SQL_Builder.Build_Insert_Command(TableName_, _
                                       New Object() _
                                       {GN_Company_ID, _
                                        RowName, _
                                        RowDesc, _
                                        UniqueIdentifierValue, _
                                        InsertedBy, _
                                        FDateInsert, _
                                        FTimeInsert}, _
                                       New Object() _
                                       {GN_Company_ID_, _
                                        RowName_, _
                                        RowDesc_, _
                                        UniqueIdentifierValue_, _
                                        InsertedBy_, _
                                        FDateInsert_, _
                                        FTimeInsert_})

                Sql_insert.Connection = Connection_
                Sql_insert.Transaction = Transaction_
                Sql_insert.ExecuteNonQuery()

                RetVal = True
            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                ' Combines the VB Err number and SqlException.ErrorCode with a slash between them,
                ' so both codes stay visible in one string.
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Catch ex As Exception
                ' In the general Catch the description and number come from the VB Err object,
                ' which Visual Basic fills when an exception is caught.
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"
            Finally
                Sql_insert.Dispose()
            End Try

            Return RetVal

        End Function
#End Region

#Region "Update"
        ''' <summary>
        ''' Rewrites the name, description and active flag of one row, found only by RowID, and
        ''' stamps the current user, Farsi date and time. The company column is not touched and not
        ''' used as a filter.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, _
                                    ByVal RowName_ As String, _
                                    ByVal RowDesc_ As String, _
                                    ByVal IsActive_ As Boolean) As Boolean

            Dim RetVal As Boolean = False
            Dim Sql_Update As New SqlCommand
            Try
                '------------------------
                Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' Unlike the other values, these two are SQL expressions tagged with the
                ' "<<Sql_Keyword>>" prefix rather than plain data. They pair with
                ' UpdateServerDateTime and RowUpdateVersion in the column list above.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
                '------------------------
                Sql_Update = SQL_Builder.Build_Update_Command(TableName_, _
                                                             New Object() _
                                                              {RowName, _
                                                               IsActive, _
                                                               RowDesc, _
                                                               UpdatedBy, _
                                                               FDateUpdate, _
                                                               FTimeUpdate, _
                                                               UpdateServerDateTime, _
                                                               RowUpdateVersion}, _
                                                            New Object() _
                                                             {RowName_, _
                                                              IsActive_, _
                                                              RowDesc_, _
                                                              UpdatedBy_, _
                                                              FDateUpdate_, _
                                                              FTimeUpdate_, _
                                                              UpdateServerDateTime_, _
                                                              RowUpdateVersion_}, _
                                                              "(RowID = @RowID)")

                Sql_Update.Connection = Connection_
                Sql_Update.Transaction = Transaction_

                ' The builder's WHERE text refers to @RowID, so the parameter is added afterwards
                ' under exactly that name. Renaming one without the other breaks the command.
                Sql_Update.Parameters.AddWithValue("@RowID", RowID_)

                ' A RowID that matches no row affects zero rows but still returns True. CanEdit is
                ' the check that the row exists.
                Sql_Update.ExecuteNonQuery()
                RetVal = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"
            Finally
                Sql_Update.Dispose()
            End Try

            Return RetVal

        End Function
#End Region

#Region "Delete"

        ''' <summary>
        ''' Deletes by RowID alone, through SQL_Builder with the single column/value pair
        ''' RowID/RowID_. As with Update_, a RowID that matches nothing still returns True.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim RetVal As Boolean = False
            Dim Sql_Delete As New SqlCommand
            Try

                Sql_Delete = SQL_Builder.Build_Delete_Command(TableName_, New Object() {RowID}, _
                                                                           New Object() {RowID_})
                Sql_Delete.Connection = Connection_
                Sql_Delete.Transaction = Transaction_

                Sql_Delete.ExecuteNonQuery()

                RetVal = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"
            Finally
                Sql_Delete.Dispose()
            End Try

            Return RetVal
        End Function

#End Region

#Region "Select"

        ''' <summary>
        ''' Reads one row on a fresh connection outside Connection_ and Transaction_, with no
        ''' company filter. It returns the first result table, or an empty DataTable when an error
        ''' prevented Fill from producing one.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim DT As New DataSet
            Dim Adapter As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Sql_Select As New SqlCommand
            Try
                cn.Open()

                Sql_Select = SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                Sql_Select.Connection = cn
                Sql_Select.Parameters.AddWithValue("@RowID", RowID_)

                Adapter.SelectCommand = Sql_Select
                Adapter.Fill(DT)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
            Finally
                Sql_Select.Dispose()
                Adapter.Dispose()

                If cn.State = ConnectionState.Open Then cn.Close()
                cn.Dispose()

            End Try
            ' After a caught exception the DataSet holds no tables. Returning a new DataTable lets
            ' callers test Rows.Count without checking for Nothing.
            If DT.Tables.Count = 0 Then Return New DataTable
            Return DT.Tables(0)

        End Function

        ''' <summary>
        ''' Returns this company's archive units with the names of the inserting and updating users,
        ''' filtered by IsActive_ and by caller-supplied SQL. Where_ is inserted verbatim after
        ''' "WHERE (1=1)" on the outer query. It must therefore be empty or begin with AND, for
        ''' example "AND (Q.InsertedBy_N IS NULL)".
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, _
                                   ByVal Where_ As String) As DataTable

            Dim DT As New DataSet
            Dim Adapter As New SqlDataAdapter
            Dim cn As New SqlConnection(CnString)
            Dim Sql_Select As New SqlCommand
            Try
                '-----------------------------
                Dim strIsActive As String = ""

                ' All leaves the filter empty. Any enum value not listed here also leaves
                ' strIsActive as "", which returns both active and inactive rows.
                Select Case IsActive_

                    Case ERP_Common.Enums.IsActive.All
                        strIsActive = ""
                    Case ERP_Common.Enums.IsActive.Yes
                        strIsActive = "and (A.IsActive=1)"
                    Case ERP_Common.Enums.IsActive.No
                        strIsActive = "and (A.IsActive=0)"
                End Select
                '-----------------------------
                Dim SQLCmd_1 As String = ""
                SQLCmd_1 = SQLCmd_1 & "SELECT A.*" & vbCrLf
                SQLCmd_1 = SQLCmd_1 & ",U1.RowName AS InsertedBy_N" & vbCrLf
                SQLCmd_1 = SQLCmd_1 & ",U2.RowName AS UpdatedBy_N" & vbCrLf
                ' LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching SC_UserInfo
                ' row. InsertedBy_N or UpdatedBy_N is then NULL; for a row never updated,
                ' UpdatedBy_N is NULL whenever UpdatedBy is NULL.
                SQLCmd_1 = SQLCmd_1 & "FROM AR_ArchiveUnit A " & vbCrLf
                SQLCmd_1 = SQLCmd_1 & "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                SQLCmd_1 = SQLCmd_1 & "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                SQLCmd_1 = SQLCmd_1 & "WHERE (1=1)" & vbCrLf
                ' The company filter sits in the inner query, so no Where_ text can widen the
                ' result beyond the current company.
                SQLCmd_1 = SQLCmd_1 & "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SQLCmd_1 = SQLCmd_1 & strIsActive & vbCrLf
                '-----------------------------
                Dim mainCmd As String = ""
                ' READ UNCOMMITTED lets this read return rows other transactions have not
                ' committed yet, without waiting on their locks.
                mainCmd = mainCmd & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                mainCmd = mainCmd & "SELECT * FROM " & vbCrLf
                ' Wrapping the query as derived table Q lets Where_ filter on the computed
                ' InsertedBy_N and UpdatedBy_N columns as well as on A's columns.
                mainCmd = mainCmd & "(" & SQLCmd_1 & ")Q" & vbCrLf
                mainCmd = mainCmd & "WHERE (1=1) " & vbCrLf
                mainCmd = mainCmd & Where_ & vbCrLf
                mainCmd = mainCmd & vbCrLf

                cn.Open()

                Sql_Select.Connection = cn
                Sql_Select.CommandType = CommandType.Text
                Sql_Select.CommandText = mainCmd

                ' The company id comes from shared state here too, so the list always follows the
                ' current company rather than a parameter.
                Sql_Select.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)

                Adapter.SelectCommand = Sql_Select
                Adapter.Fill(DT)


            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
            Finally
                Sql_Select.Dispose()
                Adapter.Dispose()

                If cn.State = ConnectionState.Open Then cn.Close()
                cn.Dispose()

            End Try

            If DT.Tables.Count = 0 Then Return New DataTable
            Return DT.Tables(0)

        End Function

#End Region

#Region "Tools"

        ''' <summary>
        ''' Returns True when no other row of the current company has RowName_, or its GetFarsi or
        ''' GetArabic form, as its name. RowID_ excludes the row being edited. For a new row, pass a
        ''' RowID that matches no row. On any error RetVal stays False, so a failed check reads as
        ''' "not unique".
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, _
                                         ByVal RowID_ As Long) As Boolean

            Dim RetVal As Boolean = False
            Dim Cn As New SqlConnection(CnString)
            Dim Sql_IsUnique As New SqlCommand
            Try

                Dim Sql_Command As String = ""
                Sql_Command = Sql_Command & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_Command = Sql_Command & "SELECT COUNT(*) " & vbCrLf
                Sql_Command = Sql_Command & "FROM AR_ArchiveUnit A" & vbCrLf
                Sql_Command = Sql_Command & "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                ' All three name alternatives are grouped in one parenthesis. That keeps the
                ' company and RowID conditions applying to each alternative instead of only the
                ' last.
                Sql_Command = Sql_Command & "AND ((A.RowName = @RowName)" & vbCrLf
                Sql_Command = Sql_Command & "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                Sql_Command = Sql_Command & "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                Sql_Command = Sql_Command & "AND (A.RowID <> @RowID)" & vbCrLf
                Sql_Command = Sql_Command & vbCrLf

                Cn.Open()
                Sql_IsUnique.Connection = Cn
                ' CommandTimeout is in seconds, so this query may run for up to 2000 seconds
                ' before timing out.
                Sql_IsUnique.CommandTimeout = 2000
                Sql_IsUnique.CommandType = CommandType.Text
                Sql_IsUnique.CommandText = Sql_Command

                With Sql_IsUnique

                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With

                ' COUNT(*) always yields a number. GetNumericValue with default 0D is then
                ' converted to Long, and only a count of exactly 0 makes the name unique.
                Dim Val As Long = Convert.ToInt64(GetNumericValue(Sql_IsUnique.ExecuteScalar(), 0D))
                If Val = 0 Then
                    RetVal = True
                Else
                    RetVal = False
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "IsUnique_RowName"
            Finally
                Sql_IsUnique = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return (RetVal)

        End Function
#End Region

#Region "Get data"

        ''' <summary>
        ''' Looks up one name by RowID on its own connection, with no company filter. It returns ""
        ''' when the row does not exist or when an error is caught.
        ''' </summary>
        Public Function Get_RowName(ByVal RowID_ As Long) As String

            Dim RetVal As String = ""
            Dim Cn As New SqlConnection(CnString)
            Dim Sql_Select As New SqlCommand
            Try

                Dim Sql_Command As String = ""
                Sql_Command = Sql_Command & " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                Sql_Command = Sql_Command & "SELECT A.RowName " & vbCrLf
                Sql_Command = Sql_Command & "FROM AR_ArchiveUnit A" & vbCrLf
                Sql_Command = Sql_Command & "WHERE (A.RowID = @RowID)" & vbCrLf
                Sql_Command = Sql_Command & vbCrLf

                Cn.Open()
                Sql_Select.Connection = Cn
                Sql_Select.CommandTimeout = 2000
                Sql_Select.CommandType = CommandType.Text
                Sql_Select.CommandText = Sql_Command

                '--------------------------------------------------------------------------
                Sql_Select.Parameters.AddWithValue("@RowID", RowID_)

                ' When no row matches, ExecuteScalar returns nothing, and GetStringValue falls
                ' back to the "" given here.
                RetVal = GetStringValue(Sql_Select.ExecuteScalar(), "")

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_RowName"
            Finally
                Sql_Select = Nothing
                If Cn.State = ConnectionState.Open Then Cn.Close()
            End Try

            Return (RetVal)

        End Function

#End Region

#Region "Can Edit or Delete"

        ''' <summary>
        ''' Checks only that the row still exists, via Select_By_RowID. Err_ is cleared first, so
        ''' after a False it describes this call. If the select itself failed, its ErrNumber and
        ''' ErrRutine stay, but ErrDesc is replaced by the not-found message.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, _
                      ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False
            '--------------------
            Err_.ClearErr()
            '--------------------
            Dim DT As DataTable = Select_By_RowID(RowID_)
            ' The message says the selected record was not found in the database, so editing is
            ' not possible.
            If DT.Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                RetVal = True
            End If
            '--------------------
            If RetVal = False And IsShowErrMsg_ Then
                Err_.MsgErr()
            End If
            '--------------------
            Return RetVal
        End Function

        ''' <summary>
        ''' Same existence check as CanEdit, with a delete-specific message. It does not look for
        ''' other tables that refer to this row.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, _
                        ByVal IsShowErrMsg_ As Boolean) As Boolean

            Dim RetVal As Boolean = False
            '--------------------
            Err_.ClearErr()
            '--------------------
            Dim DT As DataTable = Select_By_RowID(RowID_)
            If DT.Rows.Count = 0 Then
                ' The message says the selected record was not found in the database, so deletion
                ' is not possible.
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                RetVal = True
            End If
            '--------------------
            If RetVal = False And IsShowErrMsg_ Then
                ' Shown only for a failed check with IsShowErrMsg_ set. Otherwise Err_ keeps the
                ' message for the caller.
                Err_.MsgErr()
            End If
            '--------------------
            Return RetVal
        End Function

#End Region

    End Class
End Namespace
