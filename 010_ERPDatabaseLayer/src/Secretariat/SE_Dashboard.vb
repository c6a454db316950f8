Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports ERP_Common.PublicVariables
Imports ERP_Common.Enums
Imports WelmeviaLibrary.FarsiDate
Imports WelmeviaLibrary.WelmeviaValidation.Validating
Imports WelmeviaLibrary.WelmeviaSQL.SQL_Builder
Imports WelmeviaLibrary.Common.Common

Namespace Secretariat
''' <summary>
''' Data-access class for the SE_Dashboard table, where each row links one sender and one receiver
''' to an input or output letter. Writes (Insert_, Update_*, Delete_) run on the caller's
''' Connection_ and Transaction_, so they commit or roll back with the caller's other work. Reads
''' open and close their own connection from CnString. Every method records failures in the shared
''' Err_ object under ClassFullName_ plus its own name. The Select methods rethrow after recording;
''' the others return False, -1 or False instead.
''' </summary>
Public Class SE_Dashboard

    ''' <summary>
    ''' Prefix for Err_.ErrRutine, so a logged error shows which method of this class failed.
    ''' </summary>
    Const ClassFullName_ As String = "ERP_DatabaseLayer.Secretariat.SE_Dashboard."

    ''' <summary>
    ''' Table name used by every built command and by the FROM clauses of the hand-written queries.
    ''' </summary>
    Public Const TableName_ As String = "SE_Dashboard"
    ''' <summary>
    ''' Each constant below is a column name of TableName_. The queries also prefix these names with
    ''' "@" to make parameter names, so renaming one changes both the column and its parameter.
    ''' </summary>
    Public Const RowID As String = "RowID"
    Public Const GN_Company_ID As String = "GN_Company_ID"
    Public Const SE_Fix_LetterType_ID As String = "SE_Fix_LetterType_ID"
    Public Const SE_InputLetter_ID As String = "SE_InputLetter_ID"
    Public Const SE_OutputLetter_ID As String = "SE_OutputLetter_ID"
    Public Const HO_OrganizationChart_ID_Sender As String = "HO_OrganizationChart_ID_Sender"
    Public Const SC_UserInfo_ID_Sender As String = "SC_UserInfo_ID_Sender"
    Public Const HO_OrganizationChart_ID_Receiver As String = "HO_OrganizationChart_ID_Receiver"
    Public Const SC_UserInfo_ID_Receiver As String = "SC_UserInfo_ID_Receiver"
    Public Const FDate_Send As String = "FDate_Send"
    Public Const FTime_Send As String = "FTime_Send"
    ''' <summary>
    ''' Set to True, with the date and time below, only by Update_IsViewdByReceiver; Insert_ stores
    ''' False and empty strings.
    ''' </summary>
    Public Const IsViewdByReceiver As String = "IsViewdByReceiver"
    Public Const FDate_ViewdByReceiver As String = "FDate_ViewdByReceiver"
    Public Const FTime_ViewdByReceiver As String = "FTime_ViewdByReceiver"
    ''' <summary>
    ''' Soft-delete flags, one per side: Select_All hides a row from the receiver's list or the
    ''' sender's list by checking the matching flag, and the row stays in the table until Delete_
    ''' removes it.
    ''' </summary>
    Public Const IsDeletedBySender As String = "IsDeletedBySender"
    Public Const IsDeletedByReceiver As String = "IsDeletedByReceiver"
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
    ''' Keeps the caller's open connection and transaction; Insert_, the Update_ methods and Delete_
    ''' attach both to their commands and neither open, commit nor close them.
    ''' </summary>
    Public Sub New(ByVal _Transaction As SqlTransaction, ByVal _Connection As SqlConnection)
        Transaction_ = _Transaction
        Connection_ = _Connection
    End Sub


    ''' <summary>
    ''' Lets a caller created with the parameterless constructor supply the transaction before any
    ''' write method is called.
    ''' </summary>
    Public Property Transaction() As SqlTransaction
        Set(ByVal Value As SqlTransaction)
            Transaction_ = Value
        End Set
        Get
            Return Transaction_
        End Get
    End Property
    ''' <summary>
    ''' Connection used by the write methods; the read methods ignore it and open their own from
    ''' CnString.
    ''' </summary>
    Public Property Connection() As SqlConnection
        Set(ByVal Value As SqlConnection)
            Connection_ = Value
        End Set
        Get
            Return Connection_
        End Get
    End Property


    ''' <summary>
    ''' Shared by every write method; both stay Nothing unless set through the first constructor or
    ''' these properties.
    ''' </summary>
    Private Transaction_ As SqlTransaction
    Private Connection_ As SqlConnection


    ''' <summary>
    ''' Chooses which soft-delete flag Select_All filters on: the first member excludes rows with
    ''' IsDeletedByReceiver set, the second excludes rows with IsDeletedBySender set.
    ''' </summary>
    Public Enum InboxOrOutBox
        نامه_های_دریافتی
        نامه_های_ارسالی
    End Enum

    ''' <summary>
    ''' Leaves Transaction_ and Connection_ as Nothing, which is enough for the read methods, which
    ''' build their own connections.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds one dashboard row and returns True only if ExecuteNonQuery finished. The letter and
    ''' organization-chart IDs are Object so they can carry DBNull.Value into the values array. The
    ''' two user IDs are Long and are always stored as given. On any exception, Err_ is filled and
    ''' False is returned without rethrowing, so the caller must check the result before committing.
    ''' </summary>
    Public Function Insert_(ByVal SE_Fix_LetterType_ID_ As Integer, ByVal SE_InputLetter_ID_ As Object, ByVal SE_OutputLetter_ID_ As Object _
                            , ByVal HO_OrganizationChart_ID_Sender_ As Object, ByVal SC_UserInfo_ID_Sender_ As Long _
                            , ByVal HO_OrganizationChart_ID_Receiver_ As Object, ByVal SC_UserInfo_ID_Receiver_ As Long _
                            , ByVal RowDesc_ As String, ByVal UniqueIdentifierValue_ As String) As Boolean
        Dim RunSuccessfull As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            ' -1 is the "none" sentinel. For example, an input-letter row is passed with
            ' SE_OutputLetter_ID_ = -1, and that column is stored as NULL rather than -1.
            If SE_InputLetter_ID_ = (-1) Then SE_InputLetter_ID_ = DBNull.Value
            If SE_OutputLetter_ID_ = (-1) Then SE_OutputLetter_ID_ = DBNull.Value
            If HO_OrganizationChart_ID_Sender_ = (-1) Then HO_OrganizationChart_ID_Sender_ = DBNull.Value
            If HO_OrganizationChart_ID_Receiver_ = (-1) Then HO_OrganizationChart_ID_Receiver_ = DBNull.Value
            ' The send date and time and the insert date and time all come from these calls, so a
            ' new row's send stamp equals its insert stamp.
            Dim FDateInsert_ As String = strFarsiDate
            Dim FTimeInsert_ As String = MyFormatTime()
            Dim IsViewdByReceiver_ As Boolean = False
            Dim FDate_ViewdByReceiver_ As String = ""
            Dim FTime_ViewdByReceiver_ As String = ""
            Dim IsDeletedBySender_ As Boolean = False
            Dim IsDeletedByReceiver_ As Boolean = False
            ' InsertedBy_ holds the current company's RowID and UpdatedBy_ holds the current
            ' user's RowID. The arrays below are matched by position, which decides which column
            ' each one reaches.
            Dim InsertedBy_ As Integer = CurrentCompanyInfo_.RowID
            Dim UpdatedBy_ As Integer = CurrentUserInfo_.RowID
            Dim FDateUpdate_ As String = strFarsiDate
            Dim FTimeUpdate_ As String = MyFormatTime()


            ' Columns and values pair strictly by index: GN_Company_ID receives InsertedBy_,
            ' FDate_Send/FTime_Send receive the insert stamp, and InsertedBy, FDateInsert and
            ' FTimeInsert receive UpdatedBy_, FDateUpdate_ and FTimeUpdate_. Adding a column means
            ' inserting its value at the same index in both arrays.
            Dim ColumnsName() As Object = {GN_Company_ID, SE_Fix_LetterType_ID, SE_InputLetter_ID, SE_OutputLetter_ID, HO_OrganizationChart_ID_Sender _
                                           , SC_UserInfo_ID_Sender, HO_OrganizationChart_ID_Receiver, SC_UserInfo_ID_Receiver, FDate_Send _
                                           , FTime_Send, IsViewdByReceiver, FDate_ViewdByReceiver, FTime_ViewdByReceiver, IsDeletedBySender _
                                           , IsDeletedByReceiver, RowDesc, UniqueIdentifierValue, InsertedBy, FDateInsert, FTimeInsert}

            Dim ValuesList() As Object = {InsertedBy_, SE_Fix_LetterType_ID_, SE_InputLetter_ID_, SE_OutputLetter_ID_, HO_OrganizationChart_ID_Sender_ _
                                          , SC_UserInfo_ID_Sender_, HO_OrganizationChart_ID_Receiver_, SC_UserInfo_ID_Receiver_, FDateInsert_ _
                                          , FTimeInsert_, IsViewdByReceiver_, FDate_ViewdByReceiver_, FTime_ViewdByReceiver_, IsDeletedBySender_ _
                                          , IsDeletedByReceiver_, RowDesc_, UniqueIdentifierValue_, UpdatedBy_, FDateUpdate_, FTimeUpdate_}

            ' Build_Insert_Command returns a new command that replaces the one created above;
            ' connection and transaction must be attached afterwards, as done next.
            Cmd = Build_Insert_Command(TableName_, ColumnsName, ValuesList)

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            RunSuccessfull = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                ' Combines the VB error number and the SqlException error code as "number/code"
                ' for the log.
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Insert_"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Insert_"
            End With

        Finally
            Cmd.Dispose()
        End Try
        Return RunSuccessfull
    End Function

    Public Function Update_IsDeletedByReceiver(ByVal RowID_ As Long, ByVal IsDeletedByReceiver_ As Boolean) As Boolean
        Dim RunSuccessfull As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim ColumnsName() As Object = {IsDeletedByReceiver}
            Dim ValuesList() As Object = {IsDeletedByReceiver_}
            Cmd = Build_Update_Command(TableName_, ColumnsName, ValuesList, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            RunSuccessfull = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsDeletedByReceiver"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsDeletedByReceiver"
            End With

        Finally
            Cmd.Dispose()
        End Try
        Return RunSuccessfull
    End Function


    ''' <summary>
    ''' Same as Update_IsDeletedByReceiver but for the sender's flag, which controls whether
    ''' Select_All lists the row in the sender's view.
    ''' </summary>
    Public Function Update_IsDeletedBySender(ByVal RowID_ As Long, ByVal IsDeletedBySender_ As Boolean) As Boolean
        Dim RunSuccessfull As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim ColumnsName() As Object = {IsDeletedBySender}
            Dim ValuesList() As Object = {IsDeletedBySender_}
            Cmd = Build_Update_Command(TableName_, ColumnsName, ValuesList, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            RunSuccessfull = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsDeletedBySender"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsDeletedBySender"
            End With

        Finally
            Cmd.Dispose()
        End Try
        Return RunSuccessfull
    End Function

    ''' <summary>
    ''' Marks a row as viewed and stamps the current date and time. Calling it again on an already
    ''' viewed row overwrites the earlier stamp. Get_IsViewdByReceiver can be used first to keep the
    ''' first view time.
    ''' </summary>
    Public Function Update_IsViewdByReceiver(ByVal RowID_ As Long) As Boolean
        Dim RunSuccessfull As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim IsViewdByReceiver_ = True
            Dim FDate_ViewdByReceiver_ As String = strFarsiDate
            Dim FTime_ViewdByReceiver_ As String = MyFormatTime()
            Dim ColumnsName() As Object = {IsViewdByReceiver, FDate_ViewdByReceiver, FTime_ViewdByReceiver}
            Dim ValuesList() As Object = {IsViewdByReceiver_, FDate_ViewdByReceiver_, FTime_ViewdByReceiver_}
            Cmd = Build_Update_Command(TableName_, ColumnsName, ValuesList, "(RowID = @RowID)")

            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.Parameters.AddWithValue("@RowID", RowID_)
            Cmd.ExecuteNonQuery()
            RunSuccessfull = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Update_IsViewdByReceiver"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Update_IsViewdByReceiver"
            End With

        Finally
            Cmd.Dispose()
        End Try
        Return RunSuccessfull
    End Function

    ''' <summary>
    ''' Physically removes the row inside the caller's transaction; the soft-delete flags above are
    ''' the alternative that keeps the row.
    ''' </summary>
    Public Function Delete_(ByVal RowID_ As Long) As Boolean
        Dim RunSuccessfull As Boolean = False
        Dim Cmd As New SqlCommand

        Try
            Dim ColumnsName() As Object = {RowID}
            Dim ValuesList() As Object = {RowID_}
            ' Build_Delete_Command receives the RowID column and value as one-element arrays, so
            ' the row is matched on RowID.
            Cmd = Build_Delete_Command(TableName_, ColumnsName, ValuesList)
            Cmd.Connection = Connection_
            Cmd.Transaction = Transaction_
            Cmd.ExecuteNonQuery()
            RunSuccessfull = True

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Delete_"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Delete_"
            End With

        Finally
            Cmd.Dispose()
        End Try
        Return RunSuccessfull
    End Function


    ''' <summary>
    ''' Reads every column of one row on a private connection, outside the caller's transaction, so
    ''' a row inserted in an uncommitted caller transaction may not be returned. An unknown RowID
    ''' gives a table with zero rows, which CanEdit and CanDelete rely on. Errors are logged and
    ''' rethrown.
    ''' </summary>
    Public Function Select_By_RowID(ByVal RowID_ As Long) As DataTable
        Dim myRs As New DataSet
        Dim myDa As New SqlDataAdapter
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand

        Try
            myCn.Open()

            myCmd = Build_SelectAll_Command(TableName_, "RowID = @RowID")
            myCmd.Connection = myCn
            myCmd.Parameters.AddWithValue("@RowID", RowID_)
            myDa.SelectCommand = myCmd
            myDa.Fill(myRs)


        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_By_RowID"
            End With
            Throw

        Finally
            ' Runs on success and failure alike; the connection is closed only if Open succeeded.
            myCmd.Dispose()
            myDa.Dispose()
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        ' Reached only after a successful Fill, because both Catch blocks rethrow.
        Return myRs.Tables(0)
    End Function

    ''' <summary>
    ''' Lists dashboard rows of the current company with letter details and user names resolved.
    ''' Each ID argument equal to -1 means "no filter on that column". Where_ is appended verbatim
    ''' to an outer query, so it must be empty or start with AND. It can refer to any column the
    ''' inner query produces, such as LetterTopic or SC_UserInfo_ID_Sender_N.
    ''' </summary>
    Public Function Select_All(ByVal IsActive_ As ERP_Common.Enums.IsActive, ByVal InboxOrOutBox_ As InboxOrOutBox, ByVal SE_Fix_LetterType_ID_ As Integer, ByVal SE_InputLetter_ID_ As Long, ByVal SE_OutputLetter_ID_ As Long, ByVal SC_UserInfo_ID_Sender_ As Long, ByVal SC_UserInfo_ID_Receiver_ As Long, ByVal Where_ As String) As DataTable
        Dim myRs As New DataSet
        Dim myDa As New SqlDataAdapter
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand

        Try
            Dim ActiveCondition As String = ""

            ' A value outside the three listed leaves ActiveCondition empty, which behaves like
            ' All.
            Select Case IsActive_
                Case ERP_Common.Enums.IsActive.All
                    ActiveCondition = ""
                Case ERP_Common.Enums.IsActive.Active
                    ActiveCondition = "and (A." & IsActive & "=1)"
                Case ERP_Common.Enums.IsActive.DeActive
                    ActiveCondition = "and (A." & IsActive & "=0)"
            End Select


            Dim Str_Where_ As String = ""
            Str_Where_ += "SELECT A.*" & vbCrLf
            Str_Where_ += ",FLT.Caption AS " & SE_Fix_LetterType_ID & "_N" & vbCrLf
            ' Letter type 1 takes its details from the SE_InputLetter join and type 2 from
            ' SE_OutputLetter. For example, a row with type 2 and SE_OutputLetter_ID = 7 gets
            ' FDate, FDateLetter, IndicatorBookNo, LetterTopic and LetterSummary of output letter
            ' 7. Any other type yields NULL in all five columns.
            Str_Where_ += ",CASE WHEN A.SE_Fix_LetterType_ID = 1 THEN IL.FDate" & vbCrLf
            Str_Where_ += "WHEN A.SE_Fix_LetterType_ID = 2 THEN OL.FDate" & vbCrLf
            Str_Where_ += "END AS FDateSaveInIndicatorBook" & vbCrLf
            Str_Where_ += ",CASE WHEN A.SE_Fix_LetterType_ID = 1 THEN IL.FDateLetter" & vbCrLf
            Str_Where_ += "WHEN A.SE_Fix_LetterType_ID = 2 THEN OL.FDateLetter" & vbCrLf
            Str_Where_ += "END AS FDateLetter" & vbCrLf
            Str_Where_ += ",CASE WHEN A.SE_Fix_LetterType_ID = 1 THEN IL.IndicatorBookNo" & vbCrLf
            Str_Where_ += "WHEN A.SE_Fix_LetterType_ID = 2 THEN OL.IndicatorBookNo" & vbCrLf
            Str_Where_ += "END AS IndicatorBookNo" & vbCrLf
            Str_Where_ += ",CASE WHEN A.SE_Fix_LetterType_ID = 1 THEN IL.LetterTopic" & vbCrLf
            Str_Where_ += "WHEN A.SE_Fix_LetterType_ID = 2 THEN OL.LetterTopic" & vbCrLf
            Str_Where_ += "END AS LetterTopic" & vbCrLf
            Str_Where_ += ",CASE WHEN A.SE_Fix_LetterType_ID = 1 THEN IL.LetterSummary" & vbCrLf
            Str_Where_ += "WHEN A.SE_Fix_LetterType_ID = 2 THEN OL.LetterSummary" & vbCrLf
            Str_Where_ += "END AS LetterSummary" & vbCrLf
            Str_Where_ += ",UIS.RowName AS " & SC_UserInfo_ID_Sender & "_N" & vbCrLf
            Str_Where_ += ",UIR.RowName AS " & SC_UserInfo_ID_Receiver & "_N" & vbCrLf
            Str_Where_ += ",U1.RowName AS " & InsertedBy & "_N" & vbCrLf
            Str_Where_ += ",U2.RowName AS " & UpdatedBy & "_N" & vbCrLf
            Str_Where_ += "FROM " & TableName_ & " A " & vbCrLf
            ' LEFT JOINs keep dashboard rows whose letter or user has no match; the joined columns
            ' then come back NULL instead of the row being dropped.
            Str_Where_ += "LEFT JOIN SE_Fix_LetterType FLT ON A.SE_Fix_LetterType_ID = FLT.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SE_InputLetter IL ON A.SE_InputLetter_ID = IL.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SE_OutputLetter OL ON A.SE_OutputLetter_ID = OL.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SC_UserInfo UIS ON A.SC_UserInfo_ID_Sender = UIS.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SC_UserInfo UIR ON A.SC_UserInfo_ID_Receiver = UIR.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SC_UserInfo U1 ON A." & InsertedBy & " = U1.RowID" & vbCrLf
            Str_Where_ += "LEFT JOIN SC_UserInfo U2 ON A." & UpdatedBy & " = U2.RowID" & vbCrLf
            ' (1=1) lets every following condition, including ActiveCondition, start with AND
            ' whether or not earlier ones were added.
            Str_Where_ += "WHERE (1=1)" & vbCrLf
            Str_Where_ += "AND (A." & GN_Company_ID & " = @" & GN_Company_ID & ")" & vbCrLf
            Str_Where_ += ActiveCondition & vbCrLf
            Select Case InboxOrOutBox_
                Case Secretariat.SE_Dashboard.InboxOrOutBox.نامه_های_دریافتی
                    ' SQL Server converts the string 'False' to bit 0, so this keeps only rows the
                    ' receiver has not soft-deleted.
                    Str_Where_ += "AND (A." & Secretariat.SE_Dashboard.IsDeletedByReceiver & " = 'False')" & vbCrLf
                Case Secretariat.SE_Dashboard.InboxOrOutBox.نامه_های_ارسالی
                    Str_Where_ += "AND (A." & Secretariat.SE_Dashboard.IsDeletedBySender & " = 'False')" & vbCrLf
            End Select
            ' Each optional filter is written only when its argument is not -1. The matching
            ' parameters are still added below for all of them, and SQL Server ignores parameters
            ' the text does not use.
            If SE_Fix_LetterType_ID_ <> (-1) Then
                Str_Where_ += "AND (A." & SE_Fix_LetterType_ID & " = @" & SE_Fix_LetterType_ID & ")" & vbCrLf
            End If
            If SE_InputLetter_ID_ <> (-1) Then
                Str_Where_ += "AND (A." & SE_InputLetter_ID & " = @" & SE_InputLetter_ID & ")" & vbCrLf
            End If
            If SE_OutputLetter_ID_ <> (-1) Then
                Str_Where_ += "AND (A." & SE_OutputLetter_ID & " = @" & SE_OutputLetter_ID & ")" & vbCrLf
            End If
            If SC_UserInfo_ID_Sender_ <> (-1) Then
                Str_Where_ += "AND (A." & SC_UserInfo_ID_Sender & " = @" & SC_UserInfo_ID_Sender & ")" & vbCrLf
            End If
            If SC_UserInfo_ID_Receiver_ <> (-1) Then
                Str_Where_ += "AND (A." & SC_UserInfo_ID_Receiver & " = @" & SC_UserInfo_ID_Receiver & ")" & vbCrLf
            End If


            ' Wrapping the inner query as derived table Q lets Where_ filter on computed aliases
            ' such as FDateLetter, which a WHERE clause cannot reference at the level where they
            ' are defined.
            Dim Sql_ As String = ""
            ' READ UNCOMMITTED lets this read proceed without waiting on rows locked by other
            ' transactions, at the cost of possibly seeing data that is later rolled back.
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT * FROM " & vbCrLf
            Sql_ += "(" & Str_Where_ & ")Q" & vbCrLf
            Sql_ += "WHERE (1=1) " & vbCrLf
            Sql_ += Where_ & vbCrLf
            Sql_ += "" & vbCrLf

            myCn.Open()
            With myCmd
                .Connection = myCn
                .CommandType = CommandType.Text
                .CommandText = Sql_

                With .Parameters
                    ' The company always comes from CurrentCompanyInfo_, so a caller cannot list
                    ' another company's rows through these arguments.
                    .AddWithValue("@" & GN_Company_ID, CurrentCompanyInfo_.RowID)
                    .AddWithValue("@" & SE_Fix_LetterType_ID, SE_Fix_LetterType_ID_)
                    .AddWithValue("@" & SE_InputLetter_ID, SE_InputLetter_ID_)
                    .AddWithValue("@" & SE_OutputLetter_ID, SE_OutputLetter_ID_)
                    .AddWithValue("@" & SC_UserInfo_ID_Sender, SC_UserInfo_ID_Sender_)
                    .AddWithValue("@" & SC_UserInfo_ID_Receiver, SC_UserInfo_ID_Receiver_)
                End With

            End With

            myDa.SelectCommand = myCmd
            myDa.Fill(myRs)


        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Select_All"
            End With
            Throw

        Finally
            myCmd.Dispose()
            myDa.Dispose()
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        Return myRs.Tables(0)
    End Function


    ''' <summary>
    ''' Returns the letter type of one row, or -1 if the query throws, since the error is logged and
    ''' not rethrown. -1 is also passed to GetNumericValue as the fallback for the scalar result.
    ''' CommandTimeout is in seconds.
    ''' </summary>
    Public Function Get_SE_Fix_LetterType_ID(ByVal RowID_ As Long) As Integer
        Dim iRes As Integer = -1
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand
        Try

            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT A." & SE_Fix_LetterType_ID & " " & vbCrLf
            Sql_ += "FROM " & TableName_ & " A" & vbCrLf
            Sql_ += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Sql_ += "" & vbCrLf

            myCn.Open()
            With myCmd
                .Connection = myCn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .Parameters.AddWithValue("@" & RowID, RowID_)
                ' ExecuteScalar returns the first column of the first row, or Nothing when RowID
                ' matches no row.
                iRes = GetNumericValue(myCmd.ExecuteScalar, -1)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SE_Fix_LetterType_ID"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SE_Fix_LetterType_ID"
            End With

        Finally
            myCmd = Nothing
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        Return iRes
    End Function

    ''' <summary>
    ''' Same pattern as Get_SE_Fix_LetterType_ID for the input-letter ID; -1 on error keeps the same
    ''' "none" meaning that Insert_ uses for this column.
    ''' </summary>
    Public Function Get_SE_InputLetter_ID(ByVal RowID_ As Long) As Long
        Dim lRes As Long = -1
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand
        Try

            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT A." & SE_InputLetter_ID & " " & vbCrLf
            Sql_ += "FROM " & TableName_ & " A" & vbCrLf
            Sql_ += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Sql_ += "" & vbCrLf

            myCn.Open()
            With myCmd
                .Connection = myCn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .Parameters.AddWithValue("@" & RowID, RowID_)
                lRes = GetNumericValue(myCmd.ExecuteScalar, -1)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SE_InputLetter_ID"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SE_InputLetter_ID"
            End With

        Finally
            myCmd = Nothing
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        Return lRes
    End Function


    ''' <summary>
    ''' Returns the output-letter ID of one row with the same -1 fallback and error handling as
    ''' Get_SE_InputLetter_ID.
    ''' </summary>
    Public Function Get_SE_OutputLetter_ID(ByVal RowID_ As Long) As Long
        Dim lRes As Long = -1
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand
        Try

            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT A." & SE_OutputLetter_ID & " " & vbCrLf
            Sql_ += "FROM " & TableName_ & " A" & vbCrLf
            Sql_ += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Sql_ += "" & vbCrLf

            myCn.Open()
            With myCmd
                .Connection = myCn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .Parameters.AddWithValue("@" & RowID, RowID_)
                lRes = GetNumericValue(myCmd.ExecuteScalar, -1)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_SE_OutputLetter_ID"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_SE_OutputLetter_ID"
            End With

        Finally
            myCmd = Nothing
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        Return lRes
    End Function


    ''' <summary>
    ''' Returns whether the receiver has viewed the row. False is returned when the query fails, so
    ''' a failure cannot be told apart from "not viewed" without checking Err_.
    ''' </summary>
    Public Function Get_IsViewdByReceiver(ByVal RowID_ As Long) As Boolean
        Dim bRes As Boolean = False
        Dim myCn As New SqlConnection(CnString)
        Dim myCmd As New SqlCommand
        Try

            Dim Sql_ As String = ""
            Sql_ += " SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED; " & vbCrLf
            Sql_ += "SELECT A." & IsViewdByReceiver & " " & vbCrLf
            Sql_ += "FROM " & TableName_ & " A" & vbCrLf
            Sql_ += "WHERE (A." & RowID & " = @" & RowID & ")" & vbCrLf
            Sql_ += "" & vbCrLf

            myCn.Open()
            With myCmd
                .Connection = myCn
                .CommandTimeout = 2000
                .CommandType = CommandType.Text
                .CommandText = Sql_
                .Parameters.AddWithValue("@" & RowID, RowID_)
                ' False is the fallback given to GetBooleanValue for the scalar result, which
                ' includes the case where no row matches.
                bRes = GetBooleanValue(myCmd.ExecuteScalar, False)
            End With

        Catch SqlExp As SqlException

            With Err_
                .ErrDesc = SqlExp.Message
                .ErrNumber = Err.Number & "/" & SqlExp.ErrorCode
                .ErrRutine = ClassFullName_ & "Get_IsViewdByReceiver"
            End With
        Catch ex As Exception

            With Err_
                .ErrDesc = Err.Description
                .ErrNumber = Err.Number
                .ErrRutine = ClassFullName_ & "Get_IsViewdByReceiver"
            End With

        Finally
            myCmd = Nothing
            If myCn.State = ConnectionState.Open Then
                myCn.Close()
            End If
        End Try
        Return bRes
    End Function


    ''' <summary>
    ''' Returns True only when the row exists. Err_ is cleared first so that, on failure, Err_ holds
    ''' only the not-found description set here, and MsgErr shows it only when IsShowErrMsg_ is
    ''' True. An exception from Select_By_RowID is not caught here and propagates to the caller.
    ''' </summary>
    Public Function CanEdit(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanEdit = False
        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان ویرایش وجود ندارد"
            ' Skips the True assignment, so the function result stays False.
            GoTo L_1
        End If
        CanEdit = True
L_1:
        If Not CanEdit And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If
    End Function

    ''' <summary>
    ''' Same existence check as CanEdit, with a delete-specific message; it does not look at the
    ''' soft-delete flags or the viewed state.
    ''' </summary>
    Public Function CanDelete(ByVal RowID_ As Long, ByVal IsShowErrMsg_ As Boolean) As Boolean
        CanDelete = False
        Err_.ClearErr()
        If Select_By_RowID(RowID_).Rows.Count = 0 Then
            Err_.ErrDesc = "رکورد انتخاب شده در پایگاه داده یافت نشد، امکان حذف وجود ندارد"
            GoTo L_1
        End If
        CanDelete = True
L_1:
        If Not CanDelete And IsShowErrMsg_ Then
            Err_.MsgErr()
        End If
    End Function

End Class
End Namespace
