Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports ERP_Common
Imports WelmeviaLibrary.WelmeviaValidation
Imports WelmeviaLibrary.WelmeviaSQL
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common

Namespace Archive

''' <summary>
''' Reads and writes rows of the AR_ObjectToArchive table on SQL Server, scoped to the current
''' company and user held in ERP_Common.PublicVariables. Insert_, Update_,
''' Update_AR_ObjectToArchivePlace_ID_Last and Delete_ build their statements through SQL_Builder
''' from parallel column and value arrays. They run them on the Connection and Transaction the
''' caller supplies, so those must be set through the two-argument constructor or the properties
''' before any write. The Select, Get and IsUnique methods instead open and close their own
''' connection from PublicVariables.CnString, so they run outside that transaction. Every method
''' catches exceptions, records them in PublicVariables.Err_ under ClassFullName_ plus the method
''' name, and returns a fallback value instead of throwing. CanEdit and CanDelete clear Err_, use
''' Select_By_RowID to check that the row still exists, and can show the stored message.
''' </summary>
Public Class AR_ObjectToArchive

#Region "Fixed Variables"
    ''' <summary>
    ''' Prefix for ErrRutine in every catch block; the method name is appended to it, so the
    ''' trailing dot must stay.
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Archive.AR_ObjectToArchive."
    ''' <summary>
    ''' Table name used in every statement built here, and also as the outer alias source "A" in the
    ''' hand-written queries.
    ''' </summary>
    Public Const TableName_ As String = "AR_ObjectToArchive"

    ''' <summary>
    ''' Column-name constants; they are used both as SQL column names and, prefixed with "@", as
    ''' parameter names. Renaming one changes the generated SQL and parameter names together, and it
    ''' must still match the real column.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const AR_ObjectToArchiveType_ID As String = "AR_ObjectToArchiveType_ID"

    Public Const RowCode As String = "RowCode"
    Public Const RowCodeSort As String = "RowCodeSort"
    Public Const RowName As String = "RowName"

    Public Const FDate As String = "FDate"
    Public Const FTime As String = "FTime"

    Public Const AR_ObjectToArchivePlace_ID_Last As String = "AR_ObjectToArchivePlace_ID_Last"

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

    ''' <summary>
    ''' Written only by Insert_; no update method touches this column.
    ''' </summary>
    Public Const UniqueIdentifierValue As String = "UniqueIdentifierValue"
#End Region

#Region "Class Variables"
    Private Transaction_ As SqlTransaction
    ''' <summary>
    ''' Used only by the write methods. The read methods ignore it and open their own connection, so
    ''' they do not see this transaction's locks or scope.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property

    Private Connection_ As SqlConnection
    ''' <summary>
    ''' Must be open before a write method runs. ExecuteNonQuery on a Nothing or closed connection
    ''' throws, which lands in the general catch and makes the method return False.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Get
            Return Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Me.Connection_ = value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Binds the instance to an existing connection and transaction, so several writes can share
    ''' one unit of work that the caller commits or rolls back.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. Only the read methods work until both
    ''' properties are assigned.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Insert Command"
    ''' <summary>
    ''' Adds a new row and returns True once ExecuteNonQuery completes. It returns False with Err_
    ''' filled on any exception. IsActive, the last-place link, server timestamps and
    ''' RowUpdateVersion are not in the column list, so the table's own defaults decide them.
    ''' </summary>
    Public Function Insert_(ByVal AR_ObjectToArchiveType_ID_ As Long, ByVal RowCode_ As String, ByVal RowName_ As String _
                            , ByVal FDate_ As String, ByVal FTime_ As String, ByVal RowDesc_ As String _
                            , ByVal UniqueIdentifierValue_ As String) As Boolean
        Insert_ = False

        Dim myCommand As New SqlCommand

        Try
            ' Company and inserting user come from the global session objects rather than from
            ' parameters, so every row inserted here belongs to the currently selected company.
            Dim GN_Company_ID_ As Integer = CInt(ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            ' The insert date and time are taken from the client machine at call time. FDate_ and
            ' FTime_ are separate caller-supplied values.
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' RowCodeSort is always derived from RowCode_ by GetRowCodeSort with 50 as its second
            ' argument, so callers cannot set it independently.
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 50)

            ' Cols and Values are paired by index. Adding, removing or reordering an entry in one
            ' array requires the same change at the same position in the other.
            Dim Cols As Object() = {GN_Company_ID, AR_ObjectToArchiveType_ID, RowCode _
                                    , RowCodeSort, RowName, FDate, FTime _
                                    , RowDesc, UniqueIdentifierValue, InsertedBy _
                                    , FDateInsert, FTimeInsert}

            Dim Values As Object() = {GN_Company_ID_, AR_ObjectToArchiveType_ID_, RowCode_ _
                                      , RowCodeSort_, RowName_, FDate_, FTime_ _
                                      , RowDesc_, UniqueIdentifierValue_, InsertedBy_ _
                                      , FDateInsert_, FTimeInsert_}

            ' The builder returns a fresh command that replaces the one created above. Connection
            ' and Transaction are attached afterwards because the builder is given neither.
            myCommand = SQL_Builder.Build_Insert_Command(TableName_, Cols, Values)
            With myCommand
                .Connection = Connection_
                .Transaction = Transaction_

                .ExecuteNonQuery()

                Insert_ = True
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                ' In the SqlException branch the number combines the VB Err.Number with
                ' SqlException.ErrorCode, separated by "/".
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            ' Runs on success and on failure alike. Because of the reassignment above, this
            ' disposes whichever command myCommand refers to at that point.
            myCommand.Dispose()

        End Try
    End Function
#End Region

#Region "Update Command"
    ''' <summary>
    ''' Overwrites the editable fields of the row with RowID_ and stamps the updating user, client
    ''' date and time, server time and an incremented version. The affected-row count is not read,
    ''' so True is returned even when no row has that RowID. CanEdit is the check for existence.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, ByVal AR_ObjectToArchiveType_ID_ As Long, ByVal RowCode_ As String, ByVal RowName_ As String _
                            , ByVal FDate_ As String, ByVal FTime_ As String, ByVal RowDesc_ As String, ByVal IsActive_ As Boolean) As Boolean
        Update_ = False

        Dim myCommand As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' This string, with its marker prefix, goes into Values alongside ordinary values.
            ' What the marker does to the generated SQL is decided inside
            ' SQL_Builder.Build_Update_Command.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            ' Same marker form as the server-time value. The expression refers to the row's
            ' current RowUpdateVersion, so each successful call moves the version up by one. For
            ' example, 4 becomes 5.
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "
            Dim RowCodeSort_ As String = ERP_Common.Common.Common.GetRowCodeSort(RowCode_, 50)

            ' IsActive is updatable here but not settable on insert. Cols and Values must stay
            ' aligned index by index, as in Insert_.
            Dim Cols As Object() = {AR_ObjectToArchiveType_ID, RowCode, RowCodeSort _
                                    , RowName, FDate, FTime _
                                    , IsActive, RowDesc, UpdatedBy _
                                    , FDateUpdate, FTimeUpdate, UpdateServerDateTime _
                                    , RowUpdateVersion}

            Dim Values As Object() = {AR_ObjectToArchiveType_ID_, RowCode_, RowCodeSort_ _
                                      , RowName_, FDate_, FTime_ _
                                      , IsActive_, RowDesc_, UpdatedBy_ _
                                      , FDateUpdate_, FTimeUpdate_, UpdateServerDateTime_ _
                                      , RowUpdateVersion_}

            ' The WHERE text is "(RowID = @RowID)". The matching parameter is not known to the
            ' builder and is added on the next lines, so its name must stay identical to the one
            ' in this string.
            myCommand = SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(" & RowID & " = @" & RowID & ")")
            With myCommand
                .Connection = Connection_
                .Transaction = Transaction_

                .Parameters.AddWithValue("@" & RowID, RowID_)
                .ExecuteNonQuery()

                Update_ = True
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            myCommand.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Changes only the last-place link of one row, plus the same audit columns Update_ stamps. The
    ''' value parameter is typed Object, so whatever the caller passes goes into Values without
    ''' conversion.
    ''' </summary>
    Public Function Update_AR_ObjectToArchivePlace_ID_Last(ByVal RowID_ As Long, ByVal AR_ObjectToArchivePlace_ID_Last_ As Object) As Boolean
        Update_AR_ObjectToArchivePlace_ID_Last = False

        Dim myCommand As New SqlCommand

        Try
            Dim UpdatedBy_ As Integer = CInt(ERP_Common.PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' The list holds no RowCode or RowCodeSort, so this update cannot disturb code
            ' uniqueness or sort order.
            Dim Cols As Object() = {AR_ObjectToArchivePlace_ID_Last _
                                    , UpdatedBy, FDateUpdate, FTimeUpdate _
                                    , UpdateServerDateTime, RowUpdateVersion}

            Dim Values As Object() = {AR_ObjectToArchivePlace_ID_Last_ _
                                      , UpdatedBy_, FDateUpdate_, FTimeUpdate_ _
                                      , UpdateServerDateTime_, RowUpdateVersion_}

            myCommand = SQL_Builder.Build_Update_Command(TableName_, Cols, Values, "(" & RowID & " = @" & RowID & ")")
            With myCommand
                .Connection = Connection_
                .Transaction = Transaction_

                .Parameters.AddWithValue("@" & RowID, RowID_)
                .ExecuteNonQuery()

                Update_AR_ObjectToArchivePlace_ID_Last = True
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_AR_ObjectToArchivePlace_ID_Last"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_AR_ObjectToArchivePlace_ID_Last"
            End With
        Finally
            myCommand.Dispose()

        End Try
    End Function
#End Region

#Region "Delete Command"
    ''' <summary>
    ''' Deletes by RowID through Build_Delete_Command, which receives RowID as its only column and
    ''' value pair. Like the updates, it reports True whether or not a row matched. CanDelete checks
    ''' existence first.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Delete_ = False

        Dim myCommand As New SqlCommand

        Try
            Dim Cols As Object() = {RowID}

            Dim Values As Object() = {RowID_}

            ' The builder gets the key as a column and value pair rather than a WHERE string, so
            ' no parameter is added here, unlike the update methods.
            myCommand = SQL_Builder.Build_Delete_Command(TableName_, Cols, Values)
            With myCommand
                .Connection = Connection_
                .Transaction = Transaction_
                .ExecuteNonQuery()

                Delete_ = True
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Finally
            myCommand.Dispose()

        End Try
    End Function
#End Region

#Region "Select Command"

    ''' <summary>
    ''' Returns every column of the row with RowID_, read on a new connection outside Transaction.
    ''' Not-found and failure both end as a table with no rows; only Err_ tells them apart.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim myDataSet As New DataSet
        Dim myDataAdapter As New SqlDataAdapter
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Try
            myConnection.Open()

            ' Build_SelectAll_Command receives the condition "RowID = @RowID" as text. The
            ' parameter it names is attached right after.
            myCommand = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            With myCommand
                .Connection = myConnection
                .Parameters.AddWithValue("@" & RowID, RowID_)
                myDataAdapter.SelectCommand = myCommand
                myDataAdapter.Fill(myDataSet)
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
        Finally
            myCommand.Dispose()
            myDataAdapter.Dispose()
            ' Closes only what Open actually opened. If Open itself threw, the state is not Open
            ' and nothing is closed.
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        ' When Fill never ran, for example because Open failed, the DataSet has no tables. An
        ' empty DataTable is returned instead, so callers can read Rows.Count without a Nothing
        ' check.
        If myDataSet.Tables.Count = 0 Then Return New DataTable
        Return myDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Lists rows of the current company joined with type name, last-place date and time,
    ''' place-chart full name and user names. The result is filtered by archive unit, optionally by
    ''' type and place chart, by active state, and finally by the caller's Where_ text. A value of
    ''' -1 for the type or place-chart argument means "no filter on it".
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive _
                               , ByVal AR_ArchiveUnit_ID_ As Long _
                               , ByVal AR_ObjectToArchiveType_ID_ As Long _
                               , ByVal AR_PlacesChart_ID_ As Long _
                               , ByVal Where_ As String) As DataTable
        Dim myDataSet As New DataSet
        Dim myDataAdapter As New SqlDataAdapter
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Try
            Dim IsActive_String As String = ""
            ' An enum value matching none of the three cases leaves the string empty, which
            ' behaves like All. ActiveOnly adds "and (A.IsActive=1)" and DeactiveOnly adds "=0".
            Select Case IsActive_
                Case Enums.IsActive.All : IsActive_String = ""
                Case Enums.IsActive.ActiveOnly : IsActive_String = "and (A." & IsActive & "=1)"
                Case Enums.IsActive.DeactiveOnly : IsActive_String = "and (A." & IsActive & "=0)"
            End Select

            ' Extra columns are aliased with suffixes, so AR_ObjectToArchiveType_ID_N holds the
            ' type name. AR_ObjectToArchivePlace_ID_Last_FDate and
            ' AR_ObjectToArchivePlace_ID_Last_FTime hold the last place's date and time, and
            ' InsertedBy_N and UpdatedBy_N hold user names. Names built from the constants change
            ' if the constants change.
            Dim SqlStr_FieldSection As String = "SELECT A.*" & vbCrLf & _
                                                ",OTAT." & RowName & " AS " & AR_ObjectToArchiveType_ID & "_N" & vbCrLf & _
                                                ",OTAP.FDate AS " & AR_ObjectToArchivePlace_ID_Last & "_" & FDate & vbCrLf & _
                                                ",OTAP.FTime AS " & AR_ObjectToArchivePlace_ID_Last & "_" & FTime & vbCrLf & _
                                                ",PC.FullRowName AS AR_PlacesChart_ID_N" & vbCrLf & _
                                                ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf & _
                                                ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf & _
                                                ""

            ' The place chart is reached through the last-place row OTAP, not through A, so a row
            ' with no last place gets NULL for AR_PlacesChart_ID_N.
            Dim SqlStr_JoinSection As String = "FROM " & TableName_ & " A " & vbCrLf & _
                                                "LEFT JOIN AR_ObjectToArchiveType OTAT ON A.AR_ObjectToArchiveType_ID = OTAT.RowID" & vbCrLf & _
                                                "LEFT JOIN AR_ObjectToArchivePlace OTAP ON A." & AR_ObjectToArchivePlace_ID_Last & " = OTAP.RowID" & vbCrLf & _
                                                "LEFT JOIN AR_PlacesChart PC ON OTAP.AR_PlacesChart_ID = PC.RowID" & vbCrLf & _
                                                "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf & _
                                                "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf & _
                                                ""

            ' The archive-unit test reads OTAT, which is LEFT JOINed. A row whose type does not
            ' resolve has NULL there and is dropped, so only rows with a matching type appear.
            Dim SqlStr_WhereSection As String = "WHERE (1=1)" & vbCrLf & _
                                                "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf & _
                                                "AND (OTAT.AR_ArchiveUnit_ID = @AR_ArchiveUnit_ID)" & vbCrLf & _
                                                ""

            If AR_ObjectToArchiveType_ID_ <> -1 Then _
            SqlStr_WhereSection &= "AND (A." & AR_ObjectToArchiveType_ID & " = @" & AR_ObjectToArchiveType_ID & ")" & vbCrLf

            ' This test also reads OTAP, so when it is applied, rows without a last place are
            ' excluded.
            If AR_PlacesChart_ID_ <> -1 Then _
            SqlStr_WhereSection &= "AND (OTAP.AR_PlacesChart_ID = @AR_PlacesChart_ID)" & vbCrLf

            SqlStr_WhereSection &= IsActive_String & vbCrLf

            Dim SqlStr_Total As String = SqlStr_FieldSection & SqlStr_JoinSection & SqlStr_WhereSection

            ' The built query becomes the derived table Q. Where_ is appended after "WHERE (1=1)",
            ' so it must begin with AND or OR, and it may use the alias columns such as
            ' AR_PlacesChart_ID_N. An empty Where_ leaves the outer filter as (1=1). The session
            ' runs at READ UNCOMMITTED, so uncommitted rows from other transactions can appear.
            SqlStr_Total = " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf & _
                           "SELECT * FROM " & vbCrLf & _
                           "(" & SqlStr_Total & ")Q" & vbCrLf & _
                           "WHERE (1=1) " & vbCrLf & _
                           Where_ & vbCrLf & _
                           vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                .CommandType = CommandType.Text
                .CommandText = SqlStr_Total

                With .Parameters
                    ' Company comes from the session object, not a parameter, so this method can
                    ' never list another company's rows.
                    .AddWithValue("@" & GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@AR_ArchiveUnit_ID", AR_ArchiveUnit_ID_)
                    ' Both optional parameters are always added, including when their value is -1
                    ' and the matching condition was not appended. In that case the command
                    ' supplies them but the text does not reference them.
                    .AddWithValue("@" & AR_ObjectToArchiveType_ID, AR_ObjectToArchiveType_ID_)
                    .AddWithValue("@AR_PlacesChart_ID", AR_PlacesChart_ID_)

                End With

                myDataAdapter.SelectCommand = myCommand
                myDataAdapter.Fill(myDataSet)
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
        Finally
            myCommand.Dispose()
            myDataAdapter.Dispose()
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If
        End Try
        If myDataSet.Tables.Count = 0 Then Return New DataTable
        Return myDataSet.Tables(0)
    End Function
#End Region

#Region "Utility"
    ''' <summary>
    ''' Returns True only when the COUNT comes back 0 for the given company and type. A failed query
    ''' also leaves RetVal False, so an error reads as "not unique".
    ''' </summary>
    Public Function IsUnique_RowCode(ByVal RowCode_ As String, ByVal RowID_ As Long, ByVal AR_ObjectToArchiveType_ID_ As Long) As Boolean
        Dim RetVal As Boolean = False
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Dim SqlStr As String
        Try
            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT COUNT(*) " & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            SqlStr &= "AND (A." & AR_ObjectToArchiveType_ID & " = @" & AR_ObjectToArchiveType_ID & ")" & vbCrLf
            ' A row collides if its RowCode equals the given code as typed or either of the forms
            ' returned by GetFarsi and GetArabic, so the three forms are treated as one code.
            SqlStr &= "AND ((A." & RowCode & " = @" & RowCode & ")" & vbCrLf
            SqlStr &= "OR (A." & RowCode & " = @" & RowCode & "_Farsi)" & vbCrLf
            SqlStr &= "OR (A." & RowCode & " = @" & RowCode & "_Arabic))" & vbCrLf
            ' Excludes the row being edited, so saving an unchanged code on an existing row still
            ' counts as unique. For a new row the caller must pass a RowID that no row has.
            SqlStr &= "AND (A." & RowID & " <> @" & RowID & ")" & vbCrLf
            SqlStr &= "" & vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                ' The timeout is set in seconds, as CommandTimeout expects. 2000 is far above the
                ' 30-second default.
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                With myCommand.Parameters
                    .AddWithValue("@" & GN_Company_ID, ERP_Common.PublicVariables.CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & RowCode, RowCode_)
                    .AddWithValue("@" & RowCode & "_Farsi", WelmeviaLibrary.WelmeviaValidation.Validating.GetFarsi(RowCode_))
                    .AddWithValue("@" & RowCode & "_Arabic", WelmeviaLibrary.WelmeviaValidation.Validating.GetArabic(RowCode_))
                    .AddWithValue("@" & RowID, RowID_)
                    .AddWithValue("@" & AR_ObjectToArchiveType_ID, AR_ObjectToArchiveType_ID_)

                    ' The scalar is normalized by GetNumericValue with 0 as its fallback before
                    ' comparing. For example, a count of 2 gives False and 0 gives True.
                    If CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(myCommand.ExecuteScalar, 0)) = 0 Then
                        RetVal = True
                    Else
                        RetVal = False
                    End If
                End With
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "IsUnique_RowCode"
            End With
        Finally
            ' The command is only released here, not disposed, unlike in the write and Select
            ' methods. The connection is closed if it was opened.
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Looks up the type id of one row on its own connection at READ UNCOMMITTED. RetVal starts at
    ''' -1 and stays -1 when an exception is caught.
    ''' </summary>
    Public Function Get_AR_ObjectToArchiveType_ID(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Dim SqlStr As String
        Try
            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A." & AR_ObjectToArchiveType_ID & " " & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlStr &= "" & vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@" & RowID, RowID_)

                ' GetNumericValue with -1 as fallback turns the ExecuteScalar result into a number
                ' before CLng. ExecuteScalar returns Nothing when no row matches.
                RetVal = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_AR_ObjectToArchiveType_ID"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_AR_ObjectToArchiveType_ID"
            End With
        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Same shape as Get_AR_ObjectToArchiveType_ID, but reads the last-place link. The -1 fallback
    ''' also covers a row whose link is NULL, as far as GetNumericValue maps DBNull to its fallback.
    ''' </summary>
    Public Function Get_AR_ObjectToArchivePlace_ID_Last(ByVal RowID_ As Long) As Long
        Dim RetVal As Long = -1
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Dim SqlStr As String
        Try
            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A." & AR_ObjectToArchivePlace_ID_Last & " " & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlStr &= "" & vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@" & RowID, RowID_)

                RetVal = CLng(WelmeviaLibrary.WelmeviaValidation.Validating.GetNumericValue(.ExecuteScalar, -1))
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_AR_ObjectToArchivePlace_ID_Last"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_AR_ObjectToArchivePlace_ID_Last"
            End With
        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the RowCode of one row via GetStringValue with "" as its fallback. An empty result
    ''' therefore means no row, a null value or an error, and Err_ distinguishes the error case.
    ''' </summary>
    Public Function Get_RowCode(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Dim SqlStr As String
        Try
            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A." & RowCode & " " & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlStr &= "" & vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@" & RowID, RowID_)

                RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowCode"
            End With
        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Same pattern as Get_RowCode, for the RowName column.
    ''' </summary>
    Public Function Get_RowName(ByVal RowID_ As Long) As String
        Dim RetVal As String = ""
        Dim myConnection As New SqlConnection(PublicVariables.CnString)
        Dim myCommand As New SqlCommand
        Dim SqlStr As String
        Try
            SqlStr = ""
            SqlStr &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            SqlStr &= "SELECT A." & RowName & " " & vbCrLf
            SqlStr &= "FROM " & TableName_ & " A" & vbCrLf
            SqlStr &= "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            SqlStr &= "" & vbCrLf

            myConnection.Open()
            With myCommand
                .Connection = myConnection
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = SqlStr

                .Parameters.AddWithValue("@" & RowID, RowID_)

                RetVal = WelmeviaLibrary.WelmeviaValidation.Validating.GetStringValue(.ExecuteScalar, "")
            End With
        Catch exp As SqlException
            With PublicVariables.Err_
                .ErrDesc = exp.Message
                .ErrNumber = Err.Number & "/" & exp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Catch exp As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_RowName"
            End With
        Finally
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
            End If

        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' A pre-edit check: the row must still exist, read on a fresh connection through
    ''' Select_By_RowID. Err_ is cleared first, so a stale message from an earlier call cannot be
    ''' shown.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        PublicVariables.Err_.ClearErr()

        ' A failed select also yields zero rows. In that case Select_By_RowID's own message in
        ' Err_ is overwritten by the not-found text set here.
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            ' The message is stored in ErrDesc only; it is shown on the next lines only when
            ' IsShowErrMsg_ is True.
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
        Else
            RetVal = True
        End If

        ' Callers passing False get just the Boolean and can read or show Err_ themselves.
        If Not RetVal And IsShowErrMsg_ Then _
        PublicVariables.Err_.MsgErr()

        Return RetVal
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit with a delete-specific message. No check for rows that
    ''' reference this one is made here.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        Dim RetVal As Boolean = False

        PublicVariables.Err_.ClearErr()

        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
        Else
            RetVal = True
        End If

        ' As in CanEdit, MsgErr is called only on failure and only when requested.
        If Not RetVal And IsShowErrMsg_ Then _
        PublicVariables.Err_.MsgErr()

        Return RetVal
    End Function
#End Region

End Class

End Namespace
