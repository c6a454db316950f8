Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports ERP_Common.PublicVariables
Imports WelmeviaLibrary
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL

Namespace General
    ''' <summary>
    ''' Data-access class for the current company's phone number type rows. The write methods run
    ''' SQL_Builder commands on the caller's Connection and Transaction, and report failure by
    ''' filling Err_ and returning False. The read methods open their own connection from
    ''' PublicVariables.CnString, fill Err_ and rethrow. Company and user come from the session
    ''' globals CurrentCompanyInfo_ and CurrentUserInfo_.
    ''' </summary>
    Public Class GN_PhoneNumberType

        ''' <summary>
        ''' Prefix for Err_.ErrRutine, so a recorded error names this class plus the method, such as
        ''' the prefix followed by Insert_.
        ''' </summary>
        Private Const ClassFullName_ As String = "ERP_DatabaseLayer.General.GN_PhoneNumberType."
        ''' <summary>
        ''' Table name handed to every SQL_Builder call; the hand-written queries below spell the
        ''' table name out instead, so a rename must touch both.
        ''' </summary>
        Public Const TableName_ As String = "GN_PhoneNumberType"

        ''' <summary>
        ''' Column-name constants. The write methods pair them index by index with value arrays, so
        ''' each name's position must match its value's position.
        ''' </summary>
        Public Const RowID As String = "RowID"
        Public Const GN_Company_ID As String = "GN_Company_ID"
        Public Const RowName As String = "RowName"
        Public Const RowNameEn As String = "RowNameEn"
        Public Const SortIndex As String = "SortIndex"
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

        ''' <summary>
        ''' Used only by the write methods, which run inside this transaction; set it, or pass it to
        ''' the constructor, before Insert_, Update_, Update_SortIndex or Delete_.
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
        ''' Connection the write methods attach to their commands. With the empty constructor it
        ''' stays Nothing until assigned; executing then throws, and the write methods catch that
        ''' and return False.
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

        ''' <summary>
        ''' Binds writes to a connection and transaction owned by the caller; this class never
        ''' opens, commits or closes them.
        ''' </summary>
        Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
            Transaction_ = _Transaction
            Connection_ = _Connection
        End Sub

        ''' <summary>
        ''' Leaves Connection and Transaction as Nothing, so only the read and check methods work
        ''' until the properties are set.
        ''' </summary>
        Public Sub New()
            '------------Empty Constructor
        End Sub

        ''' <summary>
        ''' Inserts one row for the current company and user, stamped with the Farsi date and the
        ''' formatted time. Returns True once ExecuteNonQuery completes without an exception; any
        ''' error is recorded in Err_ and yields False.
        ''' </summary>
        Public Function Insert_(ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean

            Dim oReturn As Boolean = False
            Dim MySqlCommand As New SqlCommand

            Try
                '---- Component
                Dim GN_Company_ID_ As Integer = CInt(CurrentCompanyInfo_.RowID)
                Dim InsertedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateInsert_ As String = FarsiDate.strFarsiDate
                Dim FTimeInsert_ As String = MyFormatTime()


                ' IsActive, the server date-time columns and RowUpdateVersion are not supplied
                ' here, so their values on a new row come from the table itself.
                Dim ColumnsName As Object() = {GN_Company_ID, RowName, RowNameEn, SortIndex, RowDesc, InsertedBy, FDateInsert, FTimeInsert, UniqueIdentifierValue}
                Dim Values As Object() = {GN_Company_ID_, RowName_, RowNameEn_, SortIndex_, RowDesc_, InsertedBy_, FDateInsert_, FTimeInsert_, UniqueIdentifierValue_}

                ' The builder's command replaces the one created above; Finally disposes the
                ' builder's command.
                MySqlCommand = WelmeviaSQL.SQL_Builder.Build_Insert_Command(TableName_, ColumnsName, Values)

                MySqlCommand.Connection = Connection_
                MySqlCommand.Transaction = Transaction_
                MySqlCommand.ExecuteNonQuery()
                oReturn = True

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Insert_"

            Finally
                MySqlCommand.Dispose()
            End Try

            Return oReturn
        End Function

        ''' <summary>
        ''' Overwrites the editable columns of one row by RowID and stamps who updated it. Returns
        ''' True only when ExecuteNonQuery reports at least one affected row, so a missing RowID
        ''' gives False with Err_ untouched.
        ''' </summary>
        Public Function Update_(ByVal RowID_ As Long, ByVal RowName_ As String, ByVal RowNameEn_ As String, ByVal SortIndex_ As Decimal, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean

            Dim oReturn As Boolean = False
            Dim MySqlCommand As New SqlCommand

            Try
                '---- Component
                Dim UpdatedBy_ As Integer = CInt(CurrentUserInfo_.RowID)
                Dim FDateUpdate_ As String = FarsiDate.strFarsiDate
                Dim FTimeUpdate_ As String = MyFormatTime()
                ' These two values are SQL expressions, not data. They carry the <<Sql_Keyword>>
                ' prefix so they reach the builder marked apart from plain values, letting the
                ' server use its own clock and raise the stored version by one, so 3 becomes 4.
                Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
                Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "


                Dim ColumnsName As Object() = {IsActive, RowName, RowNameEn, SortIndex, RowDesc, UpdatedBy, FDateUpdate, FTimeUpdate, UpdateServerDateTime, RowUpdateVersion}
                Dim Values As Object() = {IsActive_, RowName_, RowNameEn_, SortIndex_, RowDesc_, UpdatedBy_, FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_, RowUpdateVersion_}

                ' The WHERE text names @RowID, so that parameter must be added before execution;
                ' the filter has no company condition.
                MySqlCommand = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName, Values, "(" & RowID & " = @RowID)")

                MySqlCommand.Connection = Connection_
                MySqlCommand.Transaction = Transaction_
                MySqlCommand.Parameters.AddWithValue("@RowID", RowID_)
                If MySqlCommand.ExecuteNonQuery > 0 Then
                    oReturn = True
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_"

            Finally
                MySqlCommand.Dispose()
            End Try

            Return oReturn
        End Function


        ''' <summary>
        ''' Changes only SortIndex. No updater, dates or RowUpdateVersion are stamped, so a reorder
        ''' does not look like an edit of the row. Returns True only if a row matched.
        ''' </summary>
        Public Function Update_SortIndex(ByVal RowID_ As Long, ByVal SortIndex_ As Decimal) As Boolean

            Dim oReturn As Boolean = False
            Dim MySqlCommand As New SqlCommand

            Try
                Dim ColumnsName As Object() = {SortIndex}
                Dim Values As Object() = {SortIndex_}

                MySqlCommand = WelmeviaSQL.SQL_Builder.Build_Update_Command(TableName_, ColumnsName, Values, "(" & RowID & " = @RowID)")
                MySqlCommand.Connection = Connection_
                MySqlCommand.Transaction = Transaction_
                MySqlCommand.Parameters.AddWithValue("@RowID", RowID_)
                If MySqlCommand.ExecuteNonQuery > 0 Then
                    oReturn = True
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Update_SortIndex"

            Finally
                MySqlCommand.Dispose()
            End Try

            Return oReturn
        End Function

        ''' <summary>
        ''' Deletes by RowID through the builder's column/value pair rather than a parameter added
        ''' here; returns True only if a row was removed.
        ''' </summary>
        Public Function Delete_(ByVal RowID_ As Long) As Boolean

            Dim oReturn As Boolean = False
            Dim MySqlCommand As New SqlCommand

            Try
                Dim ColumnsName As Object() = {RowID}
                Dim Values As Object() = {RowID_}

                MySqlCommand = WelmeviaSQL.SQL_Builder.Build_Delete_Command(TableName_, ColumnsName, Values)

                MySqlCommand.Connection = Connection_
                MySqlCommand.Transaction = Transaction_

                If MySqlCommand.ExecuteNonQuery > 0 Then
                    oReturn = True
                End If

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Delete_"

            Finally
                MySqlCommand.Dispose()
            End Try

            Return oReturn
        End Function

        ''' <summary>
        ''' Reads one row by RowID on a fresh connection from CnString, not on the
        ''' Connection/Transaction properties. No match returns an empty table, which CanEdit and
        ''' CanDelete test; errors are recorded in Err_ and rethrown.
        ''' </summary>
        Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

            Dim MyDataSet As New DataSet
            Dim MySqlDataAdapter As New SqlDataAdapter
            Dim MySqlConnection As New SqlConnection(PublicVariables.CnString)
            Dim MySqlCommand As New SqlCommand

            Try
                MySqlConnection.Open()
                ' This filter has no company condition, so the row with that RowID is returned
                ' whichever company owns it.
                MySqlCommand = WelmeviaSQL.SQL_Builder.Build_SelectAll_Command(TableName_, "RowID = @RowID")
                MySqlCommand.Connection = MySqlConnection
                MySqlCommand.Parameters.AddWithValue("@RowID", RowID_)
                MySqlDataAdapter.SelectCommand = MySqlCommand
                MySqlDataAdapter.Fill(MyDataSet)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_By_RowID"
                Throw

            Finally
                MySqlCommand.Dispose()
                MySqlDataAdapter.Dispose()
                If MySqlConnection.State = ConnectionState.Open Then MySqlConnection.Close()
            End Try

            ' After a successful Fill, Tables(0) exists even when no rows match, because the
            ' adapter still builds the result's schema.
            Return MyDataSet.Tables(0)
        End Function

        ''' <summary>
        ''' Lists the current company's rows with the names of the inserting and updating users. It
        ''' filters by IsActive_ and then by Where_, and sorts by SortFileds_ or else by SortIndex
        ''' ascending.
        ''' </summary>
        Public Function Select_All(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim MyDataSet As New DataSet
            Dim MySqlDataAdapter As New SqlDataAdapter
            Dim MySqlConnection As New SqlConnection(PublicVariables.CnString)
            Dim MySqlCommand As New SqlCommand

            Try
                Dim ReturnIsActive As String = ""
                ' An IsActive value outside the three cases leaves the filter empty, the same as
                ' All.
                Select Case IsActive_
                    Case Enums.IsActive.All : ReturnIsActive = ""
                    Case Enums.IsActive.Active : ReturnIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.InActive : ReturnIsActive = "and (A.IsActive=0)"
                End Select

                Dim MainSelectQuery_ = ""
                MainSelectQuery_ &= "SELECT A.*" & vbCrLf
                MainSelectQuery_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
                MainSelectQuery_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
                MainSelectQuery_ &= "FROM GN_PhoneNumberType A " & vbCrLf
                ' The LEFT JOINs keep rows whose InsertedBy or UpdatedBy has no matching user;
                ' InsertedBy_N or UpdatedBy_N is then NULL.
                MainSelectQuery_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                MainSelectQuery_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                MainSelectQuery_ &= "WHERE (1=1)" & vbCrLf
                MainSelectQuery_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                MainSelectQuery_ &= ReturnIsActive & vbCrLf

                Dim SSQL As String = ""
                ' READ UNCOMMITTED lets the list read rows that other transactions have not yet
                ' committed, without waiting on their locks.
                SSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL &= "SELECT * FROM " & vbCrLf
                ' Wrapping the query as Q lets Where_ and SortFileds_ refer to the computed
                ' InsertedBy_N and UpdatedBy_N columns just like stored ones.
                SSQL &= "(" & MainSelectQuery_ & ")Q" & vbCrLf
                SSQL &= "WHERE (1=1) " & vbCrLf
                ' Where_ is appended as raw SQL after WHERE (1=1), so it must be empty or begin
                ' with AND or OR, such as "AND RowName LIKE N'%x%'".
                SSQL &= Where_ & vbCrLf
                ' SortFileds_ must not be Nothing, since .Trim on it throws; a blank or whitespace
                ' value falls back to SortIndex order.
                If SortFileds_.Trim.Length > 0 Then
                    SSQL &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SSQL &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SSQL &= vbCrLf

                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                MySqlCommand.CommandType = CommandType.Text
                MySqlCommand.CommandText = SSQL
                ' The company ID is the only parameter; everything else in the text is literal.
                MySqlCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                MySqlDataAdapter.SelectCommand = MySqlCommand
                MySqlDataAdapter.Fill(MyDataSet)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_All"
                Throw

            Finally
                MySqlCommand.Dispose()
                MySqlDataAdapter.Dispose()
                If MySqlConnection.State = ConnectionState.Open Then MySqlConnection.Close()
            End Try

            Return MyDataSet.Tables(0)

        End Function

        ''' <summary>
        ''' Uses the same filters and ordering as Select_All but returns only RowID and SortIndex,
        ''' the two values Update_SortIndex takes.
        ''' </summary>
        Public Function Select_RowIDsFor_RenumberSortIndex(ByVal IsActive_ As Enums.IsActive, ByVal Where_ As String, ByVal SortFileds_ As String) As DataTable

            Dim MyDataSet As New DataSet
            Dim MySqlDataAdapter As New SqlDataAdapter
            Dim MySqlConnection As New SqlConnection(PublicVariables.CnString)
            Dim MySqlCommand As New SqlCommand

            Try
                Dim ReturnIsActive As String = ""
                Select Case IsActive_
                    Case Enums.IsActive.All : ReturnIsActive = ""
                    Case Enums.IsActive.Active : ReturnIsActive = "and (A.IsActive=1)"
                    Case Enums.IsActive.InActive : ReturnIsActive = "and (A.IsActive=0)"
                End Select

                Dim MainSelectQuery_ = ""
                MainSelectQuery_ &= "SELECT A.RowID, A.SortIndex " & vbCrLf
                MainSelectQuery_ &= "FROM GN_PhoneNumberType A " & vbCrLf
                MainSelectQuery_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
                MainSelectQuery_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
                MainSelectQuery_ &= "WHERE (1=1)" & vbCrLf
                MainSelectQuery_ &= "AND (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                MainSelectQuery_ &= ReturnIsActive & vbCrLf

                Dim SSQL As String = ""
                SSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL &= "SELECT * FROM " & vbCrLf
                SSQL &= "(" & MainSelectQuery_ & ")Q" & vbCrLf
                SSQL &= "WHERE (1=1) " & vbCrLf
                SSQL &= Where_ & vbCrLf
                If SortFileds_.Trim.Length > 0 Then
                    SSQL &= "ORDER BY " & SortFileds_ & vbCrLf
                Else
                    SSQL &= "ORDER BY SortIndex ASC" & vbCrLf
                End If
                SSQL &= vbCrLf

                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                MySqlCommand.CommandType = CommandType.Text
                MySqlCommand.CommandText = SSQL
                MySqlCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                MySqlDataAdapter.SelectCommand = MySqlCommand
                MySqlDataAdapter.Fill(MyDataSet)

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                ' Errors here are tagged Select_RowIDs rather than the full method name, so search
                ' for that tag when tracing one.
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Select_RowIDs"
                Throw

            Finally
                MySqlCommand.Dispose()
                MySqlDataAdapter.Dispose()
                If MySqlConnection.State = ConnectionState.Open Then MySqlConnection.Close()
            End Try

            Return MyDataSet.Tables(0)

        End Function


        ''' <summary>
        ''' Suggests the next SortIndex for a new row: the company's highest SortIndex plus 1,
        ''' counting active and inactive rows alike. An empty table gives ISNULL(NULL,0)+1 = 1, and
        ''' a maximum of 7 gives 8.
        ''' </summary>
        Public Function Get_New_SortIndex() As Decimal

            ' Starts at 1 and stays 1 if the query fails, since errors are only recorded in Err_
            ' and not rethrown.
            Dim MyReturn As Long = 1
            Dim MySqlConnection As New SqlConnection(PublicVariables.CnString)
            Dim MySqlCommand As New SqlCommand

            Try
                Dim SSQL As String = ""
                SSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL &= "SELECT ISNULL(MAX(A.SortIndex),0) + 1" & vbCrLf
                SSQL &= "FROM GN_PhoneNumberType A" & vbCrLf
                SSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL &= vbCrLf

                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                MySqlCommand.CommandType = CommandType.Text
                MySqlCommand.CommandText = SSQL
                MySqlCommand.Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                ' The result passes through a Long, so fractional sort indexes are rounded by
                ' CLng: a maximum of 7.5 yields 8.5, which rounds to even as 8.
                MyReturn = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(MySqlCommand.ExecuteScalar, 1D))

            Catch ex As SqlException
                Err_.ErrDesc = ex.Message
                Err_.ErrNumber = Err.Number & "/" & ex.ErrorCode
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Catch ex As Exception
                Err_.ErrDesc = Err.Description
                Err_.ErrNumber = Err.Number
                Err_.ErrRutine = ClassFullName_ & "Get_New_SortIndex"

            Finally
                MySqlCommand = Nothing
                If MySqlConnection.State = ConnectionState.Open Then MySqlConnection.Close()
            End Try

            Return MyReturn
        End Function

        ''' <summary>
        ''' Returns True when no other row of the current company has this name. The name is
        ''' compared as given and in the forms returned by Validating.GetFarsi and GetArabic. The
        ''' row RowID_ is excluded, so an edit that keeps the same name passes; for a new row, pass
        ''' an ID that no row has.
        ''' </summary>
        Public Function IsUnique_RowName(ByVal RowName_ As String, ByVal RowID_ As Long) As Boolean

            Dim bReturn As Boolean = False
            Dim MySqlConnection As New SqlConnection(PublicVariables.CnString)
            Dim MySqlCommand As New SqlCommand

            Try
                Dim SSQL As String = ""
                SSQL &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
                SSQL &= "SELECT COUNT(*) " & vbCrLf
                SSQL &= "FROM GN_PhoneNumberType A" & vbCrLf
                SSQL &= "WHERE (A.GN_Company_ID = @GN_Company_ID)" & vbCrLf
                SSQL &= "AND ((A.RowName = @RowName)" & vbCrLf
                SSQL &= "OR (A.RowName = @RowName_Farsi)" & vbCrLf
                SSQL &= "OR (A.RowName = @RowName_Arabic))" & vbCrLf
                SSQL &= "AND (A.RowID <> @RowID)" & vbCrLf
                SSQL &= vbCrLf

                MySqlConnection.Open()
                MySqlCommand.Connection = MySqlConnection
                ' CommandTimeout is in seconds, so this check may wait up to 2000 seconds.
                MySqlCommand.CommandTimeout = 2000
                MySqlCommand.CommandType = CommandType.Text
                MySqlCommand.CommandText = SSQL
                With MySqlCommand
                    .Parameters.AddWithValue("@GN_Company_ID", CurrentCompanyInfo_.RowID)
                    .Parameters.AddWithValue("@RowName", RowName_)
                    .Parameters.AddWithValue("@RowName_Farsi", Validating.GetFarsi(RowName_))
                    .Parameters.AddWithValue("@RowName_Arabic", Validating.GetArabic(RowName_))
                    .Parameters.AddWithValue("@RowID", RowID_)
                End With
                ' Any error leaves bReturn False, so a failed check reads the same as a duplicate
                ' name.
                If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(MySqlCommand.ExecuteScalar, 0D)) = 0 Then
                    bReturn = True
                Else
                    bReturn = False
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
                MySqlCommand = Nothing
                If MySqlConnection.State = ConnectionState.Open Then MySqlConnection.Close()
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Checks that the row exists before an edit. On a miss it sets a Persian message saying
        ''' the record was not found and cannot be edited, and MsgErr shows it only when
        ''' IsShowErrMsg_ is True. Exceptions from Select_By_RowID are not caught here.
        ''' </summary>
        Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim bReturn As Boolean = False
            ' Clearing first keeps an older error from being reported with this check's result.
            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            Else
                bReturn = True
            End If
            If bReturn = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

            Return bReturn
        End Function

        ''' <summary>
        ''' Runs the same existence check as CanEdit but sets a deletion message; it does not look
        ''' for other rows that refer to this one.
        ''' </summary>
        Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
            Dim bReturn As Boolean = False
            Err_.ClearErr()

            If Select_By_RowID(RowID_).Rows.Count = 0 Then
                Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            Else
                bReturn = True
            End If
            If bReturn = False And IsShowErrMsg_ = True Then
                Err_.MsgErr()
            End If

            Return bReturn
        End Function

    End Class
End Namespace
