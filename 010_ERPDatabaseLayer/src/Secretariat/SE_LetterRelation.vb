Imports ERP_Common
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.Common
Imports WelmeviaLibrary.WelmeviaSQL
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace Secretariat
''' <summary>
''' Data-access class for relation rows that link two letters, a left and a right one, each named by
''' a type plus an incoming-letter or outgoing-letter ID. Writes (Insert_, Update_, Delete_) run on
''' the connection and transaction held by the instance. Reads (Select_By_RowID, Select_All) open
''' their own short-lived connection from PublicVariables.CnString. Every method reports failures
''' through the shared PublicVariables.Err_ object, so callers read that object after a False result
''' or a caught exception.
''' </summary>
Public Class SE_LetterRelation

    ''' <summary>
    ''' Prefix for the routine name written into Err_.ErrRutine, so an error in Insert_ is recorded
    ''' as this text followed by "Insert_".
    ''' </summary>
    Private Const ClassFullName_ As String = "ERP_DatabaseLayer.Secretariat.SE_LetterRelation."
    ''' <summary>
    ''' Table name handed to SQL_Builder by each write method and to Build_SelectAll_Command;
    ''' Select_All writes the table name into its own SQL text instead.
    ''' </summary>
    Public Const TableName_ As String = "SE_LetterRelation"

    ''' <summary>
    ''' Supplied by the caller and never opened, committed or closed here; Insert_, Update_ and
    ''' Delete_ attach it to their commands, so several writes can share one caller-controlled
    ''' transaction.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection

#Region "Public Comman Fields Name"

    '------------------------------
    Public Const RowID As String = "RowID"
    ''' <summary>
    ''' Column-name constants used as the field lists for SQL_Builder and as parameter names; the
    ''' Left and Right groups mirror each other, one group per side of the relation.
    ''' </summary>
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SE_Fix_LetterType_ID_Left As String = "SE_Fix_LetterType_ID_Left"
    Public Const SE_InputLetter_ID_Left As String = "SE_InputLetter_ID_Left"
    Public Const SE_OutputLetter_ID_Left As String = "SE_OutputLetter_ID_Left"
    Public Const SE_Fix_LetterType_ID_Right As String = "SE_Fix_LetterType_ID_Right"
    Public Const SE_InputLetter_ID_Right As String = "SE_InputLetter_ID_Right"
    Public Const SE_OutputLetter_ID_Right As String = "SE_OutputLetter_ID_Right"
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

    ''' <summary>
    ''' Use this constructor before calling the write methods, because they take the connection and
    ''' transaction from these two fields.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Me.Transaction = _Transaction
        Me.Connection = _Connection
    End Sub

    ''' <summary>
    ''' Leaves Connection and Transaction as Nothing. That is enough for the read methods and
    ''' CanEdit/CanDelete, which open their own connection, but the write methods need both
    ''' properties set first.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Can be swapped between calls; each write method reads the current value when it builds its
    ''' command.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Get
            Return Me.Transaction_
        End Get
        Set(ByVal value As SqlTransaction)
            Me.Transaction_ = value
        End Set
    End Property

    Public Property Connection() As SqlConnection
        Get
            Return Me.Connection_
        End Get
        Set(ByVal value As SqlConnection)
            Me.Connection_ = value
        End Set
    End Property

#End Region

#Region "CRUD Function"

    ''' <summary>
    ''' The -1 sentinel marks "no letter on this side", so a left incoming letter 57 with left
    ''' outgoing -1 stores 57 and NULL. Returns True only if the command ran; on any exception it
    ''' returns False, with details in PublicVariables.Err_, and the exception is not rethrown.
    ''' </summary>
    Public Function Insert_(ByVal SE_Fix_LetterType_ID_Left_ As Integer,
                            ByVal SE_InputLetter_ID_Left_ As Object,
                           ByVal SE_OutputLetter_ID_Left_ As Object,
                            ByVal SE_Fix_LetterType_ID_Right_ As Integer,
                           ByVal SE_InputLetter_ID_Right_ As Object,
                            ByVal SE_OutputLetter_ID_Right_ As Object,
                           ByVal RowDesc_ As String,
                           ByVal UniqueIdentifierValue_ As String) As Boolean

        ' Starts at False, so every exception path, which never reaches the True assignment,
        ' returns False.
        Insert_ = False
        Dim Insert_Command As New SqlCommand

        Try


            ' The ID parameters are Object so they can hold either an ID or DBNull.Value; -1 is
            ' turned into DBNull so the column receives SQL NULL instead of -1.
            If SE_InputLetter_ID_Left_ = -1 Then SE_InputLetter_ID_Left_ = DBNull.Value
            If SE_OutputLetter_ID_Left_ = -1 Then SE_OutputLetter_ID_Left_ = DBNull.Value
            If SE_InputLetter_ID_Right_ = -1 Then SE_InputLetter_ID_Right_ = DBNull.Value
            If SE_OutputLetter_ID_Right_ = -1 Then SE_OutputLetter_ID_Right_ = DBNull.Value

            ' The company and the inserting user are taken from the current session, not from
            ' parameters, so a row always belongs to the logged-in company and user.
            Dim GN_Company_ID_ As Integer = CInt(PublicVariables.CurrentCompanyInfo_.RowID)
            Dim InsertedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            ' The insert date and time are computed on the client as strings when the row is
            ' written.
            Dim FDateInsert_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeInsert_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()

            ' SET Insert Values String
            Dim InsertFields() As Object
            Dim InsertValues() As Object

            ' New Object(11) gives twelve elements, because VB array bounds are upper indexes.
            ' InsertFields and InsertValues are matched by position, so adding a column means
            ' adding a name here and a value at the same index below.
            InsertFields = New Object(11) {GN_Company_ID,
                                           SE_Fix_LetterType_ID_Left,
                                           SE_InputLetter_ID_Left,
                                           SE_OutputLetter_ID_Left,
                                           SE_Fix_LetterType_ID_Right,
                                           SE_InputLetter_ID_Right,
                                           SE_OutputLetter_ID_Right,
                                           RowDesc,
                                           UniqueIdentifierValue,
                                           InsertedBy,
                                           FDateInsert,
                                           FTimeInsert}
            ' The order must match InsertFields exactly; a shift pairs a value with the wrong
            ' column.
            InsertValues = New Object(11) {GN_Company_ID_,
                                           SE_Fix_LetterType_ID_Left_,
                                           SE_InputLetter_ID_Left_,
                                           SE_OutputLetter_ID_Left_,
                                           SE_Fix_LetterType_ID_Right_,
                                           SE_InputLetter_ID_Right_,
                                           SE_OutputLetter_ID_Right_,
                                           RowDesc_,
                                           UniqueIdentifierValue_,
                                           InsertedBy_,
                                           FDateInsert_,
                                           FTimeInsert_}
            ' The builder returns a new command, so the SqlCommand created above is replaced here;
            ' the connection and transaction must be attached afterwards, as the next lines do.
            Insert_Command = SQL_Builder.Build_Insert_Command(TableName_, InsertFields, InsertValues)
            Insert_Command.Connection = Me.Connection_
            Insert_Command.Transaction = Me.Transaction_
            Insert_Command.ExecuteNonQuery()
            ' Reached only if ExecuteNonQuery did not throw; the affected row count is not
            ' checked.
            Insert_ = True
        Catch Sqlex_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = Sqlex_.Message
                .ErrNumber = Err.Number & "/" & Sqlex_.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Finally
            Insert_Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Changes only the right-hand letter, IsActive, RowDesc and the update audit columns. The left
    ''' letter, company and insert audit stay as stored. Like Insert_, it returns False on failure
    ''' and keeps the exception in PublicVariables.Err_.
    ''' </summary>
    Public Function Update_(ByVal RowID_ As Long, _
                           ByVal SE_Fix_LetterType_ID_Right_ As Integer, _
                             ByVal SE_InputLetter_ID_Right_ As Object, _
                            ByVal SE_OutputLetter_ID_Right_ As Object, _
                            ByVal RowDesc_ As String, _
                         ByVal IsActive_ As Boolean) As Boolean

        Update_ = False
        Dim Update_Command As New SqlCommand

        Try

            ' The same -1 to NULL mapping as Insert_, applied to the right side only, because the
            ' left side is not updated.
            If SE_InputLetter_ID_Right_ = -1 Then SE_InputLetter_ID_Right_ = DBNull.Value
            If SE_OutputLetter_ID_Right_ = -1 Then SE_OutputLetter_ID_Right_ = DBNull.Value

            Dim UpdatedBy_ As Integer = CInt(PublicVariables.CurrentUserInfo_.RowID)
            Dim FDateUpdate_ As String = WelmeviaLibrary.FarsiDate.strFarsiDate
            Dim FTimeUpdate_ As String = WelmeviaLibrary.Common.Common.MyFormatTime()
            ' These two values carry SQL expression text behind a marker prefix, not plain data.
            ' They are meant to let the server clock set UpdateServerDateTime and to raise
            ' RowUpdateVersion by one from its stored value, for example 3 to 4, depending on how
            ' SQL_Builder treats the marker.
            Dim UpdateServerDateTime_ As String = "<<Sql_Keyword>> GETDATE() "
            Dim RowUpdateVersion_ As String = "<<Sql_Keyword>> (RowUpdateVersion + 1) "

            ' Set Update Values String
            Dim UpdateFields() As Object
            Dim UpdateValues() As Object

            ' Fields and values pair by position, ten each; keep both arrays in the same order.
            UpdateFields = New Object() {SE_Fix_LetterType_ID_Right, _
                                         SE_InputLetter_ID_Right, _
                                         SE_OutputLetter_ID_Right, _
                                         IsActive, _
                                         RowDesc, _
                                         UpdatedBy, _
                                         FDateUpdate, _
                                         FTimeUpdate, _
                                         UpdateServerDateTime, _
                                         RowUpdateVersion}
            UpdateValues = New Object() {SE_Fix_LetterType_ID_Right_, _
                                         SE_InputLetter_ID_Right_, _
                                         SE_OutputLetter_ID_Right_, _
                                         IsActive_, _
                                         RowDesc_, _
                                         UpdatedBy_, _
                                         FDateUpdate_, _
                                         FTimeUpdate_, _
                                         UpdateServerDateTime_, _
                                         RowUpdateVersion_}
            ' The WHERE text names the parameter @RowID, but the builder does not receive its
            ' value, so the parameter must be added to the command afterwards, as on the next
            ' lines.
            Update_Command = SQL_Builder.Build_Update_Command(TableName_, UpdateFields, UpdateValues, "(" & RowID & " = @" & RowID & ")")
            Update_Command.Connection = Me.Connection_
            Update_Command.Transaction = Me.Transaction_
            ' Supplies the value for the @RowID placeholder in the WHERE clause; without it the
            ' command fails when executed.
            Update_Command.Parameters.AddWithValue("@" & RowID, RowID_)

            Update_Command.ExecuteNonQuery()
            Update_ = True

        Catch Sqlex_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = Sqlex_.Message
                .ErrNumber = Err.Number & "/" & Sqlex_.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Catch ex_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_"
            End With
        Finally
            Update_Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Removes the row whose RowID matches. As with the other writes, it uses the instance
    ''' transaction and returns False with Err_ filled on failure. A RowID that matches no row still
    ''' returns True, because the affected count is not checked.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean

        Delete_ = False

        '----------------------------------
        Dim Delete_Command As New SqlCommand

        Try
            Dim DeleteFields() As Object
            Dim DeleteValues() As Object
            ' One field and one value: the builder receives the RowID column and the ID to match.
            DeleteFields = New Object() {RowID}
            DeleteValues = New Object() {RowID_}

            Delete_Command = SQL_Builder.Build_Delete_Command(TableName_, DeleteFields, DeleteValues)
            Delete_Command.Connection = Me.Connection_
            Delete_Command.Transaction = Me.Transaction_

            Delete_Command.ExecuteNonQuery()
            Delete_ = True

        Catch Sqlex_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = Sqlex_.Message
                .ErrNumber = Err.Number & "/" & Sqlex_.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            Delete_Command.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every column of one row as a DataTable, or an empty table when no row matches.
    ''' Unlike the writes, errors are logged to Err_ and then rethrown, so callers get an exception
    ''' rather than a flag.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable

        Dim Dataset_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        ' This local has the same name as the class field and hides it, so the query runs on a new
        ' connection outside the instance transaction.
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand

        Try
            Connection_.Open()
            ' The filter uses an @RowID parameter rather than pasting the ID into the text; its
            ' value is added two lines below.
            Command_ = SQL_Builder.Build_SelectAll_Command(TableName_, RowID & " = @" & RowID)
            Command_.Connection = Connection_
            Command_.Parameters.AddWithValue("@" & RowID, RowID_)

            Adapter_.SelectCommand = Command_
            Adapter_.Fill(Dataset_)

        Catch Sqlex_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = Sqlex_.Message
                .ErrNumber = Err.Number & "/" & Sqlex_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            ' Rethrows after logging, so the Return below is reached only on success and the
            ' Finally block still closes the connection.
            Throw

        Catch ex_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally
            Command_.Dispose()
            Adapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()

        End Try

        ' Fill creates the first table even when the query returns no rows, so callers can test
        ' Rows.Count, as CanEdit and CanDelete do.
        Return Dataset_.Tables(0)

    End Function

    ''' <summary>
    ''' For each ID argument, -1 means "do not filter on this column". Where_ is appended after
    ''' WHERE (1=1) on the outer query, so it must be empty or start with AND. It can refer to
    ''' computed columns such as IndicatorBookNo_Left, because it filters the wrapped result Q.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As Enums.IsActive, _
                               ByVal SE_Fix_LetterType_ID_Left_ As Integer, _
                            ByVal SE_InputLetter_ID_Left_ As Long, _
                           ByVal SE_OutputLetter_ID_Left_ As Long, _
                               ByVal SE_Fix_LetterType_ID_Right_ As Integer, _
                            ByVal SE_InputLetter_ID_Right_ As Long, _
                           ByVal SE_OutputLetter_ID_Right_ As Long, _
                           ByVal Where_ As String) As DataTable

        Dim Dataset_ As New DataSet
        Dim Adapter_ As New SqlDataAdapter
        Dim Connection_ As New SqlConnection(PublicVariables.CnString)
        Dim Command_ As New SqlCommand

        Try
            '--------------------
            Dim msWhere As String = ""
            ' Any IsActive value other than Active or DeActive, including All, adds no activity
            ' filter.
            Select Case IsActive_
                Case Is = Enums.IsActive.All
                    msWhere = ""
                Case Is = Enums.IsActive.Active
                    msWhere = "and (A.IsActive=1)"
                Case Is = Enums.IsActive.DeActive
                    msWhere = "and (A.IsActive=0)"
                Case Else
                    msWhere = ""
            End Select
            '-----------------
            Dim sqlStr_Select_ As String = ""
            sqlStr_Select_ &= "SELECT A.*" & vbCrLf
            ' Each side's letter type has its caption joined in; FLTL is the left join and FLTR
            ' the right join of the same type table.
            sqlStr_Select_ &= ",FLTL.Caption AS SE_Fix_LetterType_ID_Left_N" & vbCrLf

            ' The letter type selects which joined table supplies the value. Type 1 reads from the
            ' incoming-letter join (ILL) and type 2 from the outgoing-letter join (OLL). Any other
            ' type has no ELSE branch and gives NULL. For example, left type 2 with outgoing ID 40
            ' shows the date of outgoing letter 40.
            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Left  = 1 THEN ILL.FDate" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Left = 2 THEN OLL.FDate" & vbCrLf
            sqlStr_Select_ &= "END AS FDateSaveInIndicatorBook_Left" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Left = 1 THEN ILL.FDateLetter" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Left = 2 THEN OLL.FDateLetter" & vbCrLf
            sqlStr_Select_ &= "END AS FDateLetter_Left" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Left = 1 THEN ILL.IndicatorBookNo" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Left = 2 THEN OLL.IndicatorBookNo" & vbCrLf
            sqlStr_Select_ &= "END AS IndicatorBookNo_Left" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Left = 1 THEN ILL.LetterTopic" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Left = 2 THEN OLL.LetterTopic" & vbCrLf
            sqlStr_Select_ &= "END AS LetterTopic_Left" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Left = 1 THEN ILL.LetterSummary" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Left = 2 THEN OLL.LetterSummary" & vbCrLf
            sqlStr_Select_ &= "END AS LetterSummary_Left" & vbCrLf

            sqlStr_Select_ &= ",FLTR.Caption AS SE_Fix_LetterType_ID_Right_N" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Right  = 1 THEN ILR.FDate" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Right = 2 THEN OLR.FDate" & vbCrLf
            sqlStr_Select_ &= "END AS FDateSaveInIndicatorBook_Right" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Right = 1 THEN ILR.FDateLetter" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Right = 2 THEN OLR.FDateLetter" & vbCrLf
            sqlStr_Select_ &= "END AS FDateLetter_Right" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Right = 1 THEN ILR.IndicatorBookNo" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Right = 2 THEN OLR.IndicatorBookNo" & vbCrLf
            sqlStr_Select_ &= "END AS IndicatorBookNo_Right" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Right = 1 THEN ILR.LetterTopic" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Right = 2 THEN OLR.LetterTopic" & vbCrLf
            sqlStr_Select_ &= "END AS LetterTopic_Right" & vbCrLf

            sqlStr_Select_ &= ",CASE WHEN A.SE_Fix_LetterType_ID_Right = 1 THEN ILR.LetterSummary" & vbCrLf
            sqlStr_Select_ &= "WHEN A.SE_Fix_LetterType_ID_Right = 2 THEN OLR.LetterSummary" & vbCrLf
            sqlStr_Select_ &= "END AS LetterSummary_Right" & vbCrLf

            sqlStr_Select_ &= ",U1.RowName AS InsertedBy_N" & vbCrLf
            sqlStr_Select_ &= ",U2.RowName AS UpdatedBy_N" & vbCrLf
            ' All joins are LEFT JOINs, so a relation row still appears when a letter, type or
            ' user row is missing or its ID column is NULL; the columns from that join are then
            ' NULL.
            sqlStr_Select_ &= "FROM SE_LetterRelation A " & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_Fix_LetterType FLTL ON A.SE_Fix_LetterType_ID_Left = FLTL.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_InputLetter ILL ON A.SE_InputLetter_ID_Left = ILL.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_OutputLetter OLL ON A.SE_OutputLetter_ID_Left = OLL.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_Fix_LetterType FLTR ON A.SE_Fix_LetterType_ID_Right = FLTR.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_InputLetter ILR ON A.SE_InputLetter_ID_Right = ILR.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SE_OutputLetter OLR ON A.SE_OutputLetter_ID_Right = OLR.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SC_UserInfo U1 ON A.InsertedBy = U1.RowID" & vbCrLf
            sqlStr_Select_ &= "LEFT JOIN SC_UserInfo U2 ON A.UpdatedBy = U2.RowID" & vbCrLf
            sqlStr_Select_ &= ("WHERE (1=1)") & vbCrLf

            ' The company filter always applies, using the current session's company, so rows of
            ' other companies never appear whatever the caller passes.
            sqlStr_Select_ &= ("AND (A.GN_Company_ID = @" & GN_Company_ID & ")") & vbCrLf
            sqlStr_Select_ &= msWhere & vbCrLf

            ' Each optional filter is appended only when its argument is not -1; the matching
            ' parameter is added later in every case.
            If SE_Fix_LetterType_ID_Left_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_Fix_LetterType_ID_Left = @SE_Fix_LetterType_ID_Left)") & vbCrLf
            End If
            If SE_InputLetter_ID_Left_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_InputLetter_ID_Left = @SE_InputLetter_ID_Left)") & vbCrLf

            End If
            If SE_OutputLetter_ID_Left_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_OutputLetter_ID_Left = @SE_OutputLetter_ID_Left)") & vbCrLf
            End If

            If SE_Fix_LetterType_ID_Right_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_Fix_LetterType_ID_Right = @SE_Fix_LetterType_ID_Right)") & vbCrLf
            End If

            If SE_InputLetter_ID_Right_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_InputLetter_ID_Right = @SE_InputLetter_ID_Right)") & vbCrLf
            End If

            If SE_OutputLetter_ID_Right_ <> -1 Then
                sqlStr_Select_ &= ("AND (A.SE_OutputLetter_ID_Right = @SE_OutputLetter_ID_Right)") & vbCrLf
            End If

            ' The inner SELECT is wrapped as derived table Q so that the caller's Where_ can use
            ' the aliased columns computed above.
            Dim sqlStr_SelectAll As String = ""
            ' Read-uncommitted isolation lets this query read rows that other transactions have
            ' not yet committed.
            sqlStr_SelectAll &= " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            sqlStr_SelectAll &= "SELECT * FROM " & vbCrLf
            sqlStr_SelectAll &= "(" & sqlStr_Select_ & ")Q" & vbCrLf
            sqlStr_SelectAll &= "WHERE (1=1) " & vbCrLf
            ' Appended as raw text with no parameters; an empty string leaves only WHERE (1=1),
            ' which returns all rows of Q.
            sqlStr_SelectAll &= Where_ & vbCrLf
            sqlStr_SelectAll &= vbCrLf
            '--------------------
            Connection_.Open()
            Command_.Connection = Connection_
            Command_.CommandType = CommandType.Text
            Command_.CommandText = sqlStr_SelectAll
            With Command_
                ' All seven parameters are added on every call, including those whose filter was
                ' not appended; a parameter that the text does not use has no effect on the query.
                .Parameters.AddWithValue("@" & GN_Company_ID, PublicVariables.CurrentCompanyInfo_.RowID)

                .Parameters.AddWithValue("@SE_Fix_LetterType_ID_Left", SE_Fix_LetterType_ID_Left_)
                .Parameters.AddWithValue("@SE_InputLetter_ID_Left", SE_InputLetter_ID_Left_)
                .Parameters.AddWithValue("@SE_OutputLetter_ID_Left", SE_OutputLetter_ID_Left_)

                .Parameters.AddWithValue("@SE_Fix_LetterType_ID_Right", SE_Fix_LetterType_ID_Right_)
                .Parameters.AddWithValue("@SE_InputLetter_ID_Right", SE_InputLetter_ID_Right_)
                .Parameters.AddWithValue("@SE_OutputLetter_ID_Right", SE_OutputLetter_ID_Right_)
            End With

            Adapter_.SelectCommand = Command_

            Adapter_.Fill(Dataset_)

        Catch Sqlex_ As SqlException
            With PublicVariables.Err_
                .ErrDesc = Sqlex_.Message
                .ErrNumber = Err.Number & "/" & Sqlex_.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Catch ex_ As Exception
            With PublicVariables.Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Finally
            Command_.Dispose()
            Adapter_.Dispose()
            If Connection_.State = ConnectionState.Open Then Connection_.Close()

        End Try

        ' Reached only when Fill succeeded, because both Catch blocks rethrow; the first table
        ' holds the combined result.
        Return Dataset_.Tables(0)

    End Function

    ''' <summary>
    ''' Returns True only when the row still exists in the database. It reads through
    ''' Select_By_RowID, so a database error propagates as an exception instead of returning False.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, Optional ByVal IsShowErrMsg_ As Boolean = False) As Boolean

        CanEdit = False
        ' Clears any earlier error first, so a message shown below belongs to this check and not
        ' to an earlier call.
        PublicVariables.Err_.ClearErr()

        '-----------------------------
        Dim DT_ As DataTable = Select_By_RowID(RowID_)
        ' When the row is missing, the not-found text goes into ErrDesc and control jumps to
        ' ExitProc. When it is found, control goes to ProcessFine, which sets True and comes back
        ' to ExitProc, where no message is shown.
        If DT_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            GoTo ExitProc
        Else
            GoTo ProcessFine
        End If

ExitProc:
        If Not CanEdit And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Exit Function

' Sets the result and returns through ExitProc, the single exit of the function.
ProcessFine:
        CanEdit = True
        GoTo ExitProc

    End Function

    ''' <summary>
    ''' Same flow as CanEdit, with its own not-found text: the only check is that the row exists.
    ''' Exceptions from Select_By_RowID propagate.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, Optional ByVal IsShowErrMsg_ As Boolean = False) As Boolean

        CanDelete = False
        PublicVariables.Err_.ClearErr()

        '------------------------------
        Dim DT_ As DataTable = Select_By_RowID(RowID_)
        ' An empty table means the RowID no longer exists. The message is shown only when
        ' IsShowErrMsg_ is True, and either way the function returns False.
        If DT_.Rows.Count = 0 Then
            PublicVariables.Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo ExitProc
        Else
            GoTo ProcessFine
        End If

ExitProc:
        If Not CanDelete And IsShowErrMsg_ Then
            PublicVariables.Err_.MsgErr()
        End If
        Exit Function

ProcessFine:
        CanDelete = True
        GoTo ExitProc

    End Function

#End Region

End Class
End Namespace
